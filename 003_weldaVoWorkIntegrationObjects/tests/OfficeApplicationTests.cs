/*
 * Exercises the application wrappers of all four hosts against native application objects. It
 * covers opening, finding and counting files, protected view, printing, closing, comparing,
 * matching server sources and recent-file removal. Each test gets its own temporary folder.
 * Registry access goes through a test key, so the recent-file entries it writes stay under that
 * key. Server copies are made by writing the profile ID into the copy's folder, the same place
 * WDocumentManager reads.
 */
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;
using Com.weldaVo.iwCommandUtilities;
using weldaVo.IWInterfaces;
using weldaVo.Utilities;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;
using MSProject = Microsoft.Office.Interop.MSProject;
using Visio = Microsoft.Office.Interop.Visio;

namespace weldaVo.Work.Integration.Objects.Tests
{
    public class OfficeApplicationTests
    {
        /// <summary>
        /// Acts as its own profile, so DocumentProfile returns this and ID is what HasSameID
        /// compares against.
        /// </summary>
        private class DriveDocument : IWDriveDocument, IWDocumentProfile
        {
            public DriveDocument(string id, params string[] paths)
            {
                ID = id;
                Paths = paths;
            }

            public string ID { get; }
            public IWDocumentProfile DocumentProfile => this;
            public IEnumerable<string> Paths { get; }
        }

        /// <summary>
        /// A random name per instance; xUnit makes a new instance for each test, so tests never
        /// share files.
        /// </summary>
        private readonly string folder = Path.Combine(Path.GetTempPath(), "iwio-tests", Path.GetRandomFileName());

        public OfficeApplicationTests()
        {
            Directory.CreateDirectory(folder);
            // BaseRemoveFileMRU opens its keys under whatever this delegate returns, so MRU values
            // land under Software\iwio-tests.
            IWorkRegistry.CurrentUser = () => Registry.CurrentUser.CreateSubKey(@"Software\iwio-tests");
        }

        /// <summary>
        /// File contents are just the name; with an id the file goes into a subfolder named after
        /// it and gets a profile.
        /// </summary>
        private string NewFile(string name, string id = null)
        {
            string dir = id == null ? folder : Path.Combine(folder, id);
            Directory.CreateDirectory(dir);
            string path = Path.Combine(dir, name);
            File.WriteAllText(path, name);
            if (id != null)
            {
                // The profile is keyed by file name in the folder, which is what
                // IsWorkSiteDocument reads back.
                WDesktopInweldaVor.WriteAlternateStream(dir, name, id);
            }
            return path;
        }

        private static IWExcelApplication OpenExcel(Excel.Application host, string file, IWEnumAttemptFileOperation how)
        {
            // A releasing wrapper, so the using block in each test releases the host.
            var excel = WExcelApplication.CreateComReleaseInstance(host);
            bool cancel = false;
            excel.OpenFile(file, how, ref cancel);
            return excel;
        }

        /// <summary>
        /// Budget is opened normally and Mail in protected view, so counts and lookups cover both
        /// kinds.
        /// </summary>
        [Fact]
        public void ExcelFindsCountsPrintsAndClosesWorkbooks()
        {
            var host = new Excel.Application();
            string budget = NewFile("Budget.xlsx"), mail = NewFile("Mail.xlsx");
            using (var excel = OpenExcel(host, budget, IWEnumAttemptFileOperation.IWattemptEnumOpen))
            {
                bool cancel = false;
                // Opening protected reports false even though the workbook is then found in
                // protected view.
                Assert.False(excel.OpenFile(mail, IWEnumAttemptFileOperation.IWattemptEnumOpenProtected, ref cancel));
                Assert.True(excel.IsFileOpened(budget));
                Assert.True(excel.IsFileProtected(mail));
                Assert.Equal(budget, excel.GetOpenedFullNameByName("Budget.xlsx"));
                Assert.Equal(budget, excel.GetOfficeDocument(budget, false).GetFullName(true));
                // The count of 2 includes the protected workbook because includeProtectedFile is
                // true.
                Assert.Equal(2, excel.GetFileCount(true));
                Assert.True(excel.PrintoutOpenedFile(budget));
                Assert.Equal(1, host.Workbooks[1].PrintCount);
                Assert.True(excel.DisableUpdateLinksAtOpen());
                Assert.False(host.AskToUpdateLinks);
                Assert.True(excel.RestoreUpdateLinksAtOpen());
                Assert.True(host.AskToUpdateLinks);
                Assert.True(excel.CloseFile(budget));
                Assert.True(excel.CloseFile(mail));
                Assert.Equal(0, excel.GetFileCount(true));
                Assert.True(excel.RemoveFromFileMRU(budget, false));
            }
        }

