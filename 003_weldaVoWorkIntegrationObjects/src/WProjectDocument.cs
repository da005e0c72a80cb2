using System;

using Microsoft.Office.Interop.MSProject;

using weldaVo.Utilities;
using weldaVo.IWInterfaces;
using Com.weldaVo.iwCommandUtilities;

namespace weldaVo.Work.Integration.Objects
{
    /// <summary>
    /// Wraps one open Project file; CreateInstance returns null instead of wrapping a null project.
    /// </summary>
    public class WProjectDocument : WOfficeDocument, IWProjectDocument
    {
        IWOfficeApplication _wOfficeApplication;
        bool disposedValue;

        protected Project NativeDocument { get; set; }
        protected Application NativeApplication { get; set; }

        protected WProjectDocument(Project project, Application app)
        {
            NativeDocument = project;
            NativeApplication = app;
            // When no application is passed, it is taken from the project, so a null project
            // leaves both properties null.
            if (NativeApplication == null)
            {
                NativeApplication = project?.Application;
            }
        }

        public static IWProjectDocument CreateInstance(Project project, Application app)
        {
            if (project == null)
            {
                return null;
            }

            return new WProjectDocument(project, app);
        }

        public static IWProjectDocument CreateComReleaseInstance(Project project, Application app)
        {
            if (project == null)
            {
                Log.Warn("abort, reason: null native document object");
                return null;
            }

            WProjectDocument doc = new WProjectDocument(project, app) { ReleaseComObjectOnDispose = true };
            doc.OnCreateComInstance();
            return doc;
        }

        #region VIRTUAL METHODS
        public override object NativeObject
        {
            get
            {
                object native = null;
                try
                {
                    native = NativeDocument;
                }
                catch (Exception ex)
                {
                    Log.Warn("cannot access native Office object", ex);
                }

                return native;
            }
        }

        public override IWOfficeApplication OfficeApplication
        {
            get
            {
                if (_wOfficeApplication == null)
                {
                    // Created lazily on first use and cached for this document's lifetime.
                    _wOfficeApplication = WIntegratedAppFactory.CreateOfficeApplication(NativeApplication);
                }
                return _wOfficeApplication;
            }
        }
        /// <summary>
        /// Get the full name of this document
        /// </summary>
        /// <param name="nativeName">true: the real full name of this document in the directory(for MIP, it could the file path under user's MIP_ROOT folder)
        ///   false: the display full name which could be different than the real full name due to integration root folder.</param>
        /// <returns></returns>
        public override string GetFullName(bool nativeName)
        {
            // Returns empty when nothing is open in the application, even if NativeDocument is
            // still set; nativeName does not change the result.
            if (NativeDocument == null || OfficeApplication.GetFileCount(false) == 0)
            {
                return string.Empty;
            }

            return NativeDocument.FullName;
        }

        /// <summary>
        /// Get Microsoft Project Windows handle for hooking
        /// </summary>
        public override int ActiveWindowHwnd => GetActiveWnd();

        public override object ActiveWindow => GetActiveWindow();

        /// <summary>
        /// It will get the associated WMail property since MS Project 2013
        /// </summary>
        /// <returns>The content of associated WMail property value.</returns>
        public override string GetWMailFileProperties(string matchingEmail)
        {
            // since Office2013, MS Project no longer has the file properties support
            return string.Empty;
        }

        /// <summary>
        /// It will remove the associated WMail property since MS Project 2013
        /// </summary>
        public override string RemoveWMailFileProperties(string matchingEmail)
        {
            // since Office2013, MS Project no longer has the file properties support
            return string.Empty;
        }

        /// <summary>
        /// return true if the MS Project is operating inside other container such as Outlook Inspector
        /// </summary>
        /// <returns></returns>
        public override bool IsOperatingInsideOtherContainer()
        {
            try
            {
                dynamic container = NativeDocument.Container;
                if (container != null)
                {
                    return true;
                }
            }
            catch { }

            return false;
        }

        public override bool Saved
        {
            get
            {
                return NativeDocument.Saved;
            }
            set
            {
                // Project cannot clear or set the saved flag, so a differing value is only logged
                // and the native flag stays unchanged.
                if (NativeDocument.Saved != value)
                {
                    Log.Debug("Project does not support set saved flag. ");
                }
            }
        }

        public override bool IsReadOnly
        {
            get
            {
                return NativeDocument.ReadOnly;
            }
        }

        public override bool IsCompatibilityMode { get => false; }
        public override bool IsVisible { get => true; }
        public override void Activate()
        {
            NativeDocument.Activate();
        }

        private int GetActiveWnd()
        {
            try
            {
                // Finds the first top-level window of that class, which need not be the window
                // showing this document; 0 when none exists or the lookup fails.
                var wnd = IWorkNativeMethods.FindWindow("JWinproj-WhimperMainClass", null);
                if (wnd != System.IntPtr.Zero)
                {
                    return wnd.ToInt32();
                }
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.ET_STOP_ERROR, ex, "GetActiveWnd");
            }

            return 0;
        }

        private Window GetActiveWindow()
        {
            try
            {
                // Null when the project has no Windows collection or the call fails.
                return NativeDocument.Windows?.ActiveWindow;
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.ET_STOP_ERROR, ex, "GetActiveWindow");
            }
            return null;
        }

        /// <summary>
        /// Since Project doesnt have hidden window.
        /// </summary>
        /// <param name="closeHiddenFile"></param>
        /// <returns></returns>
        public override bool Close(bool closeHiddenFile) => false;
        #endregion VIRTUAL METHODS

        #region IDisposable Support

        protected override void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                // NativeDocument is released only for instances from CreateComReleaseInstance;
                // otherwise the caller keeps the COM reference.
                if (ReleaseComObjectOnDispose)
                {
                    DisposeComInstance(NativeObject);
                    NativeDocument = null;
                }

                disposedValue = true;
            }
            base.Dispose(disposing);
        }
        #endregion
    }
}
