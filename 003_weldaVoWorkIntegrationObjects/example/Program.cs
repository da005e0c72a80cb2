/*
 * Exercises the integration wrappers for Excel, PowerPoint, Project and Visio in a freshly emptied
 * work folder and prints every result through Show. Main wraps each host in its integration object
 * inside a using block and runs the host-specific calls. Where the host keeps a registry
 * recent-file list, it seeds one entry. Each block ends with SharedCalls, which runs the same
 * lookups, printing, closing and recent-list removal on every host. NewFile makes plain files;
 * NewDmsFile makes server copies whose folder's desktop.ini carries a profile ID.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;
using Com.weldaVo.iwCommandUtilities;
using weldaVo.IWInterfaces;
using weldaVo.Utilities;
using weldaVo.Work.Integration.Objects;
using Excel = Microsoft.Office.Interop.Excel;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;
using MSProject = Microsoft.Office.Interop.MSProject;
using Visio = Microsoft.Office.Interop.Visio;

namespace weldaVo.Work.Integration.Objects.Example
{
    /// <summary>
    /// A server document as the caller knows it: its profile ID and its local copies.
    /// </summary>
    class DriveDocument : IWDriveDocument, IWDocumentProfile
    {
        /// <summary>
        /// DriveDocument(id) with no paths can only match by profile ID. With paths and an unknown
        /// ID, it can only match by path.
        /// </summary>
        public DriveDocument(string id, params string[] paths)
        {
            ID = id;
            Paths = paths;
        }

        public string ID { get; }
        /// <summary>
        /// The document is its own profile, so one ID serves both interfaces.
        /// </summary>
        public IWDocumentProfile DocumentProfile => this;
        public IEnumerable<string> Paths { get; }
    }

    /// <summary>
    /// Drives each Office host stand-in through the integration objects and prints what each call
    /// returns. Usage: OfficeExample [work folder]
    /// </summary>
    class Program
    {
        static string folder;

        static void Main(string[] args)
        {
            folder = args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "office-example");
            // Removing the whole folder first keeps files from an earlier run out of the counts
            // and lookups below.
            if (Directory.Exists(folder))
            {
                Directory.Delete(folder, true);
            }
            Directory.CreateDirectory(folder);
            // The recent-file lists of PowerPoint, Project and Visio live in the registry; keep the
            // example's under its own key.
            IWorkRegistry.CurrentUser = () => Registry.CurrentUser.CreateSubKey(@"Software\OfficeExample");

            var excelHost = new Excel.Application();
            using (var excel = WExcelApplication.CreateComReleaseInstance(excelHost))
            {
                Console.WriteLine("== Excel");
                bool cancel = false;
                // Both calls share cancel, so whatever the first call leaves in it is what the
                // second call receives.
                Show("OpenFile(Budget.xlsx, normal)", excel.OpenFile(NewFile("Budget.xlsx"), IWEnumAttemptFileOperation.IWattemptEnumOpen, ref cancel));
                Show("OpenFile(Mail.xlsx, protected view)", excel.OpenFile(NewFile("Mail.xlsx"), IWEnumAttemptFileOperation.IWattemptEnumOpenProtected, ref cancel));
                Show("IsProtectedViewActivated", excel.IsProtectedViewActivated());
                Show("OpenDocument(DMS copy Costs.xlsx)", excel.OpenDocument(NewDmsFile("Costs.xlsx", "LIB1-101.1")));
                // AskToUpdateLinks is read from the host after each call, showing the setting
                // after disabling and again after restoring.
                Show("DisableUpdateLinksAtOpen", excel.DisableUpdateLinksAtOpen() + $", AskToUpdateLinks={excelHost.AskToUpdateLinks}");
                Show("RestoreUpdateLinksAtOpen", excel.RestoreUpdateLinksAtOpen() + $", AskToUpdateLinks={excelHost.AskToUpdateLinks}");
                SharedCalls(excel, "Budget.xlsx", "Mail.xlsx", "Costs.xlsx", "LIB1-101.1");
                // Office collections count from 1, so this is the host's first workbook.
                Show("host: times Costs.xlsx was printed", excelHost.Workbooks[1].PrintCount);
            }

            var pptHost = new PowerPoint.Application();
            using (var ppt = WPowerPointApplication.CreateComReleaseInstance(pptHost))
            {
                Console.WriteLine("== PowerPoint");
                Show("OpenDocument(Deck.pptx)", ppt.OpenDocument(NewFile("Deck.pptx")));
                // Opened on the host directly rather than through ppt, giving SharedCalls the file
                // it later checks as protected.
                pptHost.ProtectedViewWindows.Open(NewFile("Attachment.pptx"));
                Show("host opened Attachment.pptx in protected view", pptHost.ProtectedViewWindows.Count);
                Show("OpenDocument(DMS copy Pitch.pptx)", ppt.OpenDocument(NewDmsFile("Pitch.pptx", "LIB1-202.3")));
                Show("ActiveDocument", ppt.ActiveDocument?.GetFullName(false));
                string revised = NewFile("Deck-revised.pptx");
                // The path NewFile returned for Deck.pptx was not kept, so it is built again from
                // folder.
                Show("CanCompare(Deck.pptx, Deck-revised.pptx)", ppt.CanCompare(Path.Combine(folder, "Deck.pptx"), revised));
                Show("Compare(Deck.pptx, Deck-revised.pptx)", ppt.Compare(Path.Combine(folder, "Deck.pptx"), revised)
                    + $", merged into Deck.pptx: {string.Join(", ", pptHost.Presentations[1].MergedFiles)}, host visible: {ppt.Visible}");
                // Seeded before SharedCalls, whose last steps remove this path from the
                // recent-file list.
                SeedMru(@"PowerPoint", Path.Combine(folder, "Deck.pptx"));
                SharedCalls(ppt, "Deck.pptx", "Attachment.pptx", "Pitch.pptx", "LIB1-202.3");
            }

            var projectHost = new MSProject.Application();
            using (var project = WProjectApplication.CreateComReleaseInstance(projectHost))
            {
                Console.WriteLine("== Project");
                Show("OpenDocument(DMS copy Rollout.mpp)", project.OpenDocument(NewDmsFile("Rollout.mpp", "LIB1-303.1")) + " (no program is registered for .mpp; the host opens it itself)");
                // Opens, directly on the host, the path NewDmsFile created:
                // folder\dms-Rollout.mpp\Rollout.mpp.
                projectHost.FileOpenEx(Path.Combine(folder, "dms-Rollout.mpp", "Rollout.mpp"));
                projectHost.FileOpenEx(NewFile("Schedule.mpp"));
                // Cast to IWProjectDocument to reach the Project-only members; the using disposes
                // the wrapper after Close.
                using (var doc = (IWProjectDocument)project.ActiveDocument)
                {
                    Show("ActiveDocument.GetFullName", doc.GetFullName(true));
                    Show("ActiveDocument.Saved / IsReadOnly", $"{doc.Saved} / {doc.IsReadOnly}");
                    Show("ActiveDocument.IsOperatingInsideOtherContainer", doc.IsOperatingInsideOtherContainer());
                    // FindWindow returns the first window of that class created through
                    // IWorkNativeMethods.CreateWindow, or IntPtr.Zero, which is printed beside the
                    // document's own handle.
                    Show("ActiveDocument.ActiveWindowHwnd", doc.ActiveWindowHwnd + $" (window of class JWinproj-WhimperMainClass: {IWorkNativeMethods.FindWindow("JWinproj-WhimperMainClass", null)})");
                    Show("ActiveDocument.ActiveWindow", ((MSProject.Window)doc.ActiveWindow)?.Caption);
                    Show("ActiveDocument.Close(false)", doc.Close(false));
                }
                // Wraps a project taken straight from the host's collection, with the host passed
                // alongside it.
                using (var doc = WProjectDocument.CreateComReleaseInstance(projectHost.Projects[1], projectHost))
                {
                    doc.Activate();
                    Show("Rollout.mpp Activate, host active project", projectHost.ActiveProject.Name);
                    // Switches the host's active project to Projects[2] before the wrapper is
                    // disposed and SharedCalls runs.
                    projectHost.Projects[2].Activate();
                }
                SeedMru(@"MS Project", Path.Combine(folder, "Schedule.mpp"));
                // protectedName is null for Project and Visio, so SharedCalls skips its
                // protected-view steps.
                SharedCalls(project, "Schedule.mpp", null, "Rollout.mpp", "LIB1-303.1");
            }

            var visioHost = new Visio.Application();
            using (var visio = WVisioApplication.CreateComReleaseInstance(visioHost))
            {
                Console.WriteLine("== Visio");
                // Both documents are opened on the host directly; the wrapper is only queried
                // afterwards.
                visioHost.Documents.Open(NewDmsFile("Network.vsdx", "LIB1-404.2"));
                visioHost.Documents.Open(NewFile("Flow.vsdx"));
                Show("host opened Network.vsdx (DMS copy) and Flow.vsdx", visioHost.Documents.Count);
                Show("ActiveDocument", visio.ActiveDocument?.GetFullName(false));
                SeedMru(@"Visio", Path.Combine(folder, "Flow.vsdx"));
                SharedCalls(visio, "Flow.vsdx", null, "Network.vsdx", "LIB1-404.2");
            }
        }

        /// <summary>
        /// The calls all hosts share. name is a plain open file, protectedName one open in protected
        /// view (or null), dmsName a local copy of the server document with profile ID id.
        /// </summary>
        static void SharedCalls(IWOfficeApplication app, string name, string protectedName, string dmsName, string id)
        {
            string file = Path.Combine(folder, name);
            // Rebuilds NewDmsFile's layout; for Costs.xlsx this is
            // folder\dms-Costs.xlsx\Costs.xlsx.
            string dmsFile = Path.Combine(folder, "dms-" + dmsName, dmsName);
            Show($"IsFileOpened({name})", app.IsFileOpened(file));
            // doc is reused as the out target of the following lookups.
            Show($"IsFileOpened({name}, out doc)", app.IsFileOpened(file, out IWIntegratedDocument doc) + ", doc: " + doc?.GetFullName(true));
            // LIB1-999.1 is not an ID that NewDmsFile wrote, so only the path in Paths can match
            // here.
            Show($"IsFileOpenedBySource(paths has {name})", app.IsFileOpenedBySource(new DriveDocument("LIB1-999.1", file), true, out doc) + ", doc: " + doc?.GetFullName(true));
            Show($"IsFileOpenedBySource(profile {id})", app.IsFileOpenedBySource(new DriveDocument(id), true, out doc) + ", doc: " + doc?.GetFullName(true));
            // An ID no copy carries and no paths, to show the not-found result.
            Show($"IsFileOpenedBySource(profile LIB1-998.1)", app.IsFileOpenedBySource(new DriveDocument("LIB1-998.1"), true, out doc));
            if (protectedName != null)
            {
                Show($"IsFileProtected({protectedName})", app.IsFileProtected(Path.Combine(folder, protectedName)));
            }
            Show($"IsFileProtected({name})", app.IsFileProtected(file));
            Show($"GetOpenedFullNameByName({name})", app.GetOpenedFullNameByName(name));
            Show($"GetOpenedFullNameByName(Missing.bin)", app.GetOpenedFullNameByName("Missing.bin"));
            // A using accepts a null result, so this block also runs when no document is returned.
            using (var officeDoc = app.GetOfficeDocument(file, true))
            {
                Show($"GetOfficeDocument({name})", officeDoc?.GetType().Name + " " + officeDoc?.GetFullName(false));
            }
            Show("GetFileCount(false) / GetFileCount(true)", $"{app.GetFileCount(false)} / {app.GetFileCount(true)}");
            Show("GetActiveWindowHandle", app.GetActiveWindowHandle());
            Show($"PrintoutOpenedFile({dmsName})", app.PrintoutOpenedFile(dmsFile));
            Show($"CloseFile({name})", app.CloseFile(file));
            if (protectedName != null)
            {
                Show($"CloseFile({protectedName})", app.CloseFile(Path.Combine(folder, protectedName)));
            }
            Show($"IsFileOpened({name}) after close", app.IsFileOpened(file));
            Show("GetFileCount(true)", app.GetFileCount(true));
            // Called first keeping the local file, then deleting it; File.Exists after each call
            // shows whether the file is gone.
            Show($"RemoveFromFileMRU({name}, keep local)", app.RemoveFromFileMRU(file, false) + $", file exists: {File.Exists(file)}");
            Show($"RemoveFromFileMRU({name}, delete local)", app.RemoveFromFileMRU(file, true) + $", file exists: {File.Exists(file)}");
        }

        static void Show(string call, object result)
        {
            // null prints as null and an empty string as two quotes. Anything else prints through
            // ToString. For a non-string result the as-cast gives null, which never equals the
            // empty string.
            Console.WriteLine($"  {call} -> {(result == null ? "null" : result as string == string.Empty ? "\"\"" : result)}");
        }

        static string NewFile(string name)
        {
            string path = Path.Combine(folder, name);
            // The content is the file's own name; an existing file of that name is overwritten.
            File.WriteAllText(path, name);
            return path;
        }

        /// <summary>
        /// A local copy of a server document: its folder's desktop.ini keeps its profile.
        /// </summary>
        static string NewDmsFile(string name, string id)
        {
            // Each copy gets its own folder, so its desktop.ini holds just one section, named
            // after the file and carrying the profile ID.
            string dir = Path.Combine(folder, "dms-" + name);
            Directory.CreateDirectory(dir);
            string path = Path.Combine(dir, name);
            File.WriteAllText(path, name);
            WDesktopInweldaVor.WriteAlternateStream(dir, name, id);
            return path;
        }

        /// <summary>
        /// The entry the host keeps in its registry recent-file list for a file it opened.
        /// </summary>
        static void SeedMru(string host, string path)
        {
            // Main points CurrentUser at HKCU\Software\OfficeExample, so this opens
            // HKCU\Software\OfficeExample\Software\Microsoft\Office\16.0\<host>\User
            // MRU\User1\File MRU.
            using (var key = IWorkRegistry.CurrentUser().CreateSubKey(@"Software\Microsoft\Office\16.0\" + host + @"\User MRU\User1\File MRU"))
            {
                // Always writes Item 1, so each host's list holds one seeded entry, and a second
                // seed for the same host would replace it.
                key.SetValue("Item 1", "[F0]*" + path);
            }
        }
    }
}