        /// <summary>
        /// Deck is opened through the wrapper and Attachment straight on the host in protected
        /// view.
        /// </summary>
        [Fact]
        public void PowerPointFindsMergesAndClosesPresentations()
        {
            var host = new PowerPoint.Application();
            string deck = NewFile("Deck.pptx"), revised = NewFile("Deck2.pptx"), attachment = NewFile("Attachment.pptx");
            using (var ppt = WPowerPointApplication.CreateComReleaseInstance(host))
            {
                Assert.True(ppt.OpenDocument(deck));
                host.ProtectedViewWindows.Open(attachment);
                Assert.True(ppt.IsFileProtected(attachment));
                // The protected-view presentation opened last is the one reported as active.
                Assert.Equal(attachment, ppt.ActiveDocument.GetFullName(false));
                // The lower-case name still matches, so the name lookup ignores case.
                Assert.Equal(deck, ppt.GetOpenedFullNameByName("deck.pptx"));
                Assert.Equal(2, ppt.GetFileCount(true));
                Assert.True(ppt.Compare(deck, revised));
                // Compare merges the revised file into the open original.
                Assert.Equal(new[] { revised }, host.Presentations[1].MergedFiles);
                Assert.True(ppt.CloseFile(attachment));
                Assert.True(ppt.CloseFile(deck));
                Assert.False(ppt.IsFileOpened(deck));
            }
        }

        [Fact]
        public void ProjectWrapsActiveProjectAndClosesTheNamedOne()
        {
            var host = new MSProject.Application();
            string plan = NewFile("Plan.mpp");
            // The second argument opens Old.mpp read-only, as the IsReadOnly check below confirms.
            host.FileOpenEx(NewFile("Old.mpp"), true);
            host.FileOpenEx(plan);
            using (var project = WProjectApplication.CreateComReleaseInstance(host))
            using (var doc = (IWProjectDocument)project.ActiveDocument)
            {
                // ActiveDocument wraps Plan.mpp, the project opened last.
                Assert.True(project.IsFileOpened(plan));
                Assert.Equal(plan, doc.GetFullName(true));
                Assert.True(doc.Saved);
                Assert.False(doc.IsReadOnly);
                Assert.Equal("Plan.mpp", ((MSProject.Window)doc.ActiveWindow).Caption);
                Assert.Equal(IWorkNativeMethods.FindWindow("JWinproj-WhimperMainClass", null).ToInt32(), doc.ActiveWindowHwnd);
                // CloseFile closes the project it names, not the active one.
                project.GetOfficeDocument(Path.Combine(folder, "Old.mpp"), false).Activate();
                Assert.True(project.GetOfficeDocument(Path.Combine(folder, "Old.mpp"), false).IsReadOnly);
                Assert.True(project.CloseFile(plan));
                // Only the read-only project is left, at index 1.
                Assert.Equal("Old.mpp", host.Projects[1].Name);
                Assert.Equal(1, project.GetFileCount(true));
            }
        }

        [Fact]
        public void VisioFindsPrintsAndClosesDocuments()
        {
            var host = new Visio.Application();
            string flow = NewFile("Flow.vsdx");
            host.Documents.Open(flow);
            using (var visio = WVisioApplication.CreateComReleaseInstance(host))
            {
                // The out overload reports the Visio document opened on the host before the
                // wrapper existed.
                Assert.True(visio.IsFileOpened(flow, out IWIntegratedDocument doc));
                Assert.Equal(flow, visio.ActiveDocument.GetFullName(false));
                Assert.True(visio.PrintoutOpenedFile(flow));
                Assert.Equal(1, host.Documents[1].PrintCount);
                // The active window handle is the host's WindowHandle32.
                Assert.Equal(new System.IntPtr(host.WindowHandle32), visio.GetActiveWindowHandle());
                Assert.True(visio.CloseFile(flow));
                Assert.Equal(0, visio.GetFileCount(true));
            }
        }

