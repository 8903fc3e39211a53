using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using SyncStatus = BRIDATOR.Sbrowser.IO.FolderSync.SyncStatus;
using SyncCompleted = BRIDATOR.Sbrowser.IO.FolderSync.SyncCompleted;
using CallBacklog = BRIDATOR.Sbrowser.IO.FolderSync.CallBacklog;
using System.ComponentModel;

namespace BRIDATOR.Sbrowser.IO
{
    public partial class RefreshFilesUI : Form
    {
        private string _targetPath = "";
        private string _sourcePath = "";
        private string _alertFileIsInUse = "";
        private SyncStatus _syncStatus;
        private SyncCompleted _syncCompleted;
        private CallBacklog _callBackLog;
        private string _ignoreFileExtensions = string.Empty;
        public string IgnoreFileExtensions
        {
            get { return this._ignoreFileExtensions; }
            set { this._ignoreFileExtensions = value; }
        }
        private bool _removeFileAttributes = true;
        public bool RemoveFileAttributes
        {
            get { return this._removeFileAttributes; }
            set { this._removeFileAttributes = value; }
        }

        /// <summary>
        /// This constructor scans the folders synchronously and fills the list before the form is
        /// shown. The sync callbacks stay null.
        /// </summary>
        public RefreshFilesUI(string sourcePath, string targetPath)
        {
            InitializeComponent();
            this._sourcePath = sourcePath.Trim();
            this._targetPath = targetPath.Trim();
            // The target folder is created before scanning so that the comparison has a local
            // folder to read even on first use.
            CreateStorageLocalFolder(Path.Combine(this._targetPath));

            bk_RunWorkerCompleted(this, new RunWorkerCompletedEventArgs(LoadFiles(), null, false));

        }

        /// <summary>
        /// The scan runs on a background worker so the form can paint the loading label meanwhile.
        /// The list is filled only when the worker completes.
        /// </summary>
        public RefreshFilesUI(string sourcePath, string targetPath, SyncStatus syncStatus, SyncCompleted syncCompleted, CallBacklog callBackLog)
        {
            InitializeComponent();
            this._sourcePath = sourcePath.Trim();
            this._targetPath = targetPath.Trim();
            this._syncStatus = syncStatus;
            this._syncCompleted = syncCompleted;
            this._callBackLog = callBackLog;
            CreateStorageLocalFolder(Path.Combine(this._targetPath));
            // This empty list is passed as the worker argument, but bk_DoWork never reads it and
            // builds its own list.
            List<Files> fileList = new List<Files>();
            //1. Create Background Worker class
            BackgroundWorker worker = new BackgroundWorker();
            //2. Create the DoWork event handler
            worker.DoWork += new DoWorkEventHandler(bk_DoWork);
            // 3. Create theRunWoekerCompletedevent handler
            worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bk_RunWorkerCompleted);
            // 4. Call theRunWorkerAsync()method to run Worker
            worker.RunWorkerAsync(fileList);
        }

