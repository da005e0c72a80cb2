using System;
using System.IO;
using System.Text;
using Com.weldaVo.iwCommandUtilities;

using weldaVo.IWInterfaces;

namespace weldaVo.Work.Integration.Objects
{
    /// <summary>
    /// Tells a local copy of a server document by the profile that the copy's folder keeps in its
    /// desktop.ini, in the section named after the file (written by WDesktopInweldaVor).
    /// </summary>
    public static class WDocumentManager
    {
        /// <summary>
        /// true when the folder of fullName keeps a profile for the file; wDocument then holds it.
        /// </summary>
        public static bool IsWorkSiteDocument(string fullName, out IWDocument wDocument)
        {
            wDocument = null;
            string folder = string.IsNullOrEmpty(fullName) ? null : Path.GetDirectoryName(fullName);
            if (string.IsNullOrEmpty(folder))
            {
                return false;
            }

            StringBuilder profile = WDesktopInweldaVor.ReadAlternateStream(folder, Path.GetFileName(fullName));
            if (profile == null || profile.Length == 0)
            {
                return false;
            }

            wDocument = new WDocument(profile.ToString());
            return true;
        }

        /// <summary>
        /// A server document known by its profile ID.
        /// </summary>
        private class WDocument : IWDocument
        {
            public WDocument(string id)
            {
                ID = id;
            }

            public string ID { get; }

            public bool HasSameID(IWDocumentProfile profile)
            {
                return profile != null && string.Compare(ID, profile.ID, StringComparison.OrdinalIgnoreCase) == 0;
            }
        }
    }
}
