using Microsoft.Office.Interop.Excel;

using weldaVo.IWInterfaces;
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using Com.weldaVo.iwCommandUtilities;
using weldaVo.Common.Properties;
using weldaVo.iwObjects;
using weldaVo.Utilities;

namespace weldaVo.Work.Integration.Objects
{
    /// <summary>
    /// Excel application object.
    /// </summary>
    public class WExcelApplication : WOfficeApplication, IWExcelApplication
    {
        private bool disposedValue;

        /// <summary>
        /// Property for native Excel application.
        /// </summary>
        protected Microsoft.Office.Interop.Excel.Application NativeApplication { get; set; } = null;

        /// <summary>
        /// Application Name for the Office Application Object
        /// </summary>
        protected override string ApplicationName
        {
            get
            {
                return "Microsoft Excel";
            }
        }

        /// <summary>
        /// Application Executable/EXE path for the Office object
        /// </summary>
        /// <remarks>
        /// This value shall be used for to verify if the application
        /// is already instantiated or not.
        /// </remarks>
        protected override string ApplicationExePath
        {
            get
            {
                // The executable comes from whichever program opens .xlsx files, so it follows the
                // current file association.
                return FileUtil.GetExecFileAssociatedToExtension(".xlsx", "open", true);
            }
        }

        /// <summary>
        /// value indicates to update link at open or not
        /// -1: not get value or restored value.
        ///  1: currect value is 1, indicates to update link at open.
        ///  0: currect value is 0, indicates to NOT update link at open.
        /// </summary>
        private int _updateLinksAtOpen = -1;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="app">Excel application.</param>
        private WExcelApplication(Microsoft.Office.Interop.Excel.Application app)
        {
            NativeApplication = app ?? throw new ArgumentNullException("app");
        }

        /// <summary>
        /// Create an Excel application object from the object of <paramref name="app"/>.
        /// </summary>
        /// <param name="app">Microsoft Excle Application Interface object.</param>
        /// <returns>An Excel application object.</returns>
        public static IWExcelApplication CreateInstance(Microsoft.Office.Interop.Excel.Application app)
        {
            return new WExcelApplication(app);
        }

        /// <summary>
        /// Create an Excel application object from the object of <paramref name="app"/>.
        /// </summary>
        /// <remarks>
        /// The Application built within this method support MS Office 2k10 with ProtectedViewWindows
        /// </remarks>
        /// <param name="app">Microsoft Excel Application Interface object.</param>
        /// <returns>An Excel application object.</returns>
        public static IWExcelApplication CreateComReleaseInstance(Microsoft.Office.Interop.Excel.Application app)
        {
            // ReleaseComObject set here makes Dispose release the native application; instances
            // from CreateInstance leave it in place.
            WExcelApplication comInstance = new WExcelApplication(app) { ReleaseComObject = true };
            comInstance.OnCreateComInstance();
            return comInstance;
        }

        /// <summary>
        /// Indicates whether to show the instance windows or not.
        /// </summary>
        public override bool Visible
        {
            get
            {
                return NativeApplication.Visible;
            }
        }

        /// <summary>
        /// To check teh runnin cloud integration application supports Smart link or not.
        /// </summary>
        /// <returns>Returns true for Excel Cloud Integration</returns>
        public override bool CanSupportOleLinking()
        {
            return true;
        }
        /// <summary>
        /// Override of WOfficeApplication.OnOpenDocument
        /// </summary>
        /// <param name="fullName">FileName to open from Drive</param>
        /// <returns></returns>
        protected override bool OnOpenDocument(string fullName)
        {
            Log.TraceEnter();
            // An already open file, including one in protected view, counts as success without
            // calling Open again.
            if (IsFileOpened(fullName, true, out IWIntegratedDocument openedDoc))
            {
                (openedDoc as IDisposable)?.Dispose();
                Log.TraceExit("already opened");
                return true;
            }

            bool result = false;
            Workbooks workbooks = null;
            Workbook workbook = null;
            try
            {
                workbooks = NativeApplication.Workbooks;
                // Every optional argument is left at its default, so the update-links prompt,
                // read-only state and passwords are Excel's own.
                workbook = workbooks.Open(fullName, Missing.Value, Missing.Value, Missing.Value,
                    Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value,
                    Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value);
                result = (workbook != null);
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.Error, ex);
            }
            finally
            {
                // The workbook reference is released straight after opening; the workbook itself
                // stays open in Excel.
                ComUtil.ComRelease(workbook);
                ComUtil.ComRelease(workbooks);
            }
            Log.TraceExit($"{result}");
            return result;
        }

