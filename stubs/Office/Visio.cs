// A stand-in for the Visio host's object model (Microsoft.Office.Interop.Visio), because Visio
// can't be had here. It keeps the open documents, the active document, what was printed and the
// host's window handle.
using System;
using OfficeStandIns;
using weldaVo.Utilities;

namespace Microsoft.Office.Interop.Visio
{
    public class Application
    {
        public Application()
        {
            Documents = new Documents(this);
            WindowHandle32 = IWorkNativeMethods.CreateWindow("VisioStandIn", "Visio").ToInt32();
        }

        public bool Visible { get; set; }
        public Documents Documents { get; }
        public Document ActiveDocument { get; internal set; }
        public int WindowHandle32 { get; }
        public string Version { get; set; } = "16.0";
    }

    public class Document : OpenedFile
    {
        internal Document(Application app, string fileName) : base(fileName)
        {
            Application = app;
        }

        public Application Application { get; }

        /// <summary>How many times the document was printed.</summary>
        public int PrintCount { get; private set; }

        public void Print()
        {
            PrintCount++;
        }

        public void Close()
        {
            Application.Documents.Remove(this);
            if (Application.ActiveDocument == this)
            {
                Application.ActiveDocument = Application.Documents.Count > 0 ? Application.Documents[Application.Documents.Count] : null;
            }
        }
    }

    public class Documents : FileCollection<Document>
    {
        private readonly Application app;

        internal Documents(Application app)
        {
            this.app = app;
        }

        /// <summary>Opens the file, or returns the document already open from it; it becomes active.</summary>
        public Document Open(string fileName)
        {
            Document doc = Find(d => string.Equals(d.FullName, System.IO.Path.GetFullPath(fileName), StringComparison.OrdinalIgnoreCase));
            if (doc == null)
            {
                doc = new Document(app, fileName);
                Add(doc);
            }
            app.ActiveDocument = doc;
            return doc;
        }
    }
}
