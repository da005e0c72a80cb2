using System;
using System.Text.RegularExpressions;

using Microsoft.Office.Interop.Visio;

using weldaVo.Utilities;
using weldaVo.IWInterfaces;
using Com.weldaVo.iwCommandUtilities;

namespace weldaVo.Work.Integration.Objects
{
    /// <summary>
    /// Wraps a running Visio COM application; lookups compare full paths ordinal and
    /// case-insensitive, and most calls log and swallow COM failures.
    /// </summary>
    public class WVisioApplication : WOfficeApplication, IWVisioApplication
    {
        bool disposedValue;

        protected Application NativeApplication { get; set; }
        protected override string ApplicationName => "Microsoft Visio";
        protected override string ApplicationExePath => FileUtil.GetExecFileAssociatedToExtension(".vsdx", "open", true);

        public static IWVisioApplication CreateInstance(Application app)
        {
            return new WVisioApplication(app);
        }

        /// <summary>
        /// Marks the wrapper so Dispose releases the native COM object; use CreateInstance when the
        /// caller keeps ownership.
        /// </summary>
        public static IWVisioApplication CreateComReleaseInstance(Application app)
        {
            WVisioApplication comInstance = new WVisioApplication(app) { ReleaseComObject = true };
            comInstance.OnCreateComInstance();
            return comInstance;
        }

        private WVisioApplication(Application app)
        {
            // A null application is rejected, so members can use NativeApplication until Dispose
            // clears it.
            NativeApplication = app ?? throw new ArgumentNullException("app");
        }

        #region override WOfficeApplication methods
        /// <summary>
        /// check if Visio application is visible or not.
        /// </summary>
        public override bool Visible => NativeApplication.Visible;

        public override bool CanSupportOleLinking()
        {
            return false;
        }