        /// <summary>
        /// Check if specified file is opened in the Excel instance.
        /// </summary>
        /// <param name="fileName">FullName of file.</param>
        /// <returns>true if opened; otherwise, false.</returns>
        public override bool IsFileOpened(string fileName)
        {
            bool ret = false;
            try
            {
                foreach (Workbook workbook in NativeApplication.Workbooks)
                {
                    // FullName is compared ignoring case, since Windows paths are not case
                    // sensitive.
                    if (string.Compare(workbook?.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        ret = true;
                        break;
                    }

                    //If we are running in the loop, we want to release the RCW at every iteration.
                    ComUtil.ComRelease(workbook);
                }
            }
            catch (Exception exception)
            {
                Log.PublishException(ExceptionType.Error, exception, $"IsFileOpened");
            }
            return ret;
        }

        /// <summary>
        /// Check if specified file is opened in the Excel instance.
        /// </summary>
        /// <param name="fileName">FullName of file.</param>
        /// <param name="checkProtectedFile">true if will check the file in ProtectedView.</param>
        /// <param name="integratedDoc">An IWOfficeDocument of found document object in ProtectedView</param>
        /// <returns>true if opened; otherwise, false.</returns>
        public override bool IsFileOpened(string fileName, bool checkProtectedFile, out IWIntegratedDocument integratedDoc)
        {
            integratedDoc = null;
            if (string.IsNullOrEmpty(fileName))
            {
                return false;
            }

            try
            {
                // Protected view windows are searched before regular workbooks, so a protected
                // copy is the one wrapped and returned.
                if (checkProtectedFile)
                {
                    foreach (ProtectedViewWindow protectedViewWindow in NativeApplication.ProtectedViewWindows)
                    {
                        Workbook excelWorkbook = protectedViewWindow?.Workbook;
                        if (excelWorkbook != null)
                        {
                            if (string.Compare(excelWorkbook.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                            {
                                // The matched workbook is kept for the wrapper; only the window is
                                // released.
                                integratedDoc = WExcelDocument.CreateInstance(excelWorkbook, NativeApplication);

                                //If we are running in the loop, we want to release the RCW at every iteration.
                                ComUtil.ComRelease(protectedViewWindow);

                                return true;
                            }
                            ComUtil.ComRelease(excelWorkbook);
                        }
                        ComUtil.ComRelease(protectedViewWindow);
                    }
                }

                foreach (Workbook excelWorkbook in NativeApplication.Workbooks)
                {
                    if (excelWorkbook != null && string.Compare(excelWorkbook.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        integratedDoc = WExcelDocument.CreateInstance(excelWorkbook, NativeApplication);
                        return true;
                    }
                    ComUtil.ComRelease(excelWorkbook);
                }
            }
            catch (Exception exception)
            {
                Log.PublishException(ExceptionType.Error, exception, $"IsFileOpened");
            }

            return false;
        }

        /// <summary>
        /// Check if specified file is opened in the Excel instance, including files in ProtectedView.
        /// </summary>
        /// <param name="fileName">FullName of file.</param>
        /// <param name="integratedDoc">A WExcelDocument of the opened file if found.</param>
        /// <returns>true if opened; otherwise, false.</returns>
        public override bool IsFileOpened(string fileName, out IWIntegratedDocument integratedDoc)
        {
            return IsFileOpened(fileName, true, out integratedDoc);
        }

        /// <summary>
        /// Check if the integratedDoc is belongs to an opened document with source of the <paramref name="wSource"/>
        /// </summary>
        /// <param name="wSource">Drive document to look for.</param>
        /// <param name="validateSourceFileOpened">true to accept a match on the drive document paths.</param>
        /// <param name="integratedDoc">A WExcelDocument, returns true, forceutall for below situations
        /// as possible:
        /// 1. document profile ID is the same;
        /// 2. fullpath is the same;
        /// 3. fullpath of opened document is in the list of drive document paths.
        /// </param>
        /// <returns>true if opened; otherwise, false.</returns>
        public override bool IsFileOpenedBySource(IWDriveDocument wSource, bool validateSourceFileOpened, out IWIntegratedDocument integratedDoc)
        {
            integratedDoc = null;
            // A source without a profile ID cannot be matched by ID, so it is rejected before any
            // COM call.
            if (wSource == null || string.IsNullOrEmpty(wSource.DocumentProfile.ID))
            {
                return false;
            }

            try
            {
                foreach (ProtectedViewWindow protectedViewWindow in NativeApplication.ProtectedViewWindows)
                {
                    Workbook excelWorkbook = protectedViewWindow?.Workbook;
                    // A null workbook stops the whole scan here rather than skipping the window,
                    // so later windows and the Workbooks loop are still covered by the second loop
                    // only.
                    if (excelWorkbook == null) break;
                    if (FoundOpenedDriveFile(wSource, excelWorkbook))
                    {
                        // When validateSourceFileOpened is false, a path match is skipped; only a
                        // document profile ID match can return true then. The skipped workbook and
                        // window are not released on this path.
                        if (!validateSourceFileOpened)
                        {
                            continue;
                        }

                        integratedDoc = WExcelDocument.CreateInstance(excelWorkbook, NativeApplication);

                        //If we are running in the loop, we want to release the RCW at every iteration.
                        ComUtil.ComRelease(protectedViewWindow);

                        return true;
                    }
                    else if (WDocumentManager.IsWorkSiteDocument(excelWorkbook.FullName, out var wDocument) &&
                            wDocument.HasSameID(wSource.DocumentProfile))
                    {
                        integratedDoc = WExcelDocument.CreateInstance(excelWorkbook, NativeApplication);

                        //If we are running in the loop, we want to release the RCW at every iteration.
                        ComUtil.ComRelease(protectedViewWindow);

                        return true;
                    }
                    ComUtil.ComRelease(excelWorkbook);
                    ComUtil.ComRelease(protectedViewWindow);
                }

                // Regular workbooks are checked only after all protected view windows, so a
                // protected view copy is returned first.
                foreach (Workbook excelWorkbook in NativeApplication.Workbooks)
                {
                    if (excelWorkbook == null) break;
                    if (FoundOpenedDriveFile(wSource, excelWorkbook))
                    {
                        if (!validateSourceFileOpened)
                        {
                            continue;
                        }

                        integratedDoc = WExcelDocument.CreateInstance(excelWorkbook, NativeApplication);
                        return true;
                    }
                    else if (WDocumentManager.IsWorkSiteDocument(excelWorkbook.FullName, out var wDocument) &&
                            wDocument.HasSameID(wSource.DocumentProfile))
                    {
                        integratedDoc = WExcelDocument.CreateInstance(excelWorkbook, NativeApplication);
                        return true;
                    }
                    ComUtil.ComRelease(excelWorkbook);
                }
            }
            catch (Exception exception)
            {
                Log.PublishException(ExceptionType.Error, exception, $"IsFileOpenedBySource");
            }
            return false;
        }

        /// <summary>
        /// Check if specified file is in the ProtectedView mode in the Excel instance.
        /// </summary>
        /// <param name="fileName">FullName of file.</param>
        /// <returns>true if opened in Protected View; otherwise, false.</returns>
        public override bool IsFileProtected(string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return false;
            }

            try
            {
                foreach (ProtectedViewWindow protectedViewWindow in NativeApplication.ProtectedViewWindows)
                {
                    Workbook excelWorkbook = protectedViewWindow?.Workbook;
                    if (excelWorkbook != null)
                    {
                        if (string.Compare(excelWorkbook.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                        {
                            ComUtil.ComRelease(excelWorkbook);

                            //If we are running in the loop, we want to release the RCW at every iteration.
                            ComUtil.ComRelease(protectedViewWindow);

                            return true;
                        }
                        ComUtil.ComRelease(excelWorkbook);
                    }
                    ComUtil.ComRelease(protectedViewWindow);
                }
            }
            catch (Exception exception)
            {
                Log.PublishException(ExceptionType.Error, exception, $"IsFileProtected");
            }

            return false;
        }

        private static bool FoundOpenedDriveFile(IWDriveDocument wSource, Workbook excelWorkbook)
        {
            var foundMatchedFile = false;
            // Every path of the drive document is compared, ignoring case, against the workbook's
            // full name; an empty Paths list never matches.
            foreach (var path in wSource.Paths)
            {
                if (string.Compare(path, excelWorkbook.FullName, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    foundMatchedFile = true;
                    break;
                }
            }

            return foundMatchedFile;
        }

        /// <summary>
        /// Get FullName for opened file with the <paramref name="fileName"/>.
        /// </summary>
        /// <param name="fileName">FileName of file.</param>
        /// <returns>Valid FullName of file if <paramref name="fileName"/> is valid; otherwise, <paramref name="fileName"/> .</returns>
        public override string GetOpenedFullNameByName(string fileName)
        {
            string fileFullName = string.Empty;
            if (string.IsNullOrEmpty(fileName)) { return fileName; }
            // A name that already has a directory part is returned unchanged, without searching.
            if (!string.IsNullOrEmpty(Path.GetDirectoryName(fileName))) { return fileName; }

            try
            {
                foreach (Workbook excelWorkbook in NativeApplication.Workbooks)
                {
                    if (excelWorkbook == null) break;
                    if (string.Compare(excelWorkbook.Name, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        fileFullName = excelWorkbook.FullName;
                        ComUtil.ComRelease(excelWorkbook);
                        break;
                    }
                    ComUtil.ComRelease(excelWorkbook);
                }

                // This loop runs even after a match in Workbooks and may overwrite fileFullName
                // with a protected view match of the same name.
                foreach (ProtectedViewWindow protectedViewWindow in NativeApplication.ProtectedViewWindows)
                {
                    Workbook excelWorkbook = protectedViewWindow?.Workbook;
                    if (excelWorkbook == null) break;
                    if (string.Compare(excelWorkbook.Name, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        fileFullName = excelWorkbook.FullName;
                        ComUtil.ComRelease(excelWorkbook);

                        //If we are running in the loop, we want to release the RCW at every iteration.
                        ComUtil.ComRelease(protectedViewWindow);

                        break;
                    }
                    ComUtil.ComRelease(excelWorkbook);
                    ComUtil.ComRelease(protectedViewWindow);
                }
            }
            catch (Exception exception)
            {
                Log.PublishException(ExceptionType.Error, exception, $"GetOpenedFullNameByName");
            }

            // With no match the result is an empty string, not the passed name.
            return fileFullName;
        }

        /// <summary>
        /// enable file open or insert if Excel is running
        /// </summary>
        /// <remarks>
        /// if cell is focused, we need to release the focus.
        /// </remarks>
        public override void EnableFileOpenOrInsert()
        {
            RemoveCellFocus();
        }

        /// <summary>
        /// remove the focus of focused cell
        /// </summary>
        private void RemoveCellFocus()
        {
            if (IsFocusInCell())
            {
                // ENTER commits the pending cell edit, because Excel rejects open and insert calls
                // while a cell is in edit mode.
                SendKeys.SendWait("{ENTER}");
            }
        }

        /// <summary>
        /// check if an opened document is blocking others from opening
        /// </summary>
        /// <returns>true if an opened document is blocking others from opening; otherwise false. </returns>
        public override bool IsOperatingInsideOtherContainer()
        {
            Log.TraceEnter();
            bool ret = false;
            try
            {
                // Counting leaves out protected view windows, so ActiveDocument is read only when
                // a regular workbook is open.
                if (GetFileCount(false) > 0)
                {
                    using (var document = ActiveDocument)
                    {
                        if (document != null)
                        {
                            ret = document.IsOperatingInsideOtherContainer();
                        }
                    }
                }
            }
            catch
            {
            }

            Log.TraceExit($"return : {ret}");
            return ret;
        }

        /// <summary>
        /// Print opened file if found.
        /// </summary>
        /// <param name="fileName">File name</param>
        /// <returns>true if found; otherwise, false.</returns>
        public override bool PrintoutOpenedFile(string fileName)
        {
            bool ret = false;
            Workbooks workbooks = null;

            try
            {
                workbooks = NativeApplication.Workbooks;
                foreach (Workbook excelWorkbook in workbooks)
                {
                    if (excelWorkbook != null
                        && string.Compare(excelWorkbook.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        // PrintOutEx prints with Excel's defaults, and only the first workbook
                        // whose full name matches is printed.
                        excelWorkbook.PrintOutEx();
                        ret = true;
                        ComUtil.ComRelease(excelWorkbook);
                        break;
                    }
                    ComUtil.ComRelease(excelWorkbook);
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.Error, ex, $"PrintoutOpenedFile");
            }
            finally
            {
                ComUtil.ComRelease(workbooks);
            }

            return ret;
        }

        /// <summary>
        /// Get instance of IWOfficeDocument for opened office document.
        /// </summary>
        /// <param name="fileName">Office document's name.</param>
        /// <param name="includeProtectedFile">true, find in protect mode also.</param>
        /// <returns>An instance of IWOfficeDocument instance or null.</returns>
        public override IWOfficeDocument GetOfficeDocument(string fileName, bool includeProtectedFile)
        {
            Log.TraceEnter();
            Workbooks workbooks = null;
            ProtectedViewWindows protectedViewWindows = null;

            try
            {
                workbooks = NativeApplication.Workbooks;
                foreach (Workbook workbook in workbooks)
                {
                    // Regular workbooks are searched before protected view windows, so a file open
                    // both ways returns its regular workbook.
                    if (string.Compare(workbook.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        Log.TraceExit("fileName : " + fileName + ", return : valid object");
                        // The matching workbook is handed to the document wrapper and is not
                        // released here; the finally block releases only the collections.
                        return WExcelDocument.CreateInstance(workbook, NativeApplication);
                    }
                    ComUtil.ComRelease(workbook);
                }

                if (includeProtectedFile)
                {
                    protectedViewWindows = NativeApplication.ProtectedViewWindows;
                    if (protectedViewWindows != null)
                    {
                        foreach (ProtectedViewWindow protectedViewWindow in protectedViewWindows)
                        {
                            Workbook workbook = protectedViewWindow?.Workbook;
                            if (workbook != null && string.Compare(workbook.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                            {
                                Log.TraceExit($"fileName : {fileName}, return : valid object");
                                return WExcelDocument.CreateInstance(workbook, NativeApplication);
                            }
                            ComUtil.ComRelease(workbook);
                            ComUtil.ComRelease(protectedViewWindow);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                Log.PublishException(ExceptionType.Error, exception, $"GetOfficeDocument");
                return null;
            }
            finally
            {
                ComUtil.ComRelease(workbooks);
                ComUtil.ComRelease(protectedViewWindows);
            }

            Log.TraceExit();
            return null;
        }

        /// <summary>
        /// Get opend file count of this Excel instance.
        /// </summary>
        /// <returns>The count of opened file.</returns>
        public override int GetFileCount(bool includeProtectedFile)
        {
            Log.TraceEnter();
            int ret = 0;
            Workbooks workbooks = null;
            ProtectedViewWindows protectedViewWindows = null;
            try
            {
                workbooks = NativeApplication.Workbooks;
                if (workbooks != null) { ret = workbooks.Count; }
                if (includeProtectedFile)
                {
                    protectedViewWindows = NativeApplication.ProtectedViewWindows;
                    // Protected view windows are added to the workbook count, so the result is the
                    // number of both kinds of open files.
                    if (protectedViewWindows != null) { ret += protectedViewWindows.Count; }
                }
            }
            catch (COMException ex)
            {
                // Ignore error caused when Excel is down.
                if (ex.ErrorCode != RPC_E_SERVERCALL_RETRYLATER)
                {
                    Log.PublishException(ExceptionType.Error, ex, "GetWorkbookCount");
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.Error, ex, "GetWorkbookCount");
            }
            finally
            {
                ComUtil.ComRelease(protectedViewWindows);
                ComUtil.ComRelease(workbooks);
            }

            Log.TraceExit($"return : {ret}");
            return ret;
        }

        /// <summary>
        /// Get active window's handle.
        /// </summary>
        /// <returns>The handle of active window.</returns>
        public override IntPtr GetActiveWindowHandle()
        {
            IntPtr windowsHandle = IntPtr.Zero;

            try
            {
                windowsHandle = new IntPtr(NativeApplication.Hwnd);
            }
            catch
            {
            }

            return windowsHandle;
        }

        /// <summary>
        /// Close specified file in Excel.
        /// </summary>
        /// <param name="fileName">Specified file name.</param>
        /// <returns>true if file is closed or no need to close file; otherwise, false.</returns>
        public override bool CloseFile(string fileName)
        {
            Log.TraceEnter();

            bool ret = false;
            Workbooks excelWorkbooks = null;
            try
            {
                // Counting includes protected view windows so a file open only in protected view
                // is still searched.
                if (GetFileCount(true) > 0)
                {
                    // Protected view windows are searched first; a match there is closed without
                    // saving and its Close result is returned.
                    foreach (ProtectedViewWindow protectedViewWindow in NativeApplication.ProtectedViewWindows)
                    {
                        Workbook excelWorkbook = protectedViewWindow?.Workbook;
                        bool foundFile = false;
                        if (excelWorkbook != null)
                        {
                            if (string.Compare(excelWorkbook.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                            {
                                foundFile = true;
                                ret = protectedViewWindow.Close();
                            }
                            ComUtil.ComRelease(excelWorkbook);
                        }

                        //If we are running in the loop, we want to release the RCW at every iteration.
                        ComUtil.ComRelease(protectedViewWindow);

                        if (foundFile)
                        {
                            Log.TraceExit();
                            return ret;
                        }
                    }

                    excelWorkbooks = NativeApplication.Workbooks;
                    if (excelWorkbooks != null)
                    {
                        foreach (Workbook excelWorkbook in excelWorkbooks)
                        {
                            bool foundFile = false;
                            if (excelWorkbook != null)
                            {
                                if (string.Compare(excelWorkbook.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                                {
                                    foundFile = true;

                                    IWExcelDocument integratedDoc =
                                        WOfficeDocumentFactory.CreateOfficeDocument(excelWorkbook, NativeApplication) as IWExcelDocument;
                                    if (integratedDoc != null)
                                    {
                                        bool canceled = false;
                                        // A save that fails or is cancelled leaves the workbook
                                        // open and returns false.
                                        if (!integratedDoc.Save(true, ref canceled) || canceled)
                                        {
                                            integratedDoc.Dispose();
                                            ComUtil.ComRelease(excelWorkbook);
                                            Log.TraceExit();
                                            return false;
                                        }

                                        excelWorkbook.Close();
                                        integratedDoc.Dispose();

                                    }
                                }

                                ComUtil.ComRelease(excelWorkbook);
                            }

                            if (foundFile)
                            {
                                Log.TraceExit();
                                return true;
                            }
                        }
                    }
                }
            }
            catch (COMException ex)
            {
                Log.PublishException(ExceptionType.Error, ex, $"CloseFile");
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.Error, ex, $"CloseFile");
            }
            finally
            {
                ComUtil.ComRelease(excelWorkbooks);
            }

            Log.TraceExit();

            // Returns false when nothing is open, when no name matches, or on any exception.
            return false;
        }

        /// <summary>
        /// Remove specified file from file MRU, if possible i.e. if file is not opened.
        /// Only consider the Recent Files list
        /// </summary>
        /// <remarks>
        /// Caller needs to make sure specified file is not opened, otherwise
        /// delete local file could fail.
        /// </remarks>
        /// <param name="fileName">File name.</param>
        /// <param name="deleteLocal">Delete the file from the local path - do not keep since it was added to the MRU list.</param>
        /// <returns>true if file removed from file MRU; otherwise, false.</returns>
        public override bool RemoveFromFileMRU(string fileName, bool deleteLocal)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return false;
            }
            Log.TraceEnter();
            bool ret = false;

            RecentFiles recentFiles = null;

            try
            {
                recentFiles = NativeApplication.RecentFiles;
                if (recentFiles != null)
                {
                    // RecentFiles is a one-based collection, so the loop runs from 1 to Count
                    // inclusive.
                    for (int i = 1; i <= recentFiles.Count; i++)
                    {
                        RecentFile file = recentFiles[i];
                        if (string.Compare(file.Path, fileName, StringComparison.OrdinalIgnoreCase) == 0)
                        {
                            // Only the first matching entry is deleted; the loop stops at it.
                            file.Delete();
                            ret = true;
                            ComUtil.ComRelease(file);
                            break;
                        }
                        ComUtil.ComRelease(file);
                    }
                }

                // if the the file is to be deleted from local disk.
                if (deleteLocal && (FileUtil.FileExists(fileName) == 1))
                {
                    try
                    {
                        Log.Debug("Attempt to delete local file: " + fileName + ".");
                        FileUtil.DeleteFile(fileName);
                    }
                    catch (Exception ex)
                    {
                        // failed to delete local fie.
                        Log.PublishException(ExceptionType.Info, ex, "RemoveFromFileMRU");
                        ret = false;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.Info, ex, "RemoveFromFileMRU");
                ret = false;
            }
            finally
            {
                ComUtil.ComRelease(recentFiles);
            }

            Log.TraceExit($"return: {ret}");
            return ret;
        }

        /// <summary>
        /// Excel file open operation.
        /// </summary>
        /// <param name="fileName">Excel file open operation.</param>
        /// <param name="wsOpenType">Enum indicates the open type.</param>
        /// <param name="Cancel">promote check out cancel.</param>
        /// <returns>True if opens successfully.</returns>
        public bool OpenFile(string fileName, IWEnumAttemptFileOperation wsOpenType, ref bool Cancel)
        {
            Log.TraceEnter();
            bool ret = false;
            bool bExclusive = false;
            Workbook activeWorkbook = null;
            ProtectedViewWindows protectedViewWindow = null;
            Workbooks workbooks = null;
            Workbook wbk = null;
            IWIntegratedDocument integratedDoc = null;
            try
            {
                // An already open file, including one in protected view, returns false without
                // reopening; the wrapper made by the lookup is disposed at once.
                if (IsFileOpened(fileName, out integratedDoc) && integratedDoc != null)
                {
                    Log.TraceExit();
                    (integratedDoc as IDisposable)?.Dispose();
                    return false;
                }

                if (wsOpenType == IWEnumAttemptFileOperation.IWattemptEnumOpenForSpecificApp)
                {
                    bExclusive = true;
                }

                object excelExclusive = bExclusive;
                object corruptLoad = XlCorruptLoad.xlNormalLoad;
                object readOnly = Missing.Value;

                if (wsOpenType == IWEnumAttemptFileOperation.IWattemptEnumOpenProtected)
                {
                    protectedViewWindow = NativeApplication.ProtectedViewWindows;
                    // A protected open only asks ProtectedViewWindows to open the file and leaves
                    // ret false, so the caller sees false even when the window opens.
                    protectedViewWindow?.Open(fileName, Missing.Value, true, corruptLoad);
                }
                else
                {
                    // A non-exclusive open of a writable file is passed ReadOnly = true; an
                    // exclusive open, or a file already read-only on disk, leaves ReadOnly at its
                    // default.
                    if (!bExclusive && !FileUtil.IsReadOnly(fileName))
                    {
                        readOnly = true;
                    }

                    // A cell left in edit mode makes Workbooks.Open fail, so the edit is committed
                    // first, the same way as in RemoveCellFocus.
                    if (IsFocusInCell())
                    {
                        SendKeys.SendWait("{ENTER}");
                    }

                    workbooks = NativeApplication.Workbooks;
                    wbk = workbooks?.Open(fileName, Missing.Value, excelExclusive, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, readOnly, Missing.Value, Missing.Value, true, Missing.Value, corruptLoad);
                    activeWorkbook = wbk;
                    ret = true;
                    // A null workbook, or one with an empty Path after a non-exclusive open, is
                    // treated as a cancelled open, so false is returned even though Open did not
                    // throw.
                    if (activeWorkbook == null || (!bExclusive && string.IsNullOrEmpty(activeWorkbook.Path)))
                    {
                        Cancel = true;
                    }
                }
                // Cancel may also arrive already true from the caller, and then false is returned
                // even after a successful open.
                if (Cancel)
                {
                    ret = false;
                }
            }
            catch (COMException ex)
            {
                // This COM error code gets a warning naming the file as invalid content instead of
                // the general open error box.
                if (ex.ErrorCode == -2146827284)
                {
                    iwMessageBox.Show(string.Format(LocalizableResources.IDS_INVALID_CONTENT, Path.GetFileName(fileName)),
                        LocalizableResources._WELDAVO_NORMAL, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                else
                {
                    Log.PublishException(ExceptionType.Error, ex, describe: string.Empty);
                    using (new EnableThemingInScope(true))
                    {
                        iwErrorBox.Show(string.Format(LocalizableResources.ERROR_DOCOPEN, fileName), ex);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.Error, ex, describe: string.Empty);
                using (new EnableThemingInScope(true))
                {
                    iwErrorBox.Show(string.Format(LocalizableResources.ERROR_DOCOPEN, fileName), ex);
                }
            }
            finally
            {
                // activeWorkbook and wbk are the same reference, so it is released once, as wbk.
                ComUtil.ComRelease(protectedViewWindow);
                ComUtil.ComRelease(wbk);
                ComUtil.ComRelease(workbooks);
            }
            Log.TraceExit();
            return ret;
        }

        /// <summary>
        /// Turns off the alert asking to update links at open.
        /// </summary>
        /// <returns>true if the alert is turned off, otherwise false.</returns>
        public override bool DisableUpdateLinksAtOpen()
        {
            if (!AllowBlockUpdateLinkAtOpen())
            {
                return false;
            }

            // Only when _updateLinksAtOpen not set and ask to update links is set.
            if (_updateLinksAtOpen == -1 && NativeApplication.AskToUpdateLinks)
            {
                NativeApplication.AskToUpdateLinks = false;
                // The field is never set to 0 here, so Restore always sets AskToUpdateLinks back
                // to true.
                _updateLinksAtOpen = 1;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Restores the alert asking to update links at open.
        /// </summary>
        /// <returns>true if the alert is restored, otherwise false.</returns>
        public override bool RestoreUpdateLinksAtOpen()
        {
            if (!AllowBlockUpdateLinkAtOpen())
            {
                return false;
            }

            // Only when _updateLinksAtOpen set.
            if (_updateLinksAtOpen != -1)
            {
                NativeApplication.AskToUpdateLinks = (_updateLinksAtOpen == 1);
                _updateLinksAtOpen = -1;
                return true;
            }

            return false;
        }
        /// <summary>
        /// Get the focus status of the cell.
        /// </summary>
        /// <returns>true if the cell is in focus.</returns>
        private bool IsFocusInCell()
        {
            bool result = false;
            Range range = null;
            Log.TraceEnter();
            IWExcelDocument excelDoc = null;
            try
            {
                // Returns false for a missing application, an active protected view window or a
                // protected active workbook, so no ENTER keystroke is sent into those states.
                if (NativeApplication == null || IsProtectedViewActivated())
                {
                    Log.TraceExit();
                    return result;
                }

                excelDoc = ActiveDocument as IWExcelDocument;
                if (excelDoc is null)
                {
                    return result;
                }

                if (excelDoc.IsProtected())
                {
                    Log.TraceExit();
                    return result;
                }

                // Selection can be a shape or chart rather than a Range; the cast then gives null
                // and the method returns false.
                range = NativeApplication.Selection as Range;
                if (range != null && range.AllowEdit)
                {
                    try
                    {
                        // Setting Interactive to false throws while a cell is being edited; that
                        // exception is the only thing that makes this method return true.
                        if (NativeApplication.Interactive)
                        {
                            NativeApplication.Interactive = false;
                            NativeApplication.Interactive = true;
                        }
                    }
                    catch
                    {
                        // Reaching here means the toggle failed, which is read as a cell edit in
                        // progress.
                        result = true;
                    }
                }
            }
            catch
            {
            }
            finally
            {
                // The active document wrapper and the selection range are released on every path,
                // including the early returns above.
                ComUtil.ComRelease(range);
                excelDoc?.Dispose();
            }
            return result;
        }

        /// <summary>
        /// Work around to replace method by calling ActiveProtectedViewWindow
        /// Prevent displaying an exception if one with a protected view open.
        /// </summary>
        public bool IsProtectedViewActivated()
        {
            bool result = false;
            Log.TraceEnter();
            ProtectedViewWindow protectedViewWindow = null;
            try
            {
                // Reading ActiveProtectedViewWindow can throw; that failure is logged at Info
                // level and counts as no protected view.
                protectedViewWindow = NativeApplication?.ActiveProtectedViewWindow;
                if (protectedViewWindow != null) { result = true; }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.Info, ex, "IsProtectedViewActivated");
            }
            finally
            {
                ComUtil.ComRelease(protectedViewWindow);
            }

            Log.TraceExit($"return : {result}");
            return result;
        }

        #region IDisposable Support
        /// <summary>
        /// setting object to null
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                // Only instances created with ReleaseComObject release the native application, so
                // a borrowed application stays usable by its owner.
                if (ReleaseComObject)
                {
                    DisposeComInstance(NativeApplication);
                    NativeApplication = null;
                }

                disposedValue = true;
            }
            base.Dispose(disposing);
        }
        #endregion
    }
}
