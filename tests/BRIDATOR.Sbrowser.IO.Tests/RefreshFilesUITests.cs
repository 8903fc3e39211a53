/*
 * Runs the RefreshFilesUI dialog for real. ShowUntilLoaded shows it modally and polls with a
 * Windows Forms timer until the loading label is hidden, then acts on controls found by name and
 * closes the dialog. One test ticks every listed file and presses refresh; it checks that only the
 * differing or missing pristine files are listed and copied back, and that nothing is deleted. The
 * other test checks that, with no differences, the no-files panel shows instead of the list.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace BRIDATOR.Sbrowser.IO.Tests
{
    /// <summary>Opens the dialog under Xvfb and works it through its own controls.</summary>
    public class RefreshFilesUITests
    {
        private static T Find<T>(Form form, string name) where T : Control
        {
            // Passing true makes Find search nested containers too; Single fails the test if the
            // name is missing or not unique.
            return (T)form.Controls.Find(name, true).Single();
        }

        /// <summary>
        /// Shows the dialog modally; once the background scan is done (the loading label hidden),
        /// runs whenLoaded and closes the dialog if it is still open.
        /// </summary>
        private static void ShowUntilLoaded(RefreshFilesUI form, Action whenLoaded)
        {
            // A Windows Forms timer ticks on the UI thread, which ShowDialog's message loop keeps
            // pumping, so the handler can read and change controls directly.
            var timer = new Timer { Interval = 50 };
            // The 30-second deadline keeps a scan that never finishes from hanging the test; after
            // it, whenLoaded runs anyway and the later checks fail.
            DateTime deadline = DateTime.UtcNow.AddSeconds(30);
            timer.Tick += (s, e) =>
            {
                if (Find<Label>(form, "lblLoading").Visible && DateTime.UtcNow < deadline)
                    return;
                timer.Stop();
                // The finally closes the dialog even if whenLoaded throws, so ShowDialog returns;
                // the dialog may already be closed by then, hence the IsDisposed and Visible
                // check.
                try { whenLoaded(); }
                finally { if (!form.IsDisposed && form.Visible) form.Close(); }
            };
            // Polling starts only once the dialog is on screen, so the loading label is checked on
            // a shown form.
            form.Shown += (s, e) => timer.Start();
            form.ShowDialog();
            timer.Dispose();
        }

        [Fact]
        public void SelectAllAndRefresh_CopyTheListedFilesBack()
        {
            using (var folders = new TempFolders())
            {
                TempFolders.Write(folders.Pristine, "changed.xlsx", "pristine");
                TempFolders.Write(folders.Pristine, Path.Combine("sub", "deleted.txt"), "pristine");
                TempFolders.Write(folders.Pristine, "same.txt", "same");
                TempFolders.Write(folders.User, "changed.xlsx", "edited");
                TempFolders.Write(folders.User, "same.txt", "same");
                TempFolders.Write(folders.User, "own.txt", "the candidate's own file");

                int completed = 0;
                var statuses = new List<string>();
                // These are filled inside the running dialog and asserted only after ShowDialog
                // has returned.
                string[] listed = null;
                bool listVisible = false;
                using (var form = new RefreshFilesUI(folders.Pristine, folders.User,
                    (method, current, total) => statuses.Add(method + " " + current + "/" + total),
                    () => completed++, message => { }))
                {
                    ShowUntilLoaded(form, () =>
                    {
                        listVisible = Find<Panel>(form, "panRefresh").Visible;
                        // Item texts are paths relative to the folders, as the Path.Combine in the
                        // expected list shows.
                        listed = Find<ListView>(form, "ChkLstFiles").Items.Cast<ListViewItem>().Select(i => i.Text).OrderBy(t => t).ToArray();
                        // Ticking select all checks every listed item before the refresh button's
                        // click is simulated.
                        Find<CheckBox>(form, "chkSelectAll").Checked = true;
                        Find<Button>(form, "BtnRefresh").PerformClick();
                    });
                    Assert.True(form.IsDisposed || !form.Visible);
                }

                Assert.True(listVisible);
                Assert.Equal(new[] { "changed.xlsx", Path.Combine("sub", "deleted.txt") }, listed);
                Assert.Equal("pristine", TempFolders.Read(folders.User, "changed.xlsx"));
                Assert.Equal("pristine", TempFolders.Read(folders.User, Path.Combine("sub", "deleted.txt")));
                // A refresh copies the ticked files only; it deletes nothing.
                Assert.True(File.Exists(Path.Combine(folders.User, "own.txt")));
                // Unlike FolderSync.Start there is no verify or delete phase: the manifest
                // generation reports 0/0, then there is one Copy step per ticked file.
                Assert.Equal(new[] { "GenerateManifest 0/0", "Copy 1/2", "Copy 2/2" }, statuses);
                Assert.Equal(1, completed);
            }
        }

        [Fact]
        public void NothingModified_ShowsTheNoFilesPanel()
        {
            using (var folders = new TempFolders())
            {
                TempFolders.Write(folders.Pristine, "same.txt", "same");
                TempFolders.Write(folders.User, "same.txt", "same");

                // The starting values are the opposite of the expected ones, so the asserts pass
                // only if the panels were really read.
                bool noDataVisible = false, listVisible = true;
                // All three callbacks may be null when the test needs no reports.
                using (var form = new RefreshFilesUI(folders.Pristine, folders.User, null, null, null))
                {
                    ShowUntilLoaded(form, () =>
                    {
                        noDataVisible = Find<Panel>(form, "panNodata").Visible;
                        listVisible = Find<Panel>(form, "panRefresh").Visible;
                    });
                }

                Assert.True(noDataVisible);
                Assert.False(listVisible);
            }
        }
    }
}
