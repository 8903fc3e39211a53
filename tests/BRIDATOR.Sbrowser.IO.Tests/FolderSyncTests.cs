/*
 * Exercises FolderSync, which brings a user folder back in line with a pristine folder. Start
 * writes a manifest, deletes user files that the pristine folder lacks, and copies back files that
 * differ or are missing. It reports each phase through a status callback, a completion callback
 * and a log callback. GetSynchronizableFiles only lists what would be copied, and CleanUp empties
 * a folder. Each test works under its own TempFolders root.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Xunit;

namespace BRIDATOR.Sbrowser.IO.Tests
{
    public class FolderSyncTests
    {
        [Fact]
        public void Start_DeletesStaleFilesCopiesChangedOnesAndReportsProgress()
        {
            using (var folders = new TempFolders())
            {
                TempFolders.Write(folders.Pristine, "task.docx", "original");
                TempFolders.Write(folders.Pristine, Path.Combine("data", "same.csv"), "1,2");
                TempFolders.Write(folders.Pristine, Path.Combine("data", "new.csv"), "3,4");
                TempFolders.Write(folders.User, "task.docx", "edited by the candidate");
                TempFolders.Write(folders.User, Path.Combine("data", "same.csv"), "1,2");
                TempFolders.Write(folders.User, Path.Combine("old", "stale.txt"), "left over");

                var statuses = new List<string>();
                var log = new List<string>();
                int completed = 0;
                // The status callback gets a phase name and a current and total count; the
                // completion callback takes nothing and the log callback takes a message.
                var sync = new FolderSync(folders.Pristine, folders.User,
                    (method, current, total) => statuses.Add(method + " " + current + "/" + total),
                    () => completed++,
                    message => log.Add(message));
                sync.Start();

                Assert.Equal("original", TempFolders.Read(folders.User, "task.docx"));
                Assert.Equal("3,4", TempFolders.Read(folders.User, Path.Combine("data", "new.csv")));
                Assert.False(File.Exists(Path.Combine(folders.User, "old", "stale.txt")));
                // The emptied "old" folder is removed as well, not only the file in it.
                Assert.False(Directory.Exists(Path.Combine(folders.User, "old")));
                // Both manifest phases report 0/0, the one stale file gives Delete 1/1, and the
                // edited task.docx and the missing new.csv give Copy 1/2 and 2/2; same.csv is
                // equal in both folders and is not copied.
                Assert.Equal(new[] { "GenerateManifest 0/0", "VerifingManifest 0/0", "Delete 1/1", "Copy 1/2", "Copy 2/2" }, statuses);
                Assert.Equal(1, completed);
                // The two files to copy show up in the log as the sync list count.
                Assert.Contains(log, l => l.Contains("Sync list Count: 2"));
                // The manifest is written at the root of the user folder.
                Assert.True(File.Exists(Path.Combine(folders.User, ".manifest.xml")));

                // A second run finds nothing left to copy or delete.
                statuses.Clear();
                // Only the status callback is passed here, so the completion and log callbacks are
                // optional.
                new FolderSync(folders.Pristine, folders.User,
                    (method, current, total) => statuses.Add(method + " " + current + "/" + total)).Start();
                // After the first run both folders match, so only the two manifest phases are
                // reported.
                Assert.Equal(new[] { "GenerateManifest 0/0", "VerifingManifest 0/0" }, statuses);
            }
        }

        [Fact]
        public void GetSynchronizableFiles_ListsChangedAndMissingFilesOutsideDotFolders()
        {
            using (var folders = new TempFolders())
            {
                TempFolders.Write(folders.Pristine, "changed.txt", "pristine");
                TempFolders.Write(folders.Pristine, Path.Combine("sub", "missing.txt"), "pristine");
                TempFolders.Write(folders.Pristine, Path.Combine("sub", "same.txt"), "same");
                // Files under folders whose names start with a dot, such as .git or sub/.DS_Store,
                // are left out even though the user folder lacks them.
                TempFolders.Write(folders.Pristine, Path.Combine(".git", "config"), "hidden");
                TempFolders.Write(folders.Pristine, Path.Combine("sub", ".DS_Store", "x"), "hidden");
                TempFolders.Write(folders.User, "changed.txt", "edited");
                TempFolders.Write(folders.User, Path.Combine("sub", "same.txt"), "same");
                TempFolders.Write(folders.User, "extra.txt", "only in the user folder");

                List<string> files = new FolderSync(folders.Pristine, folders.User).GetSynchronizableFiles();

                // extra.txt, which exists only in the user folder, is not listed, because the list
                // holds files to copy from pristine; the list is sorted so the check does not
                // depend on listing order.
                Assert.Equal(new[] { "changed.txt", Path.Combine("sub", "missing.txt") }, files.OrderBy(f => f).ToArray());
                // Listing copies nothing.
                Assert.Equal("edited", TempFolders.Read(folders.User, "changed.txt"));
            }
        }

        [Fact]
        public void CleanUp_EmptiesTheFolder()
        {
            using (var folders = new TempFolders())
            {
                TempFolders.Write(folders.User, "a.txt", "a");
                TempFolders.Write(folders.User, Path.Combine("b", "c", "d.txt"), "d");
                var log = new List<string>();

                // CleanUp returns the number of files it could not delete and also logs that
                // count.
                long notDeleted = FolderSync.CleanUp(folders.User, message => log.Add(message));

                Assert.Equal(0, notDeleted);
                Assert.Empty(Directory.GetFileSystemEntries(folders.User));
                Assert.Contains(log, l => l.Contains("Not deleted files: 0"));
            }
        }
    }
}
