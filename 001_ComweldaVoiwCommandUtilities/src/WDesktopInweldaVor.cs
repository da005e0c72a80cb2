using System.IO;
using weldaVo.Utilities;

namespace Com.weldaVo.iwCommandUtilities
{
    using System;
    using System.Runtime.InteropServices;
    using System.Text;

    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("CADE7A7E-BFA7-480C-8CCD-CA2802DF6166")]
    [ProgId("Com.weldaVo.iwCommandUtilities.WDesktopInweldaVor")]
    public class WDesktopInweldaVor
    {
        #region class members

        protected const string DESKTOP_INI = "desktop.ini";     //no i18n
        protected const string KEY_PROFILE = "prf";             //no i18n

        /**
         * write string to alternate stream of desktopinifilepath
         */
        public static void WriteAlternateStream(string folderPath, string altStreamName, string prfText)
        {
            string desktopINIFilePath = Path.Combine(folderPath, DESKTOP_INI);

            //remove Read-Only, Hidden attribute before saving
            if (FileUtil.FileExists(desktopINIFilePath) == 1)
            {
                // Clearing Read-Only and Hidden first is needed, since rewriting a read-only or
                // hidden file fails.
                File.SetAttributes(desktopINIFilePath, FileAttributes.Normal);
            }

            // Only a new file is created with the two-byte BOM; an existing file keeps its sections.
            if (FileUtil.FileExists(desktopINIFilePath) == 0)
                using (BinaryWriter writer = new BinaryWriter(File.Open(desktopINIFilePath, FileMode.Create)))
                {
                    //adding unicode prefix 0xFF 0xFE
                    writer.Write((byte)0xFF);
                    // The UTF-16 little-endian BOM makes the profile API keep the file as Unicode;
                    // without it the text would be written in the ANSI code page.
                    writer.Write((byte)0xFE);
                }


            IWorkNativeMethods.WritePrivateProfileString(altStreamName,
                    KEY_PROFILE, prfText, desktopINIFilePath);

            //Mark as system file
            if (FileUtil.FileExists(desktopINIFilePath) == 1)
            {
                // Setting System alone replaces all attributes, so Hidden is not restored here.
                File.SetAttributes(desktopINIFilePath, FileAttributes.System);
            }

        }

        /*
         * read string from alternate stream of desktopinifilepath
         * filepath like this : d:\con1\dk1\desktopinit.ini[ADSTREAMNAME]
         */
        public static StringBuilder ReadAlternateStream(string folderPath, string altStreamName)
        {
            int DESKTOP_INI_BUFFER_SIZE = 4096;
            char[] prfValue = new char[DESKTOP_INI_BUFFER_SIZE];
            // A return of 0 means nothing was copied, so a missing section, a missing key and an
            // empty value all give null.
            if (IWorkNativeMethods.GetPrivateProfileString(altStreamName, KEY_PROFILE, "",
                        prfValue, DESKTOP_INI_BUFFER_SIZE, Path.Combine(folderPath, DESKTOP_INI)) == 0)
            {
                return null;
            }
            else
            {
                // Trimming '\0' drops the unused tail of the 4096-char buffer; values longer than
                // the buffer come back truncated.
                return new StringBuilder(new string(prfValue).Trim(new char[] { '\0' }));
            }
        }

        #endregion
    }
}
