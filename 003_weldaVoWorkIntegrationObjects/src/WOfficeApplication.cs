using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;

using weldaVo.IWInterfaces;
using weldaVo.Utilities;

namespace weldaVo.Work.Integration.Objects
{
    /// <summary>
    /// Base of the Office application objects; the defaults here serve the hosts that have no
    /// protected view, no printing or no update-links switch of their own.
    /// </summary>
    public abstract class WOfficeApplication : IWOfficeApplication
    {
        /// <summary>
        /// HRESULT of a COM server that is busy and asks to be called again later.
        /// </summary>
        protected const int RPC_E_SERVERCALL_RETRYLATER = unchecked((int)0x8001010A);

        /// <summary>
        /// true when Dispose releases the native application.
        /// </summary>
        protected bool ReleaseComObject { get; set; }

        protected abstract string ApplicationName { get; }
        protected abstract string ApplicationExePath { get; }

        public abstract bool Visible { get; }
        public abstract bool CanSupportOleLinking();

        /// <summary>
        /// The active document; null where the host object gives none.
        /// </summary>
        public virtual IWOfficeDocument ActiveDocument => null;

        /// <summary>
        /// Opens an existing file in the application.
        /// </summary>
        public bool OpenDocument(string fullName)
        {
            if (FileUtil.FileExists(fullName) != 1)
            {
                Log.Warn($"{ApplicationName}: file not found: {fullName}");
                return false;
            }
            return OnOpenDocument(fullName);
        }

        /// <summary>
        /// Starts the program registered for the file type on the file; false when none is
        /// registered.
        /// </summary>
        protected virtual bool OnOpenDocument(string fullName)
        {
            string exePath = ApplicationExePath;
            if (string.IsNullOrEmpty(exePath))
            {
                Log.Warn($"{ApplicationName}: no program is registered to open {Path.GetExtension(fullName)}");
                return false;
            }

            try
            {
                Process.Start(exePath, "\"" + fullName + "\"");
                return true;
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.Error, ex, "OnOpenDocument");
                return false;
            }
        }

        public abstract bool IsFileOpened(string fileName);
        public abstract bool IsFileOpened(string fileName, bool checkProtectedFile, out IWIntegratedDocument integratedDoc);
        public abstract bool IsFileOpened(string fileName, out IWIntegratedDocument integratedDoc);
        public abstract bool IsFileOpenedBySource(IWDriveDocument wSource, bool validateSourceFileOpened, out IWIntegratedDocument integratedDoc);

        /// <summary>
        /// false: the host has no protected view.
        /// </summary>
        public virtual bool IsFileProtected(string fileName) => false;

        public abstract string GetOpenedFullNameByName(string fileName);

        public virtual void EnableFileOpenOrInsert()
        {
        }

        public virtual bool IsOperatingInsideOtherContainer() => false;

        /// <summary>
        /// false: the host object gives no way to print.
        /// </summary>
        public virtual bool PrintoutOpenedFile(string fileName) => false;

        public abstract IWOfficeDocument GetOfficeDocument(string fileName, bool includeProtectedFile);
        public abstract int GetFileCount(bool includeProtectedFile);
        public abstract IntPtr GetActiveWindowHandle();
        public abstract bool CloseFile(string fileName);
        public abstract bool RemoveFromFileMRU(string fileName, bool deleteLocal);

        /// <summary>
        /// false: the host has no update-links prompt to switch.
        /// </summary>
        public virtual bool DisableUpdateLinksAtOpen() => false;

        public virtual bool RestoreUpdateLinksAtOpen() => false;

        /// <summary>
        /// Whether the update-links prompt may be switched off while the integration opens files.
        /// </summary>
        protected virtual bool AllowBlockUpdateLinkAtOpen() => true;

        /// <summary>
        /// Two different existing files of the same type can be compared.
        /// </summary>
        protected virtual bool CanCompareFiles(string filePathOriginal, string filePathRevised)
        {
            return FileUtil.FileExists(filePathOriginal) == 1 && FileUtil.FileExists(filePathRevised) == 1
                && string.Compare(Path.GetExtension(filePathOriginal), Path.GetExtension(filePathRevised), StringComparison.OrdinalIgnoreCase) == 0
                && string.Compare(Path.GetFullPath(filePathOriginal), Path.GetFullPath(filePathRevised), StringComparison.OrdinalIgnoreCase) != 0;
        }

        protected virtual void OnCreateComInstance()
        {
            Log.Debug($"{ApplicationName}: the native application is released on dispose");
        }

        protected void DisposeComInstance(object native)
        {
            ComUtil.ComRelease(native);
        }

        /// <summary>
        /// Removes the file from the recent-file lists kept in the registry under
        /// HKCU\userMruKeyPath\&lt;user&gt;\File MRU, whose values "Item 1".."Item n" hold
        /// "[flags]*full path"; the items left are numbered again from 1.
        /// </summary>
        /// <returns>true if an item was removed.</returns>
        protected bool BaseRemoveFileMRU(string fileName, string userMruKeyPath, int maxRecentDisplay)
        {
            bool removed = false;
            using (RegistryKey userMru = IWorkRegistry.CurrentUser().OpenSubKey(userMruKeyPath, false))
            {
                if (userMru == null)
                {
                    return false;
                }

                foreach (string user in userMru.GetSubKeyNames())
                {
                    using (RegistryKey fileMru = userMru.OpenSubKey(user + @"\File MRU", true))
                    {
                        if (fileMru == null)
                        {
                            continue;
                        }

                        var kept = new List<object>();
                        bool found = false;
                        for (int i = 1; i <= maxRecentDisplay; i++)
                        {
                            object item = fileMru.GetValue("Item " + i);
                            if (item == null)
                            {
                                continue;
                            }
                            string text = item.ToString();
                            if (string.Compare(text.Substring(text.IndexOf('*') + 1), fileName, StringComparison.OrdinalIgnoreCase) == 0)
                            {
                                found = true;
                            }
                            else
                            {
                                kept.Add(item);
                            }
                        }

                        if (found)
                        {
                            for (int i = 1; i <= maxRecentDisplay; i++)
                            {
                                fileMru.DeleteValue("Item " + i, false);
                            }
                            for (int i = 0; i < kept.Count; i++)
                            {
                                fileMru.SetValue("Item " + (i + 1), kept[i]);
                            }
                            removed = true;
                        }
                    }
                }
            }
            return removed;
        }

        #region IDisposable Support
        protected virtual void Dispose(bool disposing)
        {
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
