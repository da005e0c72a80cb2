using System;
using System.Runtime.InteropServices;

using Microsoft.Office.Interop.MSProject;

using weldaVo.Utilities;
using weldaVo.IWInterfaces;
using Com.weldaVo.iwCommandUtilities;

namespace weldaVo.Work.Integration.Objects
{
    /// <summary>
    /// Wraps a running Microsoft Project COM application; all lookups compare full paths ordinal
    /// and case-insensitive, and most calls log and swallow COM failures instead of throwing.
    /// </summary>
    public class WProjectApplication : WOfficeApplication, IWProjectApplication
    {
        bool disposedValue;
        protected Application NativeApplication { get; set; }
        protected override string ApplicationName => "Microsoft Project";
        protected override string ApplicationExePath => FileUtil.GetExecFileAssociatedToExtension(".mpp", "open", true);

        public static IWProjectApplication CreateInstance(Application app)
        {
            return new WProjectApplication(app);
        }

        /// <summary>
        /// Marks the wrapper so Dispose releases the native COM object; use CreateInstance when the
        /// caller keeps ownership of the application.
        /// </summary>
        public static IWProjectApplication CreateComReleaseInstance(Application app)
        {
            WProjectApplication comInstance = new WProjectApplication(app) { ReleaseComObject = true };
            comInstance.OnCreateComInstance();
            return comInstance;
        }

        private WProjectApplication(Application app)
        {
            // A null application is rejected here, so every member can dereference
            // NativeApplication without a check until Dispose clears it.
            NativeApplication = app ?? throw new ArgumentNullException("app");
        }

        #region override WOfficeApplication methods
        /// <summary>
        /// check if Project application is visible or not.
        /// </summary>
        public override bool Visible => NativeApplication.Visible;

        public override bool CanSupportOleLinking()
        {
            return false;
        }

