/*
 * Checks the live application's files as the page handles them through external. Files under the
 * exam's Content/Data folder are copied into a per-run folder under the user's documents. A file
 * the candidate edits is restored through the refresh dialog. Closing the exam empties that
 * folder. The run's CandidateExamID keeps the folder name apart from other runs.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using BRIDATOR.Sbrowser.IO;
using Xunit;

namespace OBVOTIX.Driver.Tests
{
    /// <summary>The live application's files, copied, refreshed and cleaned up through external.</summary>
    [Collection("OBVOTIX.Driver")]
    public class WindowLiveAppFilesTests
    {
        [Fact]
        public void FilesAreCopiedToTheUserPathRefreshedAndCleanedUp()
        {
            // DataPath names the subfolder of Content that holds the pristine files.
            using (ExamWindow exam = new ExamWindow(e => e["DataPath"] = "Data"))
            {
                string pristine = Path.Combine(exam.ExamFolder, "Content", "Data");
                Directory.CreateDirectory(Path.Combine(pristine, "sub"));
                File.WriteAllText(Path.Combine(pristine, "Budget.xlsx"), "pristine");
                File.WriteAllText(Path.Combine(pristine, "sub", "notes.txt"), "notes");

                // A result of 1 says the files for Budget in ENU are present.
                Assert.Equal(1, exam.External.AppCheckIfFilesInstalled("Budget", "ENU"));
                exam.External.AppSetUserPath("OBVOTIX.Driver.Tests-" + exam.CandidateExamID);
                // The test resolves the relative user path under the Personal folder to check the
                // copies.
                string user = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "OBVOTIX.Driver.Tests-" + exam.CandidateExamID);
                exam.External.AppCopyFilesToUserPath("Budget", "ENU");
                exam.Settle();
                Assert.Equal("pristine", File.ReadAllText(Path.Combine(user, "Budget.xlsx")));
                Assert.Equal("notes", File.ReadAllText(Path.Combine(user, "sub", "notes.txt")));
                string driverLog = OBVOTIX.ITS.Engine.GetCandidateDriverLog();
                // Both files, the one in sub included, are counted in the driver's log.
                Assert.Contains("Copying 2 of 2", driverLog);
                Assert.Contains("Copy Complete", driverLog);
                // A successful copy shows no message window.
                Assert.Empty(Application.OpenForms.OfType<MessageDisplay>().ToArray());

                // The candidate changes a file, then asks for it back as it was.
                File.WriteAllText(Path.Combine(user, "Budget.xlsx"), "edited");
                // AppRefreshFiles does not return until its dialog is dismissed, so it runs on
                // another task while the test works the dialog.
                Task refresh = Task.Run(() => exam.External.AppRefreshFiles("Budget", "ENU"));
                // The dialog is only ready once its loading label is hidden.
                RefreshFilesUI dialog = ExamWindow.WaitFor(() => Application.OpenForms.OfType<RefreshFilesUI>().FirstOrDefault(f => f.Visible && !f.Controls.Find("lblLoading", true)[0].Visible), 30);
                // The dialog's controls are touched on the window's thread.
                exam.OnWindow(() =>
                {
                    ListView files = (ListView)dialog.Controls.Find("ChkLstFiles", true)[0];
                    // Only Budget.xlsx is listed; sub/notes.txt does not appear.
                    Assert.Equal(new[] { "Budget.xlsx" }, files.Items.Cast<ListViewItem>().Select(i => i.Text).ToArray());
                    ((CheckBox)dialog.Controls.Find("chkSelectAll", true)[0]).Checked = true;
                    ((Button)dialog.Controls.Find("BtnRefresh", true)[0]).PerformClick();
                });
                // The refresh call returns once the button is pressed.
                Assert.True(refresh.Wait(30000));
                Assert.Equal("pristine", File.ReadAllText(Path.Combine(user, "Budget.xlsx")));

                exam.External.CloseBrowser();
                Assert.True(exam.WaitForEnd(60));
                // Closing cleans the user path out (the folder itself stays).
                Assert.Empty(Directory.GetFileSystemEntries(user));
                // The folder itself is left behind, so the test removes it.
                Directory.Delete(user);
            }
        }
    }
}
