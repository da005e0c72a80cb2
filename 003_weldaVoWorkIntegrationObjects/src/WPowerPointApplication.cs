using Com.weldaVo.iwCommandUtilities;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Win32;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using weldaVo.IWInterfaces;
using weldaVo.Utilities;

namespace weldaVo.Work.Integration.Objects
{
  public class WPowerPointApplication : WOfficeApplication, IWPowerPointApplication
  {
    protected Microsoft.Office.Interop.PowerPoint.Application NativeApplication { get; set; }

    #region overrides

    protected override string ApplicationName
    {
      get { return "Microsoft PowerPoint"; }
    }
    protected override string ApplicationExePath
    {
      // The editor's executable is resolved from the ".pptx" open association rather than a fixed
      // path.
      get { return FileUtil.GetExecFileAssociatedToExtension(".pptx", "open", true); }
    }
    #endregion

    private WPowerPointApplication(Microsoft.Office.Interop.PowerPoint.Application app)
    {
      // A null application is rejected at construction, so every member can use NativeApplication
      // without a null check.
      NativeApplication = app ?? throw new ArgumentNullException(nameof(app));
    }

    public static IWPowerPointApplication CreateInstance(Microsoft.Office.Interop.PowerPoint.Application app)
    {
      return new WPowerPointApplication(app);
    }
    public static IWPowerPointApplication CreateComReleaseInstance(Microsoft.Office.Interop.PowerPoint.Application app)
    {
      // The COM-release instance releases the native application on dispose; the plain instance
      // leaves it to the caller.
      var comInstance = new WPowerPointApplication(app) {ReleaseComObject = true};
      comInstance.OnCreateComInstance();
      return comInstance;
    }

    /// <summary>
    /// Returns whether or not the application is visible.
    /// </summary>
    public override bool Visible
    {
      get { return NativeApplication.Visible == MsoTriState.msoTrue; }
    }
    /// <summary>
    /// Returns whether or not the application support OLE linking documnet.
    /// </summary>
    public override bool CanSupportOleLinking()
    {
      // Always false; this application is never offered for OLE linking.
      return false;
    }

    /// <summary>
    /// Opens the specified file into the current instance (or creates a new instance) of the associated application.
    /// </summary>
    /// <param name="fullName">Full path of the file.</param>
    /// <returns>true if the document is opened successfully. Otherwise, false.</returns>
    protected override bool OnOpenDocument(string fullName)
    {
      Log.TraceEnter();
      bool bRtv = false;
      Presentation pres = null;
      try
      {
        // Opened with ReadOnly and Untitled false and WithWindow true, so the file is editable and
        // shown.
        pres = NativeApplication.Presentations.Open(fullName, MsoTriState.msoFalse, MsoTriState.msoFalse,
                                               MsoTriState.msoTrue);
        bRtv = pres != null;
      }
      catch (Exception ex)
      {
        Log.PublishException(ExceptionType.Error, ex, "");
      }
      finally
      {
        ComUtil.ComRelease(pres);
      }

      Log.TraceExit($"{bRtv}");
      return bRtv;
    }
    /// <summary>
    /// Determines whether this object can be used to compare the specified file with the given revised file.
    /// </summary>
    /// <param name="filePathOriginal">The full path to the file to open and compare to the revised document.</param>
    /// <param name="filePathRevised">The full path to the file to compare to the original document.</param>
    /// <returns>Whether or not compare the specified file with the given revised file.</returns>
    public bool CanCompare(string filePathOriginal, string filePathRevised)
    {
      return CanCompareFiles(filePathOriginal, filePathRevised);
    }

