/*
 * Mirrors a source folder into a target folder by comparing manifests and then deleting and
 * copying files, or it just previews which files would be copied. Start builds the target's
 * manifest text and passes it to the source ManifestManager's VerifyManifest, which yields
 * relative paths to copy and to delete. It then deletes stale files, copies files (asking the user
 * to retry while a destination file is locked), prunes empty folders, and requests a fresh target
 * manifest. Optional callbacks set through the constructors receive progress, completion and
 * timestamped log lines. The static CleanUp empties a folder tree independently of any instance.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using ITS.FolderManifest;

namespace BRIDATOR.Sbrowser.IO
{
    public class FolderSync
    {
        #region Constant Declaration

        /// <summary>
        /// Name of the manifest file in the target folder; Start deletes it after copying and
        /// before requesting the target manifest again.
        /// </summary>
        const string MANIFESTFILENAME = ".manifest.xml";

        #endregion

        #region Public Properties

        /// <summary>
        /// Comma-separated extensions without the dot, compared exactly and case-sensitively;
        /// "tmp,log" matches "a.log" but not "a.LOG" or " log".
        /// </summary>
        public string IgnoreFileExtensions
        {
            get { return _ignoreFileExtensions; }
            set { _ignoreFileExtensions = value;}
        }

        /// <summary>
        /// When true, each copied file has its attributes reset to Normal, which clears flags such
        /// as read-only carried over from the source.
        /// </summary>
        public bool RemoveFileAttributes
        {
            get { return _removeFileAttributes; }
            set { _removeFileAttributes = value; }
        }

        #endregion

        #region Private Member Variable Declaration

        private string _targetPath = string.Empty;
        private string _sourcePath = string.Empty;

        /// <summary>
        /// Callbacks left null when a constructor does not receive them; every call site except
        /// ShowMessage checks for null first.
        /// </summary>
        private SyncStatus _syncStatus;
        private SyncCompleted _syncCompleted;
        private CallBacklog _callBackLog;

        /// <summary>
        /// Shown after the destination path and ": " in the retry dialog; SetText can replace it.
        /// </summary>
        private string _alertMessageForFileinUse = "cannot be copied to your working directory."
                                                   + "  This file must be copied to start the test." 
                                                   + "  Please ensure all files are closed."
                                                   + "  Do not close the application, as you will not be able to reopen the application without exiting the test."
                                                   + Environment.NewLine
                                                   + Environment.NewLine
                                                   + "Click Retry after closing the files or Cancel to exit.";

        /// <summary>
        /// When non-empty, Start copies exactly these relative paths and skips the manifest
        /// comparison, so nothing is deleted; the caller's list is stored by reference, not copied.
        /// </summary>
        private List<string> _selectedFiles = new List<string>();

        private string _ignoreFileExtensions = string.Empty;
        private bool _removeFileAttributes = true;

        #endregion

        #region Constructors

        //1
        public FolderSync(string sourcePath, string targetPath)
        {
            // Trim throws a NullReferenceException on a null path, so every constructor requires
            // both paths to be non-null.
            _sourcePath = sourcePath.Trim();
            _targetPath = targetPath.Trim();
        }

        //2
        public FolderSync(string sourcePath, string targetPath, SyncStatus syncStatus) :
            this(sourcePath, targetPath)
        {
            _syncStatus = syncStatus;
        }

        //3
        public FolderSync(string sourcePath, string targetPath, SyncStatus syncStatus, SyncCompleted syncCompleted) :
            this(sourcePath, targetPath, syncStatus)
        {
            _syncCompleted = syncCompleted;
        }

        //3a
        public FolderSync(string sourcePath, string targetPath, List<string> selectedFiles) :
            this(sourcePath, targetPath)
        {
            _selectedFiles = selectedFiles;
        }

        //3b
        public FolderSync(string sourcePath, string targetPath, List<string> selectedFiles, SyncStatus syncStatus) :
            this(sourcePath, targetPath, selectedFiles)
        {
            _syncStatus = syncStatus;
        }

        //3c
        public FolderSync(string sourcePath, string targetPath, List<string> selectedFiles, SyncStatus syncStatus, SyncCompleted syncCompleted) :
            this(sourcePath, targetPath, selectedFiles, syncStatus)
        {
            _syncCompleted = syncCompleted;
        }

        //4
        public FolderSync(string sourcePath, string targetPath, CallBacklog callBackLog) :
            this(sourcePath, targetPath)
        {
            _callBackLog = callBackLog;
        }

        //5
        public FolderSync(string sourcePath, string targetPath, SyncStatus syncStatus, CallBacklog callBackLog) :
            this(sourcePath, targetPath, syncStatus)
        {
            _callBackLog = callBackLog;
        }

        //6
        public FolderSync(string sourcePath, string targetPath, SyncStatus syncStatus, SyncCompleted syncCompleted, CallBacklog callBackLog) :
            this(sourcePath, targetPath, syncStatus, syncCompleted)
        {
            _callBackLog = callBackLog;
        }
        //7
        public FolderSync(string sourcePath, string targetPath, List<string> selectedFiles, CallBacklog callBackLog) :
            this(sourcePath, targetPath, selectedFiles)
        {
            _callBackLog = callBackLog;
        }

        //8
        public FolderSync(string sourcePath, string targetPath, List<string> selectedFiles, SyncStatus syncStatus, CallBacklog callBackLog) :
            this(sourcePath, targetPath, selectedFiles, syncStatus)
        {
            _callBackLog = callBackLog;
        }

        //9
        public FolderSync(string sourcePath, string targetPath, List<string> selectedFiles, SyncStatus syncStatus, SyncCompleted syncCompleted, CallBacklog callBackLog) :
            this(sourcePath, targetPath, selectedFiles, syncStatus, syncCompleted)
        {
            _callBackLog = callBackLog;
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Order matters: the target manifest must exist before verification, deletions run before
        /// copies, and empty-folder pruning runs only after deletions. Any exception has its stack
        /// trace logged and is rethrown unchanged.
        /// </summary>
        public void Start()
        {
            try
            {
                Log("Source Path: " + _sourcePath);
                Log("Target Path: " + _targetPath);

                // The target folder, by contrast, is created when it is missing.
                if (!Directory.Exists(_sourcePath))
                    throw new DirectoryNotFoundException(_sourcePath);

                //initialize source and target manifest manager classes
                ManifestManager objTargetManifestMgr = new ManifestManager(_targetPath);
 
                //Generate manifest file
                EnsurePathExists(_targetPath);

                // Manifest phases report 0 of 0; only the Delete and Copy phases report real
                // counts.
                if (_syncStatus != null)
                    _syncStatus(SyncMethods.GenerateManifest, 0, 0);

                Log("Generating manifest started");

                string manifestData = objTargetManifestMgr.GetManifest();
                
                Log("Generating manifest completed");

                //initialize source path manifest manager
                ManifestManager objSourceManifestMgr = new ManifestManager(_sourcePath);

                List<string> lstSync = new List<string>();
                List<string> lstDelete = new List<string>();
                // Here lstDelete stays empty, so neither deletion nor folder pruning happens.
                if (_selectedFiles.Count > 0)
                {
                    lstSync = _selectedFiles;
                }
                else
                {
                    if (_syncStatus != null)
                        _syncStatus(SyncMethods.VerifingManifest, 0, 0);

                    // VerifyManifest replaces both lists with its own output lists of paths
                    // relative to the source and target roots.
                    Log("Verify manifest started");

                    //Verify manifest
                    objSourceManifestMgr.VerifyManifest(manifestData, out lstSync, out lstDelete);

                    Log("Verify manifest completed");

                    Log("Sync list Count: " + lstSync.Count);
                    Log("Delete list Count: " + lstDelete.Count);
                }

                // DeleteFiles stops at its first failure without raising an error, so copying
                // still proceeds.
                Log("File(s) copy started");

                //Delete stale Files
                DeleteFiles(lstDelete);

                //Copy Files
                CopyFiles(lstSync);

                //Clean up
                if (lstDelete.Count > 0)
                    DeleteEmptyFolder(_targetPath);

                // The manifest file is deleted and GetManifest is called once more after the copy;
                // the returned text is not kept.
                Log("File(s) copy completed");

                //Delete Manifest
                if (System.IO.File.Exists(System.IO.Path.Combine(_targetPath, MANIFESTFILENAME)))
                    System.IO.File.Delete(System.IO.Path.Combine(_targetPath, MANIFESTFILENAME));

                //generate manifest file again
                objTargetManifestMgr.GetManifest();

                //Close progress form
                CloseMessage();
            }
            catch (Exception ex)
            {
                // Only the stack trace is logged, not the message; the exception still reaches the
                // caller.
                Log(ex.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Runs the same comparison as Start but changes nothing on disk apart from whatever
        /// GetManifest does, and it neither checks the source nor creates the target. Delete
        /// entries are counted in the log and then dropped.
        /// </summary>
        public List<string> GetSynchronizableFiles()
        {
            List<string> lstSync = new List<string>();
            List<string> lstDelete = new List<string>();

            //initialize source and target manifest manager classes
            ManifestManager objSourceManifestMgr = new ManifestManager(_sourcePath);
            ManifestManager objTargetManifestMgr = new ManifestManager(_targetPath);

            //Generate manifest file
            Log("GetSynchronizableFiles: Generating manifest started");

            string manifestData = objTargetManifestMgr.GetManifest();

            Log("GetSynchronizableFiles: Generating manifest completed");

            //Verify manifest
            Log("GetSynchronizableFiles: Verify manifest started");

            objSourceManifestMgr.VerifyManifest(manifestData, out lstSync, out lstDelete);

            Log("GetSynchronizableFiles: Verify manifest completed");

            Log("GetSynchronizableFiles: Sync list Count: " + lstSync.Count);
            Log("GetSynchronizableFiles: Delete list Count: " + lstDelete.Count);

            //Check if the sync list files exists in target path
            Log("GetSynchronizableFiles: Get valid files started");
            // Keeps only relative paths whose combined target path has no period-prefixed
            // component, preserving their order.
            lstSync = GetValidFiles(_targetPath, lstSync);
            Log("GetSynchronizableFiles: Get valid files completed");

            return lstSync;
        }

        /// <summary>
        /// Only the AlertForFileInUse key has an effect; a null or empty translation leaves the
        /// current message in place, and other keys are ignored.
        /// </summary>
        public void SetText(Dictionary<TextCode, string> dicTranslate)
        {
            string alertMessageForFileinUse = string.Empty;

            foreach (TextCode textCode in dicTranslate.Keys)
            {
                dicTranslate.TryGetValue(textCode, out alertMessageForFileinUse);

                switch (textCode)
                {
                    case TextCode.AlertForFileInUse:
                        _alertMessageForFileinUse = string.IsNullOrEmpty(alertMessageForFileinUse) ? _alertMessageForFileinUse : alertMessageForFileinUse;
                        break;
                }

            }
        }
        #endregion

        /// <summary>
        /// Convenience overload that deletes without logging.
        /// </summary>
        public static long CleanUp(string directory)
        {
            return CleanUp(directory, null);
        }

        /// <summary>
        /// Deletes every file under the folder, then every empty subfolder, while the folder itself
        /// stays. Only IOException is caught per file; other exceptions such as access denial end
        /// the method.
        /// </summary>
        public static long CleanUp(string directory, CallBacklog callBackLog)
        {
            long notDeletedFileCount = 0;
            string filepath = string.Empty;
         
                // Directory.GetFiles throws if the folder does not exist.
                string[] archiveFiles = Directory.GetFiles(directory, "*.*", System.IO.SearchOption.AllDirectories);
            
                for (int index = 0; index < archiveFiles.Length; index++)
                {
                    filepath = archiveFiles[index];
                    try
                    {
                        File.Delete(archiveFiles[index]);
                    }
                    catch (IOException ex)
                    {
                        // Each failed file is counted and logged; deleting continues with the next
                        // file.
                        notDeletedFileCount++;
                        if (callBackLog != null)
                            callBackLog(DateTime.UtcNow.ToString("MM/dd/yyyy hh:mm:ss.ff") + "\t" +  filepath + ": "+ ex.Message.ToString() + Environment.NewLine);
                    }
                }

                // Subfolders that still hold undeleted files survive pruning.
                DeleteEmptyFolder(directory);
                if (callBackLog != null)
                    callBackLog(DateTime.UtcNow.ToString("MM/dd/yyyy hh:mm:ss.ff") + "\t"  + @"Not deleted files: " + notDeletedFileCount + Environment.NewLine);

            // Zero means every file was removed; for example, two locked files out of ten gives 2.
            return notDeletedFileCount;
        }


        /// <summary>
        /// Prefixes the message with the UTC time on a 12-hour clock with hundredths of a second
        /// and a tab.
        /// </summary>
        private void Log(string msg)
       {
           if (_callBackLog != null)
               _callBackLog(DateTime.UtcNow.ToString("MM/dd/yyyy hh:mm:ss.ff") + "\t" + msg + Environment.NewLine);
       }
        #region Private Methods

		private void EnsurePathExists(string folderPath)
        {
            if (!Directory.Exists(folderPath))
                Directory.CreateDirectory(folderPath);
        }

        /// <summary>
        /// Progress is 1-based: for three files the callback receives 1/3, 2/3 and 3/3 before each
        /// file is handled.
        /// </summary>
        private void CopyFiles(List<string> syncList)
        {
            for (int i = 0; i < syncList.Count; i++)
            {
                if (_syncStatus != null)
                    _syncStatus(SyncMethods.Copy, i + 1, syncList.Count);

                string filePath = Path.Combine(this._sourcePath, syncList[i]);
                string targetPath = Path.Combine(this._targetPath, syncList[i]);

                // The destination folder is created even when the source file turns out to be
                // missing.
                string directoryName = Path.GetDirectoryName(targetPath);
                if (!Directory.Exists(directoryName))
                    Directory.CreateDirectory(directoryName);

                // A source file missing at this point is skipped silently.
                if (File.Exists(filePath))
                    CopyFile(filePath, targetPath);
            }
        }

        /// <summary>
        /// Extensions in the ignore list skip the lock check, and any exception while copying them
        /// is logged and swallowed. For other files the user may retry in a loop, and any exception
        /// propagates to Start.
        /// </summary>
        private void CopyFile(string sourceFile, string destinationFile)
        {
            bool ignored = false;
            try
            {

                List<string> fileExtensions = new List<string>(_ignoreFileExtensions.Split(','));
                // Path.GetExtension returns ".log" for "a.log", and removing the dot yields "log"
                // for comparison with the list entries.
                ignored =  fileExtensions.Exists(delegate(string ext) { return (ext == Path.GetExtension(destinationFile).Replace(".","")); });

                FileInfo fileInfo = new FileInfo(destinationFile);
                bool retryFlag = true;

                if (!ignored)
                {
                    //Check if Target file is in use
                    if (File.Exists(destinationFile))
                    {
                        // The lock is re-tested after every Retry; the loop ends when the file
                        // becomes free or the user presses Cancel.
                        while (IsFileLocked(fileInfo))
                        {
                            // A new TopMost form serves as owner so the dialog appears above other
                            // windows.
                            if (MessageBox.Show(new Form { TopMost = true }, string.Format("{0}: " + _alertMessageForFileinUse, destinationFile),""
                                                , MessageBoxButtons.RetryCancel, MessageBoxIcon.Question) == DialogResult.Cancel)
                            {
                                retryFlag = false;
                                break;
                            }
                        }
                    }
                }

                // After Cancel the file is left as it was and the copy is skipped without an
                // error.
                if (retryFlag)
                {
                    File.Copy(sourceFile, destinationFile, true);
                    // Runs only after a successful copy, so a failure in File.Copy also skips this
                    // step.
                    if (_removeFileAttributes)
                        File.SetAttributes(destinationFile, FileAttributes.Normal);
                }
            }
            catch
            {
                // Non-ignored files rethrow here, so the log line below is written only for
                // ignored extensions.
                if (!ignored)
                    throw;

            Log(string.Format("CopyFiles: Error ignoring {0} file because of it exists in the Ignore file extension list. ", destinationFile));
            }
        }

        /// <summary>
        /// Virtual so that a subclass can replace the lock test. A missing file also raises an
        /// IOException and therefore counts as locked.
        /// </summary>
        protected virtual bool IsFileLocked(FileInfo file)
        {
            FileStream stream = null;

            try
            {
                // FileShare.None fails when any other handle is open on the file, including
                // read-only ones.
                stream = file.Open(FileMode.Open, FileAccess.Read, FileShare.None);
            }
            catch (IOException)
            {
                //the file is unavailable because it is:
                //still being written to
                //or being processed by another thread
                //or does not exist (has already been processed)
                return true;
            }
            finally
            {
                if (stream != null)
                    stream.Close();
            }

            //file is not locked
            return false;
        }

        /// <summary>
        /// The loop sits inside one try block, so the first failed delete ends it and the remaining
        /// paths stay in place without an error.
        /// </summary>
        private void DeleteFiles(List<string> delList)
        {
            try
            {
                for (int i = 0; i < delList.Count; i++)
                {
                    if (_syncStatus != null)
                        _syncStatus(SyncMethods.Delete, i + 1, delList.Count);

                    File.Delete(Path.Combine(_targetPath, delList[i]));
                }
            }
            catch
            {
            }
        }

        #region Retry

        /// <summary>
        /// Extracts the file name from the first single-quoted path in a message. For "Could not
        /// find file 'C:\x\a.txt'." the substring is "'C:\x\a.txt" and the result is "a.txt". The
        /// result is empty when no quotes are found or the message begins with a quote.
        /// </summary>
        private static string GetFileNameinIOexception(string exception)
        {
            string fileName = string.Empty;
            string quotedPath = string.Empty;

            int startindex = exception.IndexOf("'", 0);
            int endindex = exception.IndexOf("'", startindex + 1);

            if (startindex > 0 && endindex > 0)
                quotedPath = exception.Substring(startindex, endindex - startindex);

            fileName = Path.GetFileName(quotedPath);

            return fileName;
        }

        #endregion Retry

        /// <summary>
        /// Works depth-first so that child folders are removed before their parent. The root itself
        /// is never deleted, and any error stops the walk silently.
        /// </summary>
        private static void DeleteEmptyFolder(string outFolder)
        {
            try
            {
                foreach (string subDir in Directory.GetDirectories(outFolder))
                {
                    DeleteEmptyFolder(subDir);
                    // A non-recursive Delete succeeds here because empty children were already
                    // removed; for example, with T\a\b empty, b goes first and then a.
                    if (Directory.Exists(subDir) && Directory.GetFiles(subDir,"*.*", System.IO.SearchOption.AllDirectories).Length ==0)
                        Directory.Delete(subDir, false);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Appends the delete entries to syncList in place and returns that same list.
        /// </summary>
        private List<string> CopyDeletedList(List<string> syncList, List<string> deleteList)
        {
            for (int i = 0; i < deleteList.Count; i++)
            {
                syncList.Add(deleteList[i]);
            }

            return syncList;
        }

        /// <summary>
        /// Iterate through the sync list and keep only the files whose target path is not inside a hidden (period-prefixed) folder
        /// </summary>
        /// <param name="destinationPath"></param>
        /// <param name="lstSync"></param>
        private List<string> GetValidFiles(string destinationPath, List<string> lstSync)
        {
            // Entries are tested as full target paths but returned in their original relative
            // form.
            List<string> validFiles = new List<string>();

            for (int i = 0; i < lstSync.Count; i++)
            {
                string destinationFile = Path.Combine(destinationPath, lstSync[i]);

                if (FolderIsValid(destinationFile))
                    validFiles.Add(lstSync[i]);
            }
            return validFiles;
        }

        /// <summary>
        /// Do not copy/display the files, that are part of hidden directories.
        /// 
        /// MacOSX computers usually generates folders starts with period (.) or these folders 
        /// are marked as hidden attributes
        /// </summary>
        /// <param name="folderPath"></param>
        /// <returns></returns>
        private static bool FolderIsValid(string folderPath)
        {
            // Walks from the given path up to the root and rejects it if any component, including
            // the file name and the target root's own folders, starts with a period. For example,
            // "C:\T\docs\.git\x" passes "x" and then fails at ".git".
            bool isValid = false;

            string parentpath = Path.GetDirectoryName(folderPath);
            string foldername = Path.GetFileName(folderPath);

            // Path.GetDirectoryName returns null only at a root such as "C:\", which ends the
            // recursion as valid.
            if (parentpath == null)
            {
                isValid = true;
            }
            else if (foldername.Substring(0, 1) == ".")
            {
                // Only the name prefix is checked here; file attributes are not read.
                isValid = false;
            }
            else if (parentpath != null)
            {
                // Directory.GetParent is given the current path, so each call moves one level up.
                isValid = (FolderIsValid(Directory.GetParent(folderPath).FullName));
            }
            return isValid;
        }

        /// <summary>
        /// Unlike the other call sites, this one requires _syncStatus to be set.
        /// </summary>
        private void ShowMessage(SyncMethods syncMethod, long currentIndex, long totalIndex)
        {
            _syncStatus(syncMethod, currentIndex, totalIndex);            
        }

        /// <summary>
        /// Called only at the end of a successful Start.
        /// </summary>
        private void CloseMessage()
        {
            if (_syncCompleted != null)
                _syncCompleted();            
        }

        #endregion

        #region delegate
        public enum TextCode
        {
            AlertForFileInUse
        }

        /// <summary>
        /// CurrentIndex is 1-based within TotalIndex; both are 0 during the manifest phases.
        /// </summary>
        public delegate void SyncStatus(SyncMethods syncMethod, long CurrentIndex, long TotalIndex);
        public delegate void SyncCompleted();
        public delegate void CallBacklog(string message);
        /// <summary>
        /// The phases that Start reports through SyncStatus.
        /// </summary>
        public enum SyncMethods
        {
            GenerateManifest, VerifingManifest, Delete, Copy
        }
        #endregion
    }
}
