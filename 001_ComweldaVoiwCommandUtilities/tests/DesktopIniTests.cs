/*
 * Checks the desktop.ini behaviour of WDesktopInweldaVor. A written profile must read back under a
 * differently cased section name, and the file must start with the UTF-16 little-endian byte-order
 * mark. A missing file or an absent section must read as null, and writing one section must leave
 * the others readable.
 */
using System.IO;
using Xunit;

namespace Com.weldaVo.iwCommandUtilities.Tests
{
    public class DesktopIniTests
    {
        private static string NewFolder(string name)
        {
            // Each test deletes and recreates its own folder under the temp path, so a desktop.ini
            // left by an earlier run cannot change the results.
            string folder = Path.Combine(Path.GetTempPath(), "iwcu-tests", name);
            if (Directory.Exists(folder))
            {
                Directory.Delete(folder, true);
            }
            Directory.CreateDirectory(folder);
            return folder;
        }

        // Write a profile string into a folder's desktop.ini section and read it back.
        [Fact]
        public void WrittenProfileIsReadBackFromUnicodeDesktopIni()
        {
            string folder = NewFolder("write-read");

            WDesktopInweldaVor.WriteAlternateStream(folder, "Report.docx", "LIB1-4711.2");

            Assert.Equal("LIB1-4711.2", WDesktopInweldaVor.ReadAlternateStream(folder, "report.DOCX").ToString());
            byte[] bytes = File.ReadAllBytes(Path.Combine(folder, "desktop.ini"));
            // After the FF FE mark, '[' followed by 0 is the first character of the section line
            // in UTF-16 little-endian.
            Assert.Equal(new byte[] { 0xFF, 0xFE, (byte)'[', 0 }, new[] { bytes[0], bytes[1], bytes[2], bytes[3] });
        }

        [Fact]
        public void MissingSectionGivesNull()
        {
            string folder = NewFolder("missing");
            Assert.Null(WDesktopInweldaVor.ReadAlternateStream(folder, "Report.docx"));

            WDesktopInweldaVor.WriteAlternateStream(folder, "Report.docx", "LIB1-1.1");
            Assert.Null(WDesktopInweldaVor.ReadAlternateStream(folder, "Other.docx"));

            WDesktopInweldaVor.WriteAlternateStream(folder, "Other.docx", "LIB1-2.1");
            Assert.Equal("LIB1-1.1", WDesktopInweldaVor.ReadAlternateStream(folder, "Report.docx")?.ToString());
        }
    }
}
