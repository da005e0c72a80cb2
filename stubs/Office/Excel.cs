// A stand-in for the Excel host's object model (Microsoft.Office.Interop.Excel), because Excel
// can't be had here. It keeps the state of a running host: open workbooks, protected-view
// windows, the recent-files list, the update-links switch and its window handle.
using System;
using OfficeStandIns;
using weldaVo.Utilities;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlCorruptLoad
    {
        xlNormalLoad = 0
    }

    public class Application
    {
        public Application()
        {
            Workbooks = new Workbooks(this);
            ProtectedViewWindows = new ProtectedViewWindows(this);
            Hwnd = IWorkNativeMethods.CreateWindow("ExcelStandIn", "Excel").ToInt32();
        }

        public bool Visible { get; set; }
        public Workbooks Workbooks { get; }
        public ProtectedViewWindows ProtectedViewWindows { get; }
        public RecentFiles RecentFiles { get; } = new RecentFiles();
        public bool AskToUpdateLinks { get; set; } = true;
        public object Selection { get; set; }
        public bool Interactive { get; set; } = true;
        public int Hwnd { get; }

        /// <summary>The last opened protected-view window still open, or null.</summary>
        public ProtectedViewWindow ActiveProtectedViewWindow =>
            ProtectedViewWindows.Count > 0 ? ProtectedViewWindows[ProtectedViewWindows.Count] : null;
    }

    public class Workbook : OpenedFile
    {
        internal Workbook(Application app, string fileName, bool readOnly) : base(fileName)
        {
            Application = app;
            ReadOnly |= readOnly;
        }

        public Application Application { get; }
        public bool Saved { get; set; } = true;

        /// <summary>How many times the workbook was printed.</summary>
        public int PrintCount { get; private set; }

        public void PrintOutEx()
        {
            PrintCount++;
        }

        public void Save()
        {
            if (ReadOnly)
            {
                throw new InvalidOperationException($"'{Name}' is read-only.");
            }
            Saved = true;
        }

        public void Close()
        {
            Application.Workbooks.Remove(this);
        }
    }

    public class Workbooks : FileCollection<Workbook>
    {
        private readonly Application app;

        internal Workbooks(Application app)
        {
            this.app = app;
        }

        /// <summary>
        /// Opens the file, or returns the workbook already open from it. Only readOnly and
        /// addToMru (given as true) are used.
        /// </summary>
        public Workbook Open(string filename, object updateLinks, object exclusive, object format, object password,
            object writeResPassword, object ignoreReadOnlyRecommended, object origin, object delimiter, object readOnly,
            object notify, object converter, object addToMru, object local, object corruptLoad)
        {
            Workbook workbook = Find(w => string.Equals(w.FullName, System.IO.Path.GetFullPath(filename), StringComparison.OrdinalIgnoreCase));
            if (workbook == null)
            {
                workbook = new Workbook(app, filename, readOnly is bool ro && ro);
                Add(workbook);
            }
            if (addToMru is bool mru && mru)
            {
                app.RecentFiles.Add(workbook.FullName);
            }
            return workbook;
        }
    }

    public class ProtectedViewWindow
    {
        private readonly Application app;

        internal ProtectedViewWindow(Application app, Workbook workbook)
        {
            this.app = app;
            Workbook = workbook;
        }

        public Workbook Workbook { get; }

        public bool Close()
        {
            return app.ProtectedViewWindows.Remove(this);
        }
    }

    public class ProtectedViewWindows : FileCollection<ProtectedViewWindow>
    {
        private readonly Application app;

        internal ProtectedViewWindows(Application app)
        {
            this.app = app;
        }

        /// <summary>
        /// Opens the file read-only in a new protected-view window; addToMru given as true adds it
        /// to the recent files.
        /// </summary>
        public ProtectedViewWindow Open(string filename, object password, object addToMru, object repairMode)
        {
            var window = new ProtectedViewWindow(app, new Workbook(app, filename, true));
            Add(window);
            if (addToMru is bool mru && mru)
            {
                app.RecentFiles.Add(window.Workbook.FullName);
            }
            return window;
        }
    }

    public class RecentFile
    {
        private readonly RecentFiles list;

        internal RecentFile(RecentFiles list, string path)
        {
            this.list = list;
            Path = path;
        }

        public string Path { get; }

        public void Delete()
        {
            list.Remove(this);
        }
    }

    /// <summary>
    /// Recent files, the most recent first.
    /// </summary>
    public class RecentFiles : FileCollection<RecentFile>
    {
        internal void Add(string path)
        {
            RecentFile old = Find(f => string.Equals(f.Path, path, StringComparison.OrdinalIgnoreCase));
            if (old != null)
            {
                Remove(old);
            }
            Items.Insert(0, new RecentFile(this, path));
        }
    }

    public class Range
    {
        public bool AllowEdit { get; set; } = true;
    }
}
