/*
 * Declares the contracts between the document integration and the Office hosts it drives. The
 * contracts cover how a file is to be opened, a server document and its profile ID, a caller's
 * copy of a server document with its local paths, an open document, and one application interface
 * per host. An IWOfficeApplication finds open files by path, by name or by server source and hands
 * back IWOfficeDocument wrappers around the native objects. A source is matched to an open copy
 * through IWDocument.HasSameID. Applications and documents are IDisposable, so whoever creates a
 * wrapper decides when it ends.
 */
using System;
using System.Collections.Generic;

namespace weldaVo.IWInterfaces
{
    /// <summary>
    /// How a file is to be opened.
    /// </summary>
    public enum IWEnumAttemptFileOperation
    {
        /// <summary>
        /// Plain open, as used by the tests through IWExcelApplication.OpenFile.
        /// </summary>
        IWattemptEnumOpen,
        IWattemptEnumOpenForSpecificApp,
        /// <summary>
        /// In the Excel test this mode leaves the file in protected view, and OpenFile then returns
        /// false.
        /// </summary>
        IWattemptEnumOpenProtected
    }

    /// <summary>
    /// The profile of a document kept on the document server; ID tells the document.
    /// </summary>
    public interface IWDocumentProfile
    {
        string ID { get; }
    }

    /// <summary>
    /// A document known to the document server.
    /// </summary>
    public interface IWDocument
    {
        /// <summary>
        /// The WDocument in WDocumentManager compares IDs ordinally, ignoring case, and answers
        /// false for a null profile.
        /// </summary>
        bool HasSameID(IWDocumentProfile profile);
    }

    /// <summary>
    /// A server document with the local paths it was copied to; supplied by the caller.
    /// </summary>
    public interface IWDriveDocument
    {
        IWDocumentProfile DocumentProfile { get; }
        /// <summary>
        /// The local copies to look for among the open files; the tests pass none when only the
        /// profile ID should match.
        /// </summary>
        IEnumerable<string> Paths { get; }
    }

    /// <summary>
    /// A document opened in an integrated application.
    /// </summary>
    public interface IWIntegratedDocument
    {
        /// <summary>
        /// The interop object being wrapped, such as a Workbook or a Presentation.
        /// </summary>
        object NativeObject { get; }
        string GetFullName(bool nativeName);
    }

    public interface IWOfficeDocument : IWIntegratedDocument, IDisposable
    {
        IWOfficeApplication OfficeApplication { get; }
        /// <summary>
        /// The base WOfficeDocument returns 0 where a host gives no window handle.
        /// </summary>
        int ActiveWindowHwnd { get; }
        object ActiveWindow { get; }
        string GetWMailFileProperties(string matchingEmail);
        string RemoveWMailFileProperties(string matchingEmail);
        bool IsOperatingInsideOtherContainer();
        bool Saved { get; set; }
        bool IsReadOnly { get; }
        bool IsCompatibilityMode { get; }
        bool IsVisible { get; }
        void Activate();
        /// <summary>
        /// The base implementation closes the native document without saving and returns true.
        /// </summary>
        bool Close(bool closeHiddenFile);
    }

    public interface IWExcelDocument : IWOfficeDocument
    {
        bool IsProtected();
        bool Save(bool onlyWhenChanged, ref bool canceled);
    }

    public interface IWProjectDocument : IWOfficeDocument
    {
    }

    /// <summary>
    /// An Office application the integration works with.
    /// </summary>
    public interface IWOfficeApplication : IDisposable
    {
        bool Visible { get; }
        IWOfficeDocument ActiveDocument { get; }
        bool CanSupportOleLinking();
        bool OpenDocument(string fullName);
        bool IsFileOpened(string fileName);
        /// <summary>
        /// In the tests the two-argument overload finds a protected-view copy of a workbook before
        /// the normal one.
        /// </summary>
        bool IsFileOpened(string fileName, bool checkProtectedFile, out IWIntegratedDocument integratedDoc);
        bool IsFileOpened(string fileName, out IWIntegratedDocument integratedDoc);
        /// <summary>
        /// The tests show a match by a path in wSource.Paths when validateSourceFileOpened is true,
        /// and by the profile ID of an open document's folder either way.
        /// </summary>
        bool IsFileOpenedBySource(IWDriveDocument wSource, bool validateSourceFileOpened, out IWIntegratedDocument integratedDoc);
        bool IsFileProtected(string fileName);
        string GetOpenedFullNameByName(string fileName);
        void EnableFileOpenOrInsert();
        bool IsOperatingInsideOtherContainer();
        bool PrintoutOpenedFile(string fileName);
        IWOfficeDocument GetOfficeDocument(string fileName, bool includeProtectedFile);
        int GetFileCount(bool includeProtectedFile);
        IntPtr GetActiveWindowHandle();
        bool CloseFile(string fileName);
        /// <summary>
        /// With deleteLocal true, the PowerPoint test shows the local file deleted as well as its
        /// recent-file entry.
        /// </summary>
        bool RemoveFromFileMRU(string fileName, bool deleteLocal);
        /// <summary>
        /// The base returns false; Excel's version turns AskToUpdateLinks off and
        /// RestoreUpdateLinksAtOpen turns it back on.
        /// </summary>
        bool DisableUpdateLinksAtOpen();
        bool RestoreUpdateLinksAtOpen();
    }

    public interface IWExcelApplication : IWOfficeApplication
    {
        bool OpenFile(string fileName, IWEnumAttemptFileOperation wsOpenType, ref bool Cancel);
        bool IsProtectedViewActivated();
    }

    public interface IWPowerPointApplication : IWOfficeApplication
    {
        /// <summary>
        /// The base check needs both files to exist, share an extension ignoring case and have
        /// different full paths.
        /// </summary>
        bool CanCompare(string filePathOriginal, string filePathRevised);
        bool Compare(string filePathOriginal, string filePathRevised);
    }

    public interface IWProjectApplication : IWOfficeApplication
    {
    }

    public interface IWVisioApplication : IWOfficeApplication
    {
    }
}
