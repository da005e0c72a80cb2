// A stand-in for the PowerPoint host's object model (Microsoft.Office.Interop.PowerPoint) and the
// Office tri-state (Microsoft.Office.Core), because PowerPoint can't be had here. It keeps the
// open presentations with their windows, the protected-view windows, the active presentation and
// window, and the files merged into a presentation.
using System;
using System.Collections.Generic;
using Microsoft.Office.Core;
using OfficeStandIns;
using weldaVo.Utilities;

namespace Microsoft.Office.Core
{
    public enum MsoTriState
    {
        msoTrue = -1,
        msoFalse = 0
    }
}

namespace Microsoft.Office.Interop.PowerPoint
{
    public class Application
    {
        public Application()
        {
            Presentations = new Presentations(this);
            ProtectedViewWindows = new ProtectedViewWindows(this);
            HWND = IWorkNativeMethods.CreateWindow("PowerPointStandIn", "PowerPoint").ToInt32();
        }

        public MsoTriState Visible { get; set; } = MsoTriState.msoFalse;
        public Presentations Presentations { get; }
        public ProtectedViewWindows ProtectedViewWindows { get; }
        public DocumentWindows Windows { get; } = new DocumentWindows();
        public int HWND { get; }
        public string Version { get; set; } = "16.0";

        /// <summary>The last opened presentation window, or null.</summary>
        public DocumentWindow ActiveWindow => Windows.Count > 0 ? Windows[Windows.Count] : null;

        public Presentation ActivePresentation
        {
            get
            {
                if (ActiveWindow == null)
                {
                    throw new InvalidOperationException("No presentation window is active.");
                }
                return ActiveWindow.Presentation;
            }
        }

        /// <summary>Brings the host to the front, which shows it.</summary>
        public void Activate()
        {
            Visible = MsoTriState.msoTrue;
        }
    }

    public class Presentation : OpenedFile
    {
        private readonly List<string> merged = new List<string>();

        internal Presentation(Application app, string fileName, bool readOnly) : base(fileName)
        {
            Application = app;
            ReadOnly |= readOnly;
        }

        public Application Application { get; }

        /// <summary>The revised files merged into this presentation, in order.</summary>
        public IReadOnlyList<string> MergedFiles => merged;

        public void Merge(string path)
        {
            if (!System.IO.File.Exists(path))
            {
                throw new System.IO.FileNotFoundException("The file could not be found.", path);
            }
            merged.Add(System.IO.Path.GetFullPath(path));
        }

        public void Close()
        {
            Application.Presentations.Remove(this);
            DocumentWindow window = Application.Windows.Find(w => w.Presentation == this);
            if (window != null)
            {
                Application.Windows.Remove(window);
            }
        }
    }

    public class Presentations : FileCollection<Presentation>
    {
        private readonly Application app;

        internal Presentations(Application app)
        {
            this.app = app;
        }

        /// <summary>
        /// Opens the file, or returns the presentation already open from it; with a window, that
        /// window becomes the active one.
        /// </summary>
        public Presentation Open(string fileName, MsoTriState readOnly, MsoTriState untitled, MsoTriState withWindow)
        {
            Presentation pres = Find(p => string.Equals(p.FullName, System.IO.Path.GetFullPath(fileName), StringComparison.OrdinalIgnoreCase));
            if (pres == null)
            {
                pres = new Presentation(app, fileName, readOnly == MsoTriState.msoTrue);
                Add(pres);
            }
            if (withWindow == MsoTriState.msoTrue)
            {
                DocumentWindow window = app.Windows.Find(w => w.Presentation == pres) ?? new DocumentWindow(pres);
                app.Windows.Remove(window);
                app.Windows.Add(window);
            }
            return pres;
        }
    }

    public class DocumentWindow
    {
        internal DocumentWindow(Presentation pres)
        {
            Presentation = pres;
            HWND = IWorkNativeMethods.CreateWindow("PowerPointDocumentStandIn", pres.Name).ToInt32();
        }

        public Presentation Presentation { get; }
        public int HWND { get; }
    }

    public class DocumentWindows : FileCollection<DocumentWindow>
    {
    }

    public class ProtectedViewWindow
    {
        private readonly Application app;

        internal ProtectedViewWindow(Application app, Presentation pres)
        {
            this.app = app;
            Presentation = pres;
        }

        public Presentation Presentation { get; }

        /// <summary>msoTrue for the last opened protected-view window.</summary>
        public MsoTriState Active =>
            app.ProtectedViewWindows[app.ProtectedViewWindows.Count] == this ? MsoTriState.msoTrue : MsoTriState.msoFalse;

        public void Close()
        {
            app.ProtectedViewWindows.Remove(this);
        }
    }

    public class ProtectedViewWindows : FileCollection<ProtectedViewWindow>
    {
        private readonly Application app;

        internal ProtectedViewWindows(Application app)
        {
            this.app = app;
        }

        /// <summary>Opens the file read-only in a new protected-view window, which becomes active.</summary>
        public ProtectedViewWindow Open(string fileName)
        {
            var window = new ProtectedViewWindow(app, new Presentation(app, fileName, true));
            Add(window);
            return window;
        }
    }
}
