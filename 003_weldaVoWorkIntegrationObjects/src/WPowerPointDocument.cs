/*
 * Wraps a PowerPoint presentation in two modes. CreateInstance borrows the native object.
 * CreateComReleaseInstance takes ownership, and Dispose then releases the COM object once. After
 * that release NativeObject is null, so the inherited GetFullName returns an empty string.
 */
using System;
using Microsoft.Office.Interop.PowerPoint;

using weldaVo.IWInterfaces;

namespace weldaVo.Work.Integration.Objects
{
    /// <summary>
    /// Wraps one open presentation.
    /// </summary>
    public class WPowerPointDocument : WOfficeDocument
    {
        /// <summary>
        /// Guards against releasing the same COM object twice when Dispose is called again.
        /// </summary>
        bool disposedValue;

        protected Presentation NativeDocument { get; set; }
        protected Application NativeApplication { get; set; }

        protected WPowerPointDocument(Presentation pres, Application app)
        {
            NativeDocument = pres ?? throw new ArgumentNullException(nameof(pres));
            // A null app falls back to the presentation's own Application.
            NativeApplication = app ?? pres.Application;
        }

        public static IWOfficeDocument CreateInstance(Presentation pres, Application app)
        {
            return pres == null ? null : new WPowerPointDocument(pres, app);
        }

        public static IWOfficeDocument CreateComReleaseInstance(Presentation pres, Application app)
        {
            if (pres == null)
            {
                return null;
            }

            // The flag is set before OnCreateComInstance, which logs that the document will be
            // released on dispose.
            var doc = new WPowerPointDocument(pres, app) { ReleaseComObjectOnDispose = true };
            doc.OnCreateComInstance();
            return doc;
        }

        public override object NativeObject => NativeDocument;

        protected override void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (ReleaseComObjectOnDispose)
                {
                    DisposeComInstance(NativeDocument);
                    // Clearing the field leaves no stale reference to a released COM object.
                    NativeDocument = null;
                }
                disposedValue = true;
            }
            // The base Dispose(bool) is empty, so nothing is released a second time there.
            base.Dispose(disposing);
        }
    }
}