        /// <summary>
        /// Check if the file is opened in the integrated Visio application
        /// </summary>
        /// <param name="fileName">file full path to be checked</param>
        /// <returns></returns>
        public override bool IsFileOpened(string fileName)
        {
            bool isFileOpened = false;
            try
            {
                foreach (Document doc in NativeApplication.Documents)
                {
                    if (doc != null && string.Compare(doc.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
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
        /// Check if the file is opened in the integrated Visio application
        /// </summary>
        /// <param name="fileName">file full path to be checked</param>
        /// <param name="checkProtectedFile">indicate if to check the protected file as well</param>
        /// <param name="integratedDoc">[optional out] the opened IWDocument object</param>
        /// <returns></returns>
        public override bool IsFileOpened(string fileName, bool checkProtectedFile, out IWIntegratedDocument integratedDoc)
        {
            // The out value is set first so it is null on every false return.
            integratedDoc = null;
            if (string.IsNullOrEmpty(fileName))
            {
                return false;
            }

            try
            {
                foreach (Document doc in NativeApplication.Documents)
                {
                    if (doc != null && string.Compare(doc.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        integratedDoc = WVisioDocument.CreateInstance(doc, NativeApplication);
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
        /// Check if this source file is opened in the integrated Visio application.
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
            // Throws before the try if DocumentProfile is null; only a null wSource is guarded.
            if (wSource == null || string.IsNullOrEmpty(wSource.DocumentProfile.ID))
            {
                return false;
            }

            try
            {
                foreach (Document doc in NativeApplication.Documents)
                {
                    if (doc == null)
                    {
                        // A null entry ends the scan, so later documents are not checked.
                        break;
                    }

                    if (FoundOpenedDriveFile(wSource, doc))
                    {
                        // A path match with validateSourceFileOpened false is skipped and not
                        // retried by the ID fallback.
                        if (!validateSourceFileOpened) continue;

                        integratedDoc = WVisioDocument.CreateInstance(doc, NativeApplication);
                        return true;
                    }
                    else if (WDocumentManager.IsWorkSiteDocument(doc.FullName, out IWDocument fileDoc) && fileDoc.HasSameID(wSource.DocumentProfile))
                    {
                        integratedDoc = WVisioDocument.CreateInstance(doc, NativeApplication);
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
        /// True when any source path equals the document's full name; empty Paths gives false.
        /// </summary>
        private static bool FoundOpenedDriveFile(IWDriveDocument wSource, Document doc)
        {
            bool isFileFound = false;
            foreach (var filepath in wSource.Paths)
            {
                if (string.Compare(filepath, doc.FullName, StringComparison.OrdinalIgnoreCase) == 0)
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

            // A name with a directory is returned unchanged without querying Visio.
            if (!string.IsNullOrEmpty(System.IO.Path.GetDirectoryName(fileName)))
            {
                return fileName;
            }

            try
            {
                foreach (Document doc in NativeApplication.Documents)
                {
                    // Matches on the short Name, so the first of several same-named files wins.
                    if (doc != null && string.Compare(doc.Name, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        return doc.FullName;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.ET_WELDAVO, ex, "GetOpenedFullNameByName");
            }
            return null;
        }

        /// <summary>
        /// Send command to Visio application to print out this visio file
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public override bool PrintoutOpenedFile(string fileName)
        {
            bool printed = false;
            try
            {
                foreach (Document doc in NativeApplication.Documents)
                {
                    // Prints only the first document whose full name matches; printed stays false
                    // when none matches.
                    if (doc != null && string.Compare(doc.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        doc.Print();

                        printed = true;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                // This one HRESULT is treated as a successful print and is not logged, so the
                // caller goes on to close the file.
                if (ex.HResult == -2032466955)
                {
                    printed = true;
                    return printed; // return success to close the file silently
                }

                Log.PublishException(ExceptionType.ET_WELDAVO, ex, "PrintoutOpenedFile");
            }
            return printed;
        }

        /// <summary>
        /// try to return the active Visio document
        /// </summary>
        /// <returns></returns>
        public override IWOfficeDocument ActiveDocument
        {
            get
            {
                try
                {
                    // A null Documents collection does not return here; it falls through to
                    // ActiveDocument.
                    if (NativeApplication.Documents?.Count == 0)
                    {
                        return null;
                    }
                    Document document = NativeApplication.ActiveDocument;
                    return WVisioDocument.CreateInstance(document, NativeApplication);
                }
                catch { return null; }
            }

        }

        /// <summary>
        /// Retrieve the handle to the active Office window.
        /// Zero if cannot get the active window handle
        /// </summary>
        /// <returns></returns>
        public override IntPtr GetActiveWindowHandle()
        {
            // Zero when the handle cannot be read.
            IntPtr hwnd = IntPtr.Zero;
            try
            {
                hwnd = new IntPtr(NativeApplication.WindowHandle32);
            }
            catch
            {
            }

            return hwnd;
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
                // A count of zero, including a failed count, skips the enumeration.
                if (GetFileCount(includeProtectedFile) == 0)
                {
                    return null;
                }

                foreach (Document doc in NativeApplication.Documents)
                {
                    if (doc != null && string.Compare(doc.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        return WVisioDocument.CreateInstance(doc, NativeApplication);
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
        /// Close the File from Microsoft Visio.
        /// For MS Visio, it will not close the app if it is the only document, this is the behavior rule of native MS Visio.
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
                // Fails fast without touching Visio when there is no application or no file name.
                if (NativeApplication == null || string.IsNullOrEmpty(fileName))
                {
                    return res;
                }

                // make sure the document still exist, because sometimes the handler gets lost from MS Visio when file is closing
                Document doc = GetDocumentByName(fileName);
                if (doc != null)
                {
                    // Only the document matching fileName is closed, and its COM reference is
                    // released right after.
                    doc.Close();
                    ComUtil.ComRelease(doc);
                    res = true;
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
            // Every exception is swallowed and gives 0, so a failed query looks like an empty
            // application.
            int count = 0;
            try
            {
                var documents = NativeApplication.Documents;
                if (documents != null)
                {
                    count = documents.Count;
                }
            }
            catch
            {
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
                // Each non-digit character of the version becomes a dot before it is placed in the
                // registry path.
                string strSubPath = "Software\\Microsoft\\Office\\" + Regex.Replace(NativeApplication.Version, "[^0-9]", ".") + "\\Visio\\User MRU";
                removed = BaseRemoveFileMRU(fileName, strSubPath, GetMaxRecentDisplay());

                // Unlike the Project version, deleting the local file does not set removed; the
                // result reflects only the MRU removal.
                if (deleteLocal && FileUtil.FileExists(fileName) == 1)
                {
                    Log.Debug("Attempt to delete local file: " + fileName + ".");
                    FileUtil.DeleteFile(fileName);
                }
            }
            catch (Exception ex)
            {
                removed = false;
                Log.PublishException(ExceptionType.ET_STOP_ERROR, ex, "RemoveFromFileMRU");
            }
            Log.TraceExit($"{removed}");
            return removed;
        }

        /// <summary>
        /// find the document by this fileName
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        private Document GetDocumentByName(string fileName)
        {
            // make sure the document still exist, because sometimes the handler gets lost from application when file is closing
            if (NativeApplication == null || string.IsNullOrEmpty(fileName))
            {
                return null;
            }

            try
            {
                // The count check skips enumeration when the collection is null or empty.
                if (NativeApplication.Documents?.Count > 0)
                {
                    foreach (Document doc in NativeApplication.Documents)
                    {
                        if (string.Compare(doc.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                        {
                            return doc;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.ET_WARNING, ex, "GetDocumentByName");
            }

            return null;
        }

        /// <summary>
        /// Reads the user's MRU display limit under the same normalized version; returns 50 when
        /// the key is missing or the value does not parse.
        /// </summary>
        private int GetMaxRecentDisplay()
        {
            string userKeyPath = "Software\\Microsoft\\Office\\" + Regex.Replace(NativeApplication.Version, "[^0-9]", ".") + "\\Visio\\File MRU";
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
                // The native application is released only by instances from
                // CreateComReleaseInstance; base.Dispose runs on every call.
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