        [Fact]
        public void ProtectedViewCopyIsFoundFirst()
        {
            var host = new Excel.Application();
            string budget = NewFile("Budget.xlsx");
            using (var excel = OpenExcel(host, budget, IWEnumAttemptFileOperation.IWattemptEnumOpen))
            {
                // Budget is open a second time in protected view, so two copies of the same path
                // exist.
                host.ProtectedViewWindows.Open(budget, null, null, null);

                // The path lookup returns the protected copy first.
                Assert.True(excel.IsFileOpened(budget, out IWIntegratedDocument doc));
                Assert.True(((IWExcelDocument)doc).IsProtected());
                // GetOfficeDocument with includeProtectedFile true still returns the normal
                // workbook here.
                Assert.False(((IWExcelDocument)excel.GetOfficeDocument(budget, true)).IsProtected());
            }
        }

        [Fact]
        public void DmsSourceMatchesByPathAndByProfileId()
        {
            var host = new Visio.Application();
            // Net.vsdx sits in a folder named LIB1-7.1, which carries that profile ID.
            string plain = NewFile("Flow.vsdx"), dms = NewFile("Net.vsdx", "LIB1-7.1");
            host.Documents.Open(plain);
            host.Documents.Open(dms);
            using (var visio = WVisioApplication.CreateComReleaseInstance(host))
            {
                // This matches by path even though the source's ID belongs to no open document.
                Assert.True(visio.IsFileOpenedBySource(new DriveDocument("LIB1-9.1", plain), true, out IWIntegratedDocument doc));
                Assert.Equal(plain, doc.GetFullName(true));
                // Without validation the path alone is not enough, and the ID matches nothing.
                Assert.False(visio.IsFileOpenedBySource(new DriveDocument("LIB1-9.1", plain), false, out doc));
                // The lower-case ID still matches Net.vsdx's profile, since HasSameID ignores
                // case.
                Assert.True(visio.IsFileOpenedBySource(new DriveDocument("lib1-7.1"), false, out doc));
                Assert.Equal(dms, doc.GetFullName(true));
                // No paths and an unknown ID give false even with validation.
                Assert.False(visio.IsFileOpenedBySource(new DriveDocument("LIB1-8.1"), true, out doc));
            }
        }

        [Fact]
        public void MruRemovalDeletesTheLocalFile()
        {
            string deck = NewFile("Deck.pptx"), other = Path.Combine(folder, "Other.pptx");
            // The PowerPoint wrapper walks each user subkey under User MRU; this test writes one
            // user with two items.
            string mru = @"Software\Microsoft\Office\16.0\PowerPoint\User MRU\User1\File MRU";
            using (var key = IWorkRegistry.CurrentUser().CreateSubKey(mru))
            {
                key.SetValue("Item 1", "[F0]*" + deck);
                // Other.pptx is never created; its entry only has to survive the removal.
                key.SetValue("Item 2", "[F0]*" + other);
            }
            using (var ppt = WPowerPointApplication.CreateComReleaseInstance(new PowerPoint.Application()))
            {
                // deleteLocal true removes Deck.pptx from disk as well, as checked below.
                Assert.True(ppt.RemoveFromFileMRU(deck, true));
            }
            Assert.False(File.Exists(deck));
            using (var key = IWorkRegistry.CurrentUser().OpenSubKey(mru))
            {
                // The items are renumbered, so Other moves from Item 2 to Item 1 and no Item 2
                // remains.
                Assert.Equal(new[] { "Item 1" }, key.GetValueNames());
                Assert.Equal("[F0]*" + other, key.GetValue("Item 1"));
            }
        }
    }
}
