// Stand-in for kernel32's profile-string functions and user32's window functions, which are not
// here: the INI functions are managed code, the window functions work on a plain window list.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;

namespace weldaVo.Utilities
{
    /// <summary>
    /// The Windows calls the code uses. kernel32 and user32 are not here, so the profile (INI)
    /// functions are done in managed code, and the window functions work on a plain stand-in of
    /// the window manager that keeps the windows created through <see cref="CreateWindow"/>.
    /// </summary>
    public static class IWorkNativeMethods
    {
        #region profile strings

        /// <summary>
        /// Writes key=value into [section] of the INI file; a null value removes the key, a null
        /// key removes the section. A file that starts with the UTF-16 byte-order mark stays UTF-16;
        /// a new file is written in the default code page.
        /// </summary>
        public static bool WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFileName)
        {
            if (lpAppName == null || string.IsNullOrEmpty(lpFileName))
            {
                return false;
            }

            List<string> lines = ReadProfileLines(lpFileName, out bool unicode);
            int start = FindSection(lines, lpAppName, out int end);
            if (start < 0)
            {
                if (lpKeyName == null || lpString == null)
                {
                    return true;
                }
                lines.Add("[" + lpAppName + "]");
                lines.Add(lpKeyName + "=" + lpString);
            }
            else if (lpKeyName == null)
            {
                lines.RemoveRange(start, end - start);
            }
            else
            {
                int keyLine = FindKey(lines, start + 1, end, lpKeyName);
                if (keyLine >= 0 && lpString == null)
                {
                    lines.RemoveAt(keyLine);
                }
                else if (keyLine >= 0)
                {
                    lines[keyLine] = lpKeyName + "=" + lpString;
                }
                else if (lpString != null)
                {
                    int last = end;
                    while (last > start + 1 && lines[last - 1].Trim().Length == 0)
                    {
                        last--;
                    }
                    lines.Insert(last, lpKeyName + "=" + lpString);
                }
            }

            Encoding encoding = unicode ? Encoding.Unicode : Encoding.Default;
            using (var stream = File.Open(lpFileName, FileMode.Create, FileAccess.Write))
            {
                byte[] preamble = unicode ? encoding.GetPreamble() : new byte[0];
                byte[] text = encoding.GetBytes(string.Concat(lines.Select(l => l + "\r\n")));
                stream.Write(preamble, 0, preamble.Length);
                stream.Write(text, 0, text.Length);
            }
            return true;
        }

        /// <summary>
        /// Copies the value of key in [section] (or lpDefault when there is none) into
        /// lpReturnedString, cut to nSize - 1 characters and ended by '\0'; returns the number of
        /// characters copied.
        /// </summary>
        public static int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault,
            char[] lpReturnedString, int nSize, string lpFileName)
        {
            if (lpReturnedString == null || nSize <= 0)
            {
                return 0;
            }

            string value = lpDefault ?? string.Empty;
            if (lpAppName != null && lpKeyName != null && File.Exists(lpFileName))
            {
                List<string> lines = ReadProfileLines(lpFileName, out _);
                int start = FindSection(lines, lpAppName, out int end);
                int keyLine = start < 0 ? -1 : FindKey(lines, start + 1, end, lpKeyName);
                if (keyLine >= 0)
                {
                    value = lines[keyLine].Substring(lines[keyLine].IndexOf('=') + 1).Trim();
                }
            }

            int count = Math.Min(value.Length, Math.Min(nSize, lpReturnedString.Length) - 1);
            value.CopyTo(0, lpReturnedString, 0, count);
            lpReturnedString[count] = '\0';
            return count;
        }

        private static List<string> ReadProfileLines(string fileName, out bool unicode)
        {
            unicode = false;
            if (!File.Exists(fileName))
            {
                return new List<string>();
            }

            byte[] bytes = File.ReadAllBytes(fileName);
            unicode = bytes.Length >= 2 && bytes[0] == 0xFF && bytes[1] == 0xFE;
            string text = unicode ? Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2) : Encoding.Default.GetString(bytes);
            List<string> lines = text.Split(new[] { "\r\n", "\n" }, StringSplitOptions.None).ToList();
            if (lines.Count > 0 && lines[lines.Count - 1].Length == 0)
            {
                lines.RemoveAt(lines.Count - 1);
            }
            return lines;
        }

        /// <summary>
        /// Index of the [section] line (names compared ignoring case), or -1; end is the index of
        /// the next section line or the line count.
        /// </summary>
        private static int FindSection(List<string> lines, string section, out int end)
        {
            end = lines.Count;
            int start = -1;
            for (int i = 0; i < lines.Count; i++)
            {
                string line = lines[i].Trim();
                if (!line.StartsWith("[") || line.IndexOf(']') < 0)
                {
                    continue;
                }
                if (start >= 0)
                {
                    end = i;
                    break;
                }
                if (string.Compare(line.Substring(1, line.IndexOf(']') - 1).Trim(), section, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    start = i;
                }
            }
            return start;
        }

        private static int FindKey(List<string> lines, int from, int to, string key)
        {
            for (int i = from; i < to; i++)
            {
                int eq = lines[i].IndexOf('=');
                if (eq > 0 && string.Compare(lines[i].Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    return i;
                }
            }
            return -1;
        }

        #endregion

        #region windows

        private class Window
        {
            public IntPtr Handle;
            public string ClassName;
            public string Title;
            public uint ProcessId;
            public uint ThreadId;
        }

        private static readonly List<Window> windows = new List<Window>();
        private static int lastHandle = 0x10000;

        /// <summary>
        /// Creates a top-level window of the calling process and thread and returns its handle.
        /// </summary>
        public static IntPtr CreateWindow(string lpClassName, string lpWindowName)
        {
            var window = new Window
            {
                Handle = new IntPtr(Interlocked.Add(ref lastHandle, 0x10)),
                ClassName = lpClassName,
                Title = lpWindowName,
                ProcessId = (uint)Process.GetCurrentProcess().Id,
                ThreadId = (uint)Thread.CurrentThread.ManagedThreadId
            };
            lock (windows)
            {
                windows.Add(window);
            }
            return window.Handle;
        }

        /// <summary>
        /// First window whose class and title match; a null argument matches any. IntPtr.Zero when
        /// there is none.
        /// </summary>
        public static IntPtr FindWindow(string lpClassName, string lpWindowName)
        {
            lock (windows)
            {
                Window found = windows.FirstOrDefault(w =>
                    (lpClassName == null || string.Compare(w.ClassName, lpClassName, StringComparison.OrdinalIgnoreCase) == 0) &&
                    (lpWindowName == null || string.Compare(w.Title, lpWindowName, StringComparison.OrdinalIgnoreCase) == 0));
                return found?.Handle ?? IntPtr.Zero;
            }
        }

        /// <summary>
        /// Thread id of the window's creator and, in lpdwProcessId, its process id; 0 for an
        /// unknown window.
        /// </summary>
        public static uint GetWindowThreadProcessId(IntPtr hWnd, out uint lpdwProcessId)
        {
            lock (windows)
            {
                Window found = windows.FirstOrDefault(w => w.Handle == hWnd);
                lpdwProcessId = found?.ProcessId ?? 0;
                return found?.ThreadId ?? 0;
            }
        }

        /// <summary>
        /// Lets the process set the foreground window; false when the process owns no window.
        /// </summary>
        public static bool AllowSetForegroundWindow(uint dwProcessId)
        {
            lock (windows)
            {
                return windows.Any(w => w.ProcessId == dwProcessId);
            }
        }

        #endregion
    }
}
