using System;
using System.IO;
using Microsoft.Win32;

namespace weldaVo.Utilities
{
    /// <summary>
    /// File helpers shared by the command utilities and the integration objects.
    /// </summary>
    public static class FileUtil
    {
        /// <summary>
        /// Returns 1 when the file exists, otherwise 0.
        /// </summary>
        public static int FileExists(string path)
        {
            return File.Exists(path) ? 1 : 0;
        }

        /// <summary>
        /// Deletes the file; a read-only file is made writable first.
        /// </summary>
        public static void DeleteFile(string path)
        {
            File.SetAttributes(path, FileAttributes.Normal);
            File.Delete(path);
        }

        /// <summary>
        /// true when the file carries the read-only attribute.
        /// </summary>
        public static bool IsReadOnly(string path)
        {
            return File.Exists(path) && (File.GetAttributes(path) & FileAttributes.ReadOnly) != 0;
        }

        /// <summary>
        /// Returns the program registered for the verb of the extension
        /// (HKCR\.ext -> ProgID -> shell\verb\command), or empty when none is registered.
        /// </summary>
        /// <param name="extension">Extension with its dot, e.g. ".xlsx".</param>
        /// <param name="verb">Shell verb, e.g. "open".</param>
        /// <param name="exeOnly">true: only the executable path, without the arguments of the command.</param>
        public static string GetExecFileAssociatedToExtension(string extension, string verb, bool exeOnly)
        {
            try
            {
                string progId;
                using (var extKey = Registry.ClassesRoot.OpenSubKey(extension, false))
                {
                    progId = extKey?.GetValue(string.Empty) as string;
                }
                if (string.IsNullOrEmpty(progId))
                {
                    return string.Empty;
                }

                string command;
                using (var cmdKey = Registry.ClassesRoot.OpenSubKey(progId + @"\shell\" + verb + @"\command", false))
                {
                    command = (cmdKey?.GetValue(string.Empty) as string ?? string.Empty).Trim();
                }
                if (!exeOnly || command.Length == 0)
                {
                    return command;
                }

                if (command[0] == '"')
                {
                    int end = command.IndexOf('"', 1);
                    return end > 0 ? command.Substring(1, end - 1) : command.Trim('"');
                }
                int space = command.IndexOf(' ');
                return space > 0 ? command.Substring(0, space) : command;
            }
            catch (Exception ex)
            {
                Log.PublishException(ExceptionType.Warning, ex, "GetExecFileAssociatedToExtension");
                return string.Empty;
            }
        }
    }
}