        /// <summary>
        /// Check if the file is opened in the integrated Project application
        /// </summary>
        /// <param name="fileName">file full path to be checked</param>
        /// <returns></returns>
        public override bool IsFileOpened(string fileName)
        {
            // Any COM failure while enumerating projects is logged and reported as not opened.
            bool isFileOpened = false;
            try
            {
                foreach (Project pj in NativeApplication.Projects)
                {
                    if (pj != null && string.Compare(pj.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        isFileOpened = true;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.ET_WELDAVO, ex, "IsFileOpened");
            }
            return isFileOpened;
        }

        /// <summary>
        /// Check if the file is opened in the integrated Project application
        /// </summary>
        /// <param name="fileName">file full path to be checked</param>
        /// <param name="checkProtectedFile">indicate if to check the protected file as well</param>
        /// <param name="integratedDoc">[optional out] the opened IWDocument object</param>
        /// <returns></returns>
        public override bool IsFileOpened(string fileName, bool checkProtectedFile, out IWIntegratedDocument integratedDoc)
        {
            // The out value is set first so it is null on every false return, including after a
            // caught exception.
            integratedDoc = null;
            if (string.IsNullOrEmpty(fileName))
            {
                return false;
            }

            try
            {
                foreach (Project pj in NativeApplication.Projects)
                {
                    if (pj != null && string.Compare(pj.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        integratedDoc = WProjectDocument.CreateInstance(pj, NativeApplication);
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.ET_WELDAVO, ex, "IsFileOpened");
            }
            return false;
        }

        /// <summary>
        /// Check if this source file is opened in the integrated Project application.
        /// </summary>
        /// <param name="fileName">file full path to be checked</param>
        /// <param name="integratedDoc">[optional out] the opened IWDocument object</param>
        /// <returns></returns>
        public override bool IsFileOpened(string fileName, out IWIntegratedDocument integratedDoc)
        {
            // Protected files are always included in this overload.
            return IsFileOpened(fileName, true, out integratedDoc);
        }

        public override bool IsFileOpenedBySource(IWDriveDocument wSource, bool validateSourceFileOpened, out IWIntegratedDocument integratedDoc)
        {
            integratedDoc = null;
            // Throws before the try if DocumentProfile is null, because only a null wSource is
            // guarded.
            if (wSource == null || string.IsNullOrEmpty(wSource.DocumentProfile.ID))
            {
                return false;
            }

            try
            {
                foreach (Project pj in NativeApplication.Projects)
                {
                    if (pj == null)
                    {
                        // A null entry ends the scan, so projects after it are never checked.
                        break;
                    }

                    if (FoundOpenedDriveFile(wSource, pj))
                    {
                        // A path match with validateSourceFileOpened false is skipped, and that
                        // project is not tried against the ID fallback below.
                        if (!validateSourceFileOpened) continue;

                        integratedDoc = WProjectDocument.CreateInstance(pj, NativeApplication);
                        return true;
                    }
                    else if (WDocumentManager.IsWorkSiteDocument(pj.FullName, out IWDocument fileDoc) && fileDoc.HasSameID(wSource.DocumentProfile))
                    {
                        integratedDoc = WProjectDocument.CreateInstance(pj, NativeApplication);
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.ET_WELDAVO, ex, "IsFileOpenedBySource");
            }

            return false;
        }

        /// <summary>
        /// True when any of the source's paths equals the project's full name; an empty Paths list
        /// gives false.
        /// </summary>
        private static bool FoundOpenedDriveFile(IWDriveDocument wSource, Project pj)
        {
            bool isFileFound = false;
            foreach (var filepath in wSource.Paths)
            {
                if (string.Compare(filepath, pj.FullName, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    isFileFound = true;
                    break;
                }
            }

            return isFileFound;
        }

        /// <summary>
        /// get the opened full name of this local partial name file.
        /// for exmaple: 'test.mpp' -> 'C:\\temp\\test.mpp'
        /// </summary>
        /// <param name="fileName">the full name or partial name of the file. </param>
        /// <returns>the full file name</returns>
        public override string GetOpenedFullNameByName(string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return fileName;
            }

            // A name that already carries a directory, such as 'C:\\temp\\test.mpp', is returned
            // unchanged without querying Project.
            if (!string.IsNullOrEmpty(System.IO.Path.GetDirectoryName(fileName)))
            {
                return fileName;
            }

            try
            {
                foreach (Project pj in NativeApplication.Projects)
                {
                    if (pj == null)
                    {
                        break;
                    }
                    // Matches on the short Name, so with two open files of the same name in
                    // different folders the first one wins.
                    if (string.Compare(pj.Name, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        return pj.FullName;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.ET_WELDAVO, ex, "GetOpenedFullNameByName");
            }
            // Null, not the input, when no open project has that name or the lookup failed.
            return null;
        }

        /// <summary>
        /// try to return the active Project document
        /// </summary>
        /// <returns></returns>
        public override IWOfficeDocument ActiveDocument
        {
            get
            {
                Project project = null;
                try
                {
                    // Nothing is wrapped when no project is open; CreateInstance then returns null
                    // for the null project.
                    if (GetFileCount(true) > 0)
                    {
                        project = NativeApplication.ActiveProject;
                        if (project == null)
                        {
                            // The Projects collection is 1-based, so index 1 is its first item.
                            project = NativeApplication.Projects[1]; // get the first project in the collection
                        }
                    }
                }
                catch { return null; }
                return WProjectDocument.CreateInstance(project, NativeApplication);
            }
        }

        /// <summary>
        /// Retrieve the handle to the active Office window.
        /// Zero if cannot get the active window handle
        /// </summary>
        /// <returns></returns>
        public override IntPtr GetActiveWindowHandle()
        {
            // Always zero for Project; callers must treat zero as no handle.
            return IntPtr.Zero;
        }
        #endregion override WOfficeApplication

        #region override WApplication methods
        /// <summary>
        /// Find and return the integrated Office document opened in this application
        /// </summary>
        /// <param name="fileName">the full file name of the file opened as Office document</param>
        /// <param name="includeProtectedFile">If it is true, this method will try to get the Office document or hidden document instance of this protected file.</param>
        /// <returns></returns>
        public override IWOfficeDocument GetOfficeDocument(string fileName, bool includeProtectedFile)
        {
            try
            {
                // A count of zero, including when counting itself failed, skips the enumeration.
                if (GetFileCount(includeProtectedFile) == 0)
                {
                    return null;
                }

                foreach (Project pj in NativeApplication.Projects)
                {
                    if (pj != null && string.Compare(pj.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        return WProjectDocument.CreateInstance(pj, NativeApplication);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.ET_WELDAVO, ex, "GetOfficeDocument");
                return null;
            }
            return null;
        }

        /// <summary>
        /// Close the project from Microsoft Project.
        /// For MS Project, it will not close the app if it is the only document, this is the behavior rule of native MS Project.
        /// 
        /// NOTE: According to The current design, this functionality is used to close the document that 
        /// participates in BM communication. The documents that do not participate in BM communication 
        /// cannot be closed with this call.
        /// </summary>
        /// <param name="fileName">the full path file name of the document to be closed</param>
        /// <returns>true: success, false: failed</returns>
        public override bool CloseFile(string fileName)
        {
            Log.TraceEnter();
            bool res = false;
            try
            {
                // Fails fast without touching Project when there is no application or no file
                // name.
                if (NativeApplication == null || string.IsNullOrEmpty(fileName))
                {
                    return res;
                }

                // Project closes the active project, so the named one is activated first and
                // closed with a save prompt; false when no open project has that name.
                foreach (Project pj in NativeApplication.Projects)
                {
                    if (pj != null && string.Compare(pj.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        pj.Activate();
                        NativeApplication.FileCloseEx(PjSaveType.pjPromptSave);
                        res = true;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.ET_WARNING, ex, "CloseFile");
            }

            Log.TraceExit();
            return res;
        }

        /// <summary>
        /// Get the open file count in this native application
        /// </summary>
        /// <param name="includeProtectedFile">indicate if to count the protected files too.</param>
        /// <returns></returns>
        public override int GetFileCount(bool includeProtectedFile)
        {
            // Stays 0 when Projects is null or the call throws, so callers cannot tell an empty
            // application from a failed query.
            int count = 0;
            try
            {
                var projects = NativeApplication.Projects;
                if (projects != null)
                {
                    count = projects.Count;
                }
            }
            catch (COMException cex)
            {
                // A busy COM server is an expected state and is not logged; other COM errors are,
                // and any non-COM exception escapes this method.
                if (cex.ErrorCode != RPC_E_SERVERCALL_RETRYLATER) // if RPC server busy, return 0;
                {
                    Log.PublishException(ExceptionType.ET_WELDAVO, cex, "GetProjectCount");
                }
            }
            return count;
        }

        /// <summary>
        /// Remove the specified file from the Feature MRU list of native office application.
        /// This is to help system to avoid accidentially edit the local file.
        /// Some integrated user could leverage this to create local copy of their checked out Work file.
        /// </summary>
        /// <param name="fileName">File needs to remove from MRU list.</param>
        /// <param name="deleteLocal">true: indicate to delete the local file physically; false: leave it there</param>
        /// <returns></returns>
        public override bool RemoveFromFileMRU(string fileName, bool deleteLocal)
        {
            bool removed = false;
            Log.TraceEnter();
            try
            {
                // The registry path includes the running application's version as reported by
                // Project.
                string strSubPath = "Software\\Microsoft\\Office\\" + NativeApplication.Version + "\\MS Project\\User MRU";
                removed = BaseRemoveFileMRU(fileName, strSubPath, GetMaxRecentDisplay());

                // FileExists returns an int, and only 1 triggers deletion; removed becomes true
                // after deletion even if no MRU entry was removed.
                if (deleteLocal && FileUtil.FileExists(fileName) == 1)
                {
                    Log.Debug("Attempt to delete local file: " + fileName + ".");
                    FileUtil.DeleteFile(fileName);
                    removed = true;
                }
            }
            catch (Exception ex)
            {
                // Any failure, including one after a successful MRU removal, reports false.
                removed = false;
                Log.PublishException(ExceptionType.ET_STOP_ERROR, ex, "RemoveFromFileMRU");
            }
            Log.TraceExit($"{removed}");
            return removed;
        }

        /// <summary>
        /// Reads the user's MRU display limit from the File MRU key; returns 50 when the key is
        /// missing or the value does not parse as an integer.
        /// </summary>
        private int GetMaxRecentDisplay()
        {
            string userKeyPath = "Software\\Microsoft\\Office\\" + NativeApplication.Version + "\\MS Project\\File MRU";
            using (var subKey = IWorkRegistry.CurrentUser().OpenSubKey(userKeyPath, false))
            {
                if (subKey != null && int.TryParse(subKey.GetValue("Max Display", 50).ToString(), out int max))
                {
                    return max;
                }
            }

            return 50;
        }
        #endregion IWApplication

        protected override void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                // The native application is released only by instances created with
                // CreateComReleaseInstance; base.Dispose still runs on every call.
                if (ReleaseComObject)
                {
                    DisposeComInstance(NativeApplication);
                    NativeApplication = null;
                }

                disposedValue = true;
            }

            base.Dispose(disposing);
        }
    }
}