        /// <summary>
        /// This runs on the UI thread, so touching the controls here is allowed. If LoadFiles
        /// threw, the list is left empty.
        /// </summary>
        private void bk_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            //6. Fill the Grid on the form with the data from the worker
            List<Files> fileList = e.Error == null ? (List<Files>)e.Result : new List<Files>();
            ChkLstFiles.SetObjects(fileList);
            lblLoading.Visible = false;
            panRefresh.Visible = true;
            // An empty result swaps the file panel for the no-data panel, so the refresh button
            // cannot be pressed with nothing listed.
            if (this.ChkLstFiles.Items.Count == 0)
            {
                this.panNodata.Visible = true;
                panRefresh.Visible = false;
            }


        }

        /// <summary>
        /// This runs on a worker thread. LoadFiles reads only path fields and the log callback, not
        /// controls.
        /// </summary>
        private void bk_DoWork(object sender, DoWorkEventArgs e)
        {
            e.Result = LoadFiles();
        }

        public enum TextCode
        {
            /// <summary>
            /// The form text
            /// </summary>
            FormText,
            /// <summary>
            /// The label which is visible while loading data
            /// </summary>
            LoadingText,
            /// <summary>
            /// The text next to the select all checkbox
            /// </summary>
            SelectAllText,
            /// <summary>
            /// The text in the refresh button
            /// </summary>
            Refreshbuttontext,
            /// <summary>
            /// The text above the modified files list
            /// </summary>
            ModifiedHelptext,
            /// <summary>
            /// The text of the no files modified panel
            /// </summary>
            NoFilesModifiedText,

            /// <summary>
            /// Unlike the other codes, this is not shown on the form. It is handed to FolderSync
            /// when the refresh starts.
            /// </summary>
            AlertForFileInUse
        }

        /// <summary>
        /// CreateDirectory also creates missing parent folders.
        /// </summary>
        private static void CreateStorageLocalFolder(string localPath)
        {
            //create local folder for storing the package
            if (!Directory.Exists(localPath))
            {
                Directory.CreateDirectory(localPath);
            }
        }

        /// <summary>
        /// Each file name that FolderSync reports becomes one row. The list is empty, not null,
        /// when nothing differs.
        /// </summary>
        private List<Files> LoadFiles()
        {
            List<Files> fileList = new List<Files>();

            var fileSync = new FolderSync(this._sourcePath, this._targetPath, this._callBackLog);
            List<string> modified = fileSync.GetSynchronizableFiles();
            Files f = null;
            foreach (string file in modified)
            {
                f = new Files();
                f.FileNames = file;
                fileList.Add(f);
            }

            return fileList;
        }

        private void BtnRefresh_Click(object sender, System.EventArgs e)
        {
            // Nothing happens when no row is ticked, and the dialog stays open.
            if (this.ChkLstFiles.CheckedObjects.Count > 0)
            {
                List<string> selectedFiles = new List<string>();
                foreach (Files f in this.ChkLstFiles.CheckedObjects)
                {
                    selectedFiles.Add(f.FileNames);
                }
                if (selectedFiles.Count > 0)
                {
                    // The alert text is always passed, even when empty, so FolderSync gets the
                    // translation set through SetText or the empty default.
                    Dictionary<FolderSync.TextCode, string> d = new Dictionary<FolderSync.TextCode, string>();
                    d.Add(FolderSync.TextCode.AlertForFileInUse, this._alertFileIsInUse);

                    var fileSync = new FolderSync(this._sourcePath, this._targetPath, selectedFiles, this._syncStatus, this._syncCompleted, this._callBackLog);
                    fileSync.SetText(d);
                    // These options are copied before Start, since the sync is expected to read
                    // them when it runs.
                    fileSync.IgnoreFileExtensions = IgnoreFileExtensions;
                    fileSync.RemoveFileAttributes = RemoveFileAttributes;

                    fileSync.Start();
                    // The dialog closes right after Start. Any further progress is reported only
                    // through the status, completion and log callbacks.
                    this.Close();
                    
                }
            }


        }

        private void chkSelectAll_CheckedChanged(object sender, System.EventArgs e)
        {
            if (this.chkSelectAll.Checked)
                this.ChkLstFiles.CheckAll();
            else
                this.ChkLstFiles.UncheckAll();
        }

        /// <summary>
        /// Sets the language's texts which are situated on the main form
        /// </summary>
        /// <exclude />
        /// <param name="formText"></param>
        [System.Obsolete]
        public void SetText(string formText)
        {
            SetText(formText, null, null, null);
        }

        /// <summary>
        /// Sets the language's texts which are situated on the main form
        /// </summary>
        /// <exclude />
        /// <param name="formText"></param>
        /// <param name="loadingText"></param>
        [System.Obsolete]
        public void SetText(string formText, string loadingText)
        {
            SetText(formText, loadingText, null, null);
        }

        /// <summary>
        /// Sets the language's texts which are situated on the main form
        /// </summary>
        /// <exclude />
        /// <param name="formText"></param>
        /// <param name="loadingText"></param>
        /// <param name="selectAllText"></param>
        [System.Obsolete]
        public void SetText(string formText, string loadingText, string selectAllText)
        {
            SetText(formText, loadingText, selectAllText, null);
        }

        /// <summary>
        /// Sets the language's texts which are situated on the main form
        /// </summary>
        /// <exclude />
        /// <param name="formText"></param>
        /// <param name="loadingText"></param>
        /// <param name="selectAllText"></param>
        /// <param name="refreshbuttontext"></param>
        [System.Obsolete]
        public void SetText(string formText, string loadingText, string selectAllText, string refreshbuttontext)
        {
            SetText(formText, loadingText, selectAllText, refreshbuttontext, null);
        }

        /// <summary>
        /// Sets the language's texts which are situated on the main form
        /// </summary>
        /// <exclude />
        /// <param name="formText"></param>
        /// <param name="loadingText"></param>
        /// <param name="selectAllText"></param>
        /// <param name="refreshbuttontext"></param>
        /// <param name="listHelptext"></param>
        [System.Obsolete]
        public void SetText(string formText, string loadingText, string selectAllText, string refreshbuttontext, string listHelptext)
        {
            // The six-argument overload already sets every one of these texts, so the assignments
            // below repeat the same values.
            SetText(formText, loadingText, selectAllText, refreshbuttontext, listHelptext, null);

            this.Text = string.IsNullOrEmpty(formText) ? this.Text : formText;
            this.lblLoading.Text = string.IsNullOrEmpty(loadingText) ? this.lblLoading.Text : loadingText;
            this.chkSelectAll.Text = string.IsNullOrEmpty(selectAllText) ? this.chkSelectAll.Text : selectAllText;
            this.BtnRefresh.Text = string.IsNullOrEmpty(refreshbuttontext) ? this.BtnRefresh.Text : refreshbuttontext;
            this.lblListHelpText.Text = string.IsNullOrEmpty(listHelptext) ? this.lblListHelpText.Text : listHelptext;

        }

        /// <summary>
        /// Sets the language's texts which are situated on the main form
        /// </summary>
        /// <exclude />
        /// <param name="formText"></param>
        /// <param name="loadingText"></param>
        /// <param name="selectAllText"></param>
        /// <param name="refreshbuttontext"></param>
        /// <param name="listnotModifiedHelptext"></param>
        /// <param name="notModifiedText"></param>
        [System.Obsolete]
        public void SetText(string formText, string loadingText, string selectAllText, string refreshbuttontext, string listnotModifiedHelptext, string notModifiedText)
        {
            // A null or empty argument keeps the current text, so callers may pass null for labels
            // they do not translate.
            this.Text = string.IsNullOrEmpty(formText) ? this.Text : formText;
            this.lblLoading.Text = string.IsNullOrEmpty(loadingText) ? this.lblLoading.Text : loadingText;
            this.chkSelectAll.Text = string.IsNullOrEmpty(selectAllText) ? this.chkSelectAll.Text : selectAllText;
            this.BtnRefresh.Text = string.IsNullOrEmpty(refreshbuttontext) ? this.BtnRefresh.Text : refreshbuttontext;
            this.lblListHelpText.Text = string.IsNullOrEmpty(listnotModifiedHelptext) ? this.lblListHelpText.Text : listnotModifiedHelptext;
            this.lblNoFilesModifiedText.Text = string.IsNullOrEmpty(notModifiedText) ? this.lblNoFilesModifiedText.Text : notModifiedText;


        }
        /// <summary>
        /// Only the keys present are applied. An empty or null value keeps the current text, except
        /// for the file-in-use alert, which is stored as given.
        /// </summary>
        public void SetText(Dictionary<TextCode,string> dicTranslate)
        {
            foreach (TextCode textCode in dicTranslate.Keys)
            {
                    string translation = string.Empty;
                    // The key comes from the dictionary's own Keys, so this lookup always
                    // succeeds.
                    dicTranslate.TryGetValue(textCode, out translation);
                    switch (textCode)
                    {
                        case TextCode.FormText:
                            this.Text = string.IsNullOrEmpty(translation) ? this.Text : translation;
                            break;
                        case TextCode.LoadingText:
                            this.lblLoading.Text = string.IsNullOrEmpty(translation) ? this.lblLoading.Text : translation;
                            break;
                        case TextCode.ModifiedHelptext:
                            this.lblListHelpText.Text = string.IsNullOrEmpty(translation) ? this.lblListHelpText.Text : translation;
                            break;
                        case TextCode.NoFilesModifiedText:
                            this.lblNoFilesModifiedText.Text = string.IsNullOrEmpty(translation) ? this.lblNoFilesModifiedText.Text : translation;
                            break;
                        case TextCode.Refreshbuttontext:
                            this.BtnRefresh.Text = string.IsNullOrEmpty(translation) ? this.BtnRefresh.Text : translation;
                            break;
                        case TextCode.SelectAllText:
                            this.chkSelectAll.Text = string.IsNullOrEmpty(translation) ? this.chkSelectAll.Text : translation;
                            break;
                        case TextCode.AlertForFileInUse:
                            this._alertFileIsInUse = translation;
                            break;
                    }
            }
        }

    }

}
