/*
 * Wraps a Visio document, borrowing the native object. There is no releasing factory, so Dispose
 * leaves the document alone. All other behaviour comes from the late-bound defaults of
 * WOfficeDocument.
 */
using System;
using Microsoft.Office.Interop.Visio;

using weldaVo.IWInterfaces;

namespace weldaVo.Work.Integration.Objects
{
    /// <summary>
    /// Wraps one open Visio document.
    /// </summary>
    public class WVisioDocument : WOfficeDocument
    {
        protected Document NativeDocument { get; set; }
        protected Application NativeApplication { get; set; }

        protected WVisioDocument(Document doc, Application app)
        {
            NativeDocument = doc ?? throw new ArgumentNullException(nameof(doc));
            // A null app falls back to the document's own Application.
            NativeApplication = app ?? doc.Application;
        }

        public static IWOfficeDocument CreateInstance(Document doc, Application app)
        {
            return doc == null ? null : new WVisioDocument(doc, app);
        }

        public override object NativeObject => NativeDocument;
    }
}
