/*
 * Writes one profile value into a folder's desktop.ini through WDesktopInweldaVor, reads it back,
 * then reads a section that was never written. Folder, section and profile come from the arguments
 * in that order, and each falls back to a default when its argument is missing.
 */
using System;
using System.IO;

namespace Com.weldaVo.iwCommandUtilities.Example
{
    /// <summary>
    /// Writes a document profile into a folder's desktop.ini and reads it back.
    /// Usage: DesktopIniExample [folder] [section] [profile]
    /// </summary>
    class Program
    {
        static void Main(string[] args)
        {
            string folder = args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "desktop-ini-example");
            string section = args.Length > 1 ? args[1] : "Report.docx";
            string profile = args.Length > 2 ? args[2] : "LIB1-4711.2";
            Directory.CreateDirectory(folder);

            WDesktopInweldaVor.WriteAlternateStream(folder, section, profile);
            string iniPath = Path.Combine(folder, "desktop.ini");
            byte[] bytes = File.ReadAllBytes(iniPath);
            // The first two bytes are printed so the file's encoding marker can be seen;
            // DesktopIniTests expects them to be FF FE.
            Console.WriteLine($"wrote [{section}] prf={profile} into {iniPath} ({bytes.Length} bytes, starts {bytes[0]:X2} {bytes[1]:X2})");
            Console.WriteLine($"read [{section}] prf: {WDesktopInweldaVor.ReadAlternateStream(folder, section)}");
            // ReadAlternateStream gives null for an absent section, so the result is printed as
            // the word null.
            Console.WriteLine($"read [Other.docx] prf: {WDesktopInweldaVor.ReadAlternateStream(folder, "Other.docx")?.ToString() ?? "null"}");
        }
    }
}