    /// <summary>
    /// Compares two presentations and creates a new presentation marked up with the differences between them.
    /// </summary>
    /// <param name="filePathOriginal">The full path to the file to open and compare to the revised document.</param>
    /// <param name="filePathRevised">The full path to the file to compare to the original document.</param>
    /// <returns>Whether or not successfully compare two presentations.</returns>
    public bool Compare(string filePathOriginal, string filePathRevised)
    {
      bool bRtv = false;
      try
      {
        // The message filter handles busy responses from the editor during the open and merge
        // calls.
        OleMessageFilter.Register();

        Log.Debug($"open (visible): {filePathOriginal}");
        // The original is opened in a window so the merged differences are visible to the user.
        var pres = NativeApplication.Presentations.Open(filePathOriginal, MsoTriState.msoFalse,
                                                        MsoTriState.msoFalse, MsoTriState.msoTrue);
        Log.Debug("compare powerpoint documents");
        // Merge marks up the open original with the revised file's changes; no new file is written
        // here.
        pres.Merge(filePathRevised);
        Log.Debug("make powerpoint application foreground");
        SetWindowForeground(pres);

        bRtv = true;
      }
      catch (Exception ex)
      {
        Log.PublishException(ExceptionType.Error, ex, "Compare");
      }
      finally
      {
        OleMessageFilter.Revoke();
      }
      return bRtv;
    }
    protected void SetWindowForeground(Presentation pres)
    {
      uint dwCurProcessId;
      // The editor's process ID is needed so that process may be allowed to take the foreground
      // before it activates.
      IWorkNativeMethods.GetWindowThreadProcessId(new IntPtr(pres.Application.ActiveWindow.HWND), out dwCurProcessId);
      IWorkNativeMethods.AllowSetForegroundWindow(dwCurProcessId);
      pres.Application.Activate();
    }
    /// <summary>
    /// Returns whether or not the passed in document is opened.
    /// </summary>
    /// <param name="fileName">File name {fullname}.</param>
    /// <returns></returns>
    public override bool IsFileOpened(string fileName)
    {
      bool bRtv = false;
      try
      {
        foreach (Presentation pres in NativeApplication.Presentations)
        {
          if (pres != null && string.Compare(pres.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
          {
            bRtv = true;
            break;
          }
        }
      }
      catch (Exception ex)
      {
        Log.PublishException(ExceptionType.Error, ex, "IsFileOpened");
      }
      return bRtv;
    }
    /// <summary>
    /// Returns whether or not the passed in document is opened. This function also verifies whether or not the file 
    /// is currently in protected view. 
    /// </summary>
    /// <param name="fileName">File name {fullname}.</param>
    /// <param name="checkProtectedFile">true to check the protected file; otherwise, false.</param>
    /// <param name="integratedDoc">IWIntegratedDocument object.</param>
    /// <returns></returns>
    public override bool IsFileOpened(string fileName, bool checkProtectedFile, out IWIntegratedDocument integratedDoc)
    {
      integratedDoc = null;
      if (string.IsNullOrEmpty(fileName)) { return false; }
      try
      {
        // With checkProtectedFile true, a protected-view match is returned before any regular
        // presentation with the same full name.
        if (checkProtectedFile)
        {
          foreach (ProtectedViewWindow ptWin in NativeApplication.ProtectedViewWindows)
          {
            var pres = ptWin?.Presentation;
            if (pres != null && string.Compare(pres.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
            {
              integratedDoc = WPowerPointDocument.CreateInstance(pres, NativeApplication);
              return true;
            }
          }
        }

        // Paths are compared ordinal and case-insensitive, so "C:\A.pptx" and "c:\a.PPTX" match.
        foreach (Presentation pres in NativeApplication.Presentations)
        {
          if (pres != null && string.Compare(pres.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
          {
            integratedDoc = WPowerPointDocument.CreateInstance(pres, NativeApplication);
            return true;
          }
        }
      }
      catch (Exception ex)
      {
        Log.PublishException(ExceptionType.Error, ex, "IsFileOpened");
      }
      return false;
    }

    /// <summary>
    /// Returns whether or not the passed in document is opened.
    /// </summary>
    /// <param name="fileName">File name {fullname}.</param>
    /// <param name="integratedDoc">IWIntegratedDocument object.</param>
    /// <returns></returns>
    public override bool IsFileOpened(string fileName, out IWIntegratedDocument integratedDoc)
    {
      return IsFileOpened(fileName, true, out integratedDoc);
    }
    /// <summary>
    /// Returns whether or not the specified source is opened.
    /// </summary>
    /// <param name="wSource">IWDriveDocument object.</param>
    /// <param name="validateSourceFileOpened">true to validate the source file opened; otherwise, false.</param>
    /// <param name="integratedDoc">IWIntegratedDocument object.</param>
    /// <returns></returns>
    public override bool IsFileOpenedBySource(IWDriveDocument wSource, bool validateSourceFileOpened,
                                              out IWIntegratedDocument integratedDoc)
    {
      integratedDoc = null;
      // A source without a profile ID cannot be matched by identity, so it is reported as not
      // open.
      if (wSource == null || string.IsNullOrEmpty(wSource.DocumentProfile.ID)) { return false; }
      try
      {
        // Protected-view windows are searched before regular presentations, so a protected-view
        // match wins when the same file appears in both.
        foreach (ProtectedViewWindow ptWin in NativeApplication.ProtectedViewWindows)
        {
          var pres = ptWin?.Presentation;
          if (pres == null) { break; }
          if (FoundOpenedDriveFile(wSource, pres))
          {
            // With validateSourceFileOpened false, a path match alone is not accepted; the loop
            // moves on so only the profile ID check below can return true.
            if (!validateSourceFileOpened) { continue; }
            integratedDoc = WPowerPointDocument.CreateInstance(pres, NativeApplication);
            return true;
          }
          // Even when no stored path matches, the file can still count as open when the document
          // manager maps its full name to a document with the same profile ID.
          if (WDocumentManager.IsWorkSiteDocument(pres.FullName, out var wDoc) &&
              wDoc.HasSameID(wSource.DocumentProfile))
          {
            integratedDoc = WPowerPointDocument.CreateInstance(pres, NativeApplication);
            return true;
          }
        }
        foreach (Presentation pres in NativeApplication.Presentations)
        {
          if (pres == null) { break; }
          if (FoundOpenedDriveFile(wSource, pres))
          {
            if (!validateSourceFileOpened) { continue; }
            integratedDoc = WPowerPointDocument.CreateInstance(pres, NativeApplication);
            return true;
          }
          if (WDocumentManager.IsWorkSiteDocument(pres.FullName, out var wDoc) &&
              wDoc.HasSameID(wSource.DocumentProfile))
          {
            integratedDoc = WPowerPointDocument.CreateInstance(pres, NativeApplication);
            return true;
          }
        }
      }
      catch (Exception ex)
      {
        Log.PublishException(ExceptionType.Error, ex, "IsFileOpenedBySource");
      }
      return false;
    }

    /// <summary>
    /// determines whether or not the file passed in is protected.
    /// </summary>
    /// <param name="fileName">File name {fullname}.</param>
    /// <returns></returns>
    public override bool IsFileProtected(string fileName)
    {
      if (string.IsNullOrEmpty(fileName)) { return false; }
      try
      {
        foreach (ProtectedViewWindow pView in NativeApplication.ProtectedViewWindows)
        {
          var pres = pView?.Presentation;
          if (pres != null && string.Compare(pres.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
          {
            return true;
          }
        }
      }
      catch (COMException comEx)
      {
        // RPC_E_SERVERCALL_RETRYLATER means the editor is busy; that case is not logged and the
        // method returns false.
        if (comEx.ErrorCode != RPC_E_SERVERCALL_RETRYLATER)
        {
          Log.PublishException(ExceptionType.Error, comEx, "IsPresentationProtected");
        }
      }
      catch (Exception ex)
      {
        Log.PublishException(ExceptionType.Error, ex, "IsPresentationProtected");
      }
      return false;
    }

    #region PowerPoint document

    /// <summary>
    /// True when any stored path of the source equals the presentation's full name, ignoring case;
    /// an empty path list gives false.
    /// </summary>
    private static bool FoundOpenedDriveFile(IWDriveDocument wSource, Presentation pres)
    {
      var bRtv = false;
      foreach (var path in wSource.Paths)
      {
        if (string.Compare(path, pres.FullName, StringComparison.OrdinalIgnoreCase) == 0)
        {
          bRtv = true;
          break;
        }
      }
      return bRtv;
    }
    #endregion

    /// <summary>
    /// Get the specified IWOfficeDocument.
    /// </summary>
    /// <param name="fileName">File name {fullname}.</param>
    /// <param name="includeProtectedFile">true to include protected file; otherwise, false.</param>
    /// <returns></returns>
    public override IWOfficeDocument GetOfficeDocument(string fileName, bool includeProtectedFile)
    {
      try
      {
        if (string.IsNullOrEmpty(fileName)) { return null; }
        // Regular presentations are searched before protected-view windows here, the reverse of
        // the IsFileOpened order.
        foreach (Presentation pres in NativeApplication.Presentations)
        {
          if (pres != null && string.Compare(pres.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
          {
            return WPowerPointDocument.CreateInstance(pres, NativeApplication);
          }
        }
        if (includeProtectedFile)
        {
          foreach (ProtectedViewWindow ptWin in NativeApplication.ProtectedViewWindows)
          {
            var pres = ptWin?.Presentation;
            if (pres != null && string.Compare(pres.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
            {
              return WPowerPointDocument.CreateInstance(pres, NativeApplication);
            }
          }
        }
      }
      catch (Exception ex)
      {
        Log.PublishException(ExceptionType.Error, ex, "GetOfficeDocument");
        return null;
      }
      return null;
    }


    /// <summary>
    /// Get the active IWOfficeDocument.
    /// </summary>
    public override IWOfficeDocument ActiveDocument
    {
      get
      {
        try
        {
          // Protected-view windows are checked first, so an active protected-view file is returned
          // in preference to the editor's active presentation.
          if (NativeApplication.ProtectedViewWindows?.Count > 0)
          {
            foreach (ProtectedViewWindow ptWin in NativeApplication.ProtectedViewWindows)
            {
              if (ptWin.Active == MsoTriState.msoTrue)
              {
                // The result is created with COM release, so disposing the returned document
                // releases its presentation reference.
                return WPowerPointDocument.CreateComReleaseInstance(ptWin.Presentation, NativeApplication);
              }
            }
          }
          if (NativeApplication.Presentations?.Count > 0)
          {
            // ActivePresentation is read only when at least one document window exists; otherwise
            // no presentation is returned from this block.
            if (NativeApplication?.Windows.Count > 0)
            {
              return WPowerPointDocument.CreateComReleaseInstance(NativeApplication.ActivePresentation, NativeApplication);
            }
          }
        }
        catch (COMException comEx)
        {
          if (comEx.ErrorCode != RPC_E_SERVERCALL_RETRYLATER)
          {
            Log.PublishException(ExceptionType.Error, comEx, "GetActivePresentation");
          }
        }
        catch (Exception ex)
        {
          Log.PublishException(ExceptionType.Warning, ex, "GetActivePresentation");
        }

        try
        {
          var presentations = NativeApplication?.Presentations;
          var windows = NativeApplication?.Windows;
          if (presentations != null && presentations.Count > 0 && windows != null && windows.Count > 0)
          {
            // Fallback when the active-presentation path fails: takes the last item of the
            // collection, which is one-based, so index Count is the final entry. This instance is
            // created without COM release, unlike the active-document result above.
            return WPowerPointDocument.CreateInstance(presentations[presentations.Count], NativeApplication);
          }
        }
        catch (COMException comEx)
        {
          if (comEx.ErrorCode != RPC_E_SERVERCALL_RETRYLATER)
          {
            Log.PublishException(ExceptionType.Error, comEx, "GetActivePresentation2");
          }
        }
        catch (Exception ex)
        {
          Log.PublishException(ExceptionType.Error, ex, "GetActivePresentation from collection");
        }

        Log.Debug("Found no active presentation.");
        return null;
      }
    }

    #region Get opened file path
    /// <summary>
    /// Get the specified file's full name if the corresponding file is currently opened.
    /// </summary>
    /// <param name="fileName">File name {fullname}.</param>
    /// <returns></returns>
    public override string GetOpenedFullNameByName(string fileName)
    {
      // Null or empty input is returned as given rather than as null.
      if (string.IsNullOrEmpty(fileName)) { return fileName; }
      // A name that already has a directory part is returned unchanged without checking whether it
      // is open.
      if (!string.IsNullOrEmpty(Path.GetDirectoryName(fileName)))
      {
        return fileName;
      }
      try
      {
        foreach (Presentation pres in NativeApplication.Presentations)
        {
          // Matches on the bare file name, so when two open files share a name in different
          // folders the first one in the collection wins.
          if (pres != null && string.Compare(pres.Name, fileName, StringComparison.OrdinalIgnoreCase) == 0)
          {
            return pres.FullName;
          }
        }

        foreach (ProtectedViewWindow ptWin in NativeApplication.ProtectedViewWindows)
        {
          var pres = ptWin?.Presentation;
          if (pres != null && string.Compare(pres.Name, fileName, StringComparison.OrdinalIgnoreCase) == 0)
          {
            return pres.FullName;
          }
        }
      }
      catch (Exception ex)
      {
        Log.PublishException(ExceptionType.Error, ex, "GetOpenedFullNameByName");
        return null;
      }
      return null;
    }

    #endregion

    #region document operations

    /// <summary>
    /// Close the file.
    /// </summary>
    /// <param name="fileName">File name {fullname}.</param>
    /// <returns></returns>
    public override bool CloseFile(string fileName)
    {
      Log.TraceEnter($"Close file '{fileName}'.");
      try
      {
        // The count includes protected-view files, so a file open only in protected view still
        // gets to the loops.
        if (GetFileCount(true) > 0)
        {
          //close protected 
          foreach (ProtectedViewWindow ptWin in NativeApplication.ProtectedViewWindows)
          {
            if (ptWin != null && ptWin.Presentation != null && string.Compare(ptWin.Presentation.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
            {
              ptWin.Close();
              Log.TraceExit();
              return true;
            }
          }
          //close presentation
          foreach (Presentation pres in NativeApplication.Presentations)
          {
            if (pres != null && string.Compare(pres.FullName, fileName, StringComparison.OrdinalIgnoreCase) == 0)
            {
              // Close is called without saving first, so the effect on unsaved changes is left to
              // the editor.
              pres.Close();
              Log.TraceExit();
              return true;
            }
          }
        }
      }
      catch (COMException comEx)
      {
        Log.PublishException(ExceptionType.Error, comEx, "CloseFile");
      }
      catch (Exception ex)
      {
        Log.PublishException(ExceptionType.Warning, ex, "CloseFile");
      }
      Log.TraceExit();
      return false;
    }
    /// <summary>
    /// Gets the opened file count.
    /// </summary>
    /// <param name="includeProtectedFile">true to include the protected file; otherwise, false.</param>
    /// <returns></returns>
    public override int GetFileCount(bool includeProtectedFile)
    {
      Log.TraceEnter();
      int iCount = 0;
      try
      {
        var presentations = NativeApplication.Presentations;
        if (presentations != null) { iCount = presentations.Count; }
        if (includeProtectedFile)
        {
          var protectedPPTs = NativeApplication.ProtectedViewWindows;
          // The total adds both collections; a file open in both views is counted twice.
          if (protectedPPTs != null) { iCount += protectedPPTs.Count; }
        }
      }
      catch (COMException comEx)
      {
        if (comEx.ErrorCode != RPC_E_SERVERCALL_RETRYLATER)
        {
          Log.PublishException(ExceptionType.Error, comEx, "GetFileCount");
        }
      }
      catch (Exception ex)
      {
        Log.PublishException(ExceptionType.Error, ex, "GetFileCount");
      }
      Log.TraceExit($"return : {iCount}");
      return iCount;
    }

    /// <summary>
    /// Get application active window.
    /// </summary>
    /// <returns></returns>
    public override IntPtr GetActiveWindowHandle()
    {
      IntPtr hWnd = IntPtr.Zero;
      try
      {
        // Any failure reading the window handle yields IntPtr.Zero instead of an exception.
        hWnd = new IntPtr(NativeApplication.HWND);
      }
      catch { }
      return hWnd;
    }

    /// <summary>
    /// Remove file from MRU list and optionally delete the local file.
    /// </summary>
    /// <param name="fileName">File name {fullname}.</param>
    /// <param name="deleteLocal">true to delete the local file; otherwise, false.</param>
    /// <returns></returns>
    public override bool RemoveFromFileMRU(string fileName, bool deleteLocal)
    {
      bool bRtv = false;
      Log.TraceEnter();
      try
      {
        // The MRU key path depends on the running editor's version string, so each installed
        // version keeps its own list.
        string subKey = @"Software\Microsoft\Office\" + NativeApplication.Version +
                        @"\PowerPoint\User MRU";
        // The maximum entry count is read from the File MRU key while entries are removed under
        // User MRU.
        bRtv = BaseRemoveFileMRU(fileName, subKey, this.GetMaxRecentDisplay());

        // FileExists returns an int; only 1 triggers deletion.
        if (deleteLocal && FileUtil.FileExists(fileName) == 1)
        {
          Log.Debug($"Attempt to delete local file: {fileName}.");
          FileUtil.DeleteFile(fileName);
        }
      }
      catch (Exception ex)
      {
        // Any failure, including one during local deletion after MRU removal succeeded, reports
        // false.
        bRtv = false;
        Log.PublishException(ExceptionType.Warning, ex, "DeleteLocalFile");
      }
      Log.TraceExit($"{bRtv}");
      return bRtv;
    }
    /// <summary>
    /// Get max recent display.
    /// </summary>
    /// <returns></returns>
    private int GetMaxRecentDisplay()
    {
      string subKey = @"Software\Microsoft\Office\" + NativeApplication.Version +
                      @"\PowerPoint\File MRU";
      using (var regKey = IWorkRegistry.CurrentUser().OpenSubKey(subKey, false))
      {
        // Returns 50 when the key is missing, the value is absent, or it does not parse as an
        // integer; for example, a stored "25" gives 25.
        if (regKey != null && Int32.TryParse((regKey.GetValue("Max Display", 50)).ToString(), out int iMRU))
        {
          return iMRU;
        }
      }
      return 50;
    }
    #endregion

    #region Dispose members

    private bool disposedValue;
    protected override void Dispose(bool disposing)
    {
      // Guarded so repeated Dispose calls release the COM application at most once.
      if (!disposedValue)
      {
        // Only instances created with COM release own the native application and release it.
        if (this.ReleaseComObject)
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
