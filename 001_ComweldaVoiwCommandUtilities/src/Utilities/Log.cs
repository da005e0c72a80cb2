/*
 * Trace helpers that send every message through System.Diagnostics.Trace, so what appears depends
 * on the listeners configured for Trace. PublishException maps each ExceptionType onto the trace
 * level it writes at.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;

namespace weldaVo.Utilities
{
    /// <summary>
    /// Kind of a published exception.
    /// </summary>
    public enum ExceptionType
    {
        Error,
        Info,
        Warning,
        ET_WELDAVO,
        ET_WARNING,
        ET_STOP_ERROR
    }

    /// <summary>
    /// Trace log written through System.Diagnostics.Trace.
    /// </summary>
    public static class Log
    {
        public static void TraceEnter(string message = "", [CallerMemberName] string caller = "")
        {
            // CallerMemberName fills caller. With an empty message the text ends in a space, which
            // TrimEnd drops: TraceEnter() called from Connect writes "enter Connect".
            Trace.WriteLine($"enter {caller} {message}".TrimEnd());
        }

        public static void TraceExit(string message = "", [CallerMemberName] string caller = "")
        {
            Trace.WriteLine($"exit {caller} {message}".TrimEnd());
        }

        public static void Debug(string message)
        {
            Trace.WriteLine(message);
        }

        public static void Warn(string message, Exception ex = null)
        {
            Trace.TraceWarning(ex == null ? message : $"{message}: {ex.Message}");
        }

        public static void PublishException(ExceptionType type, Exception ex, string describe = "")
        {
            // A null exception leaves both the type name and the message empty, giving for example
            // "Error load: : ".
            string text = $"{type} {describe}: {ex?.GetType().Name}: {ex?.Message}";
            if (type == ExceptionType.Info)
            {
                Trace.TraceInformation(text);
            }
            else if (type == ExceptionType.Warning || type == ExceptionType.ET_WARNING)
            {
                Trace.TraceWarning(text);
            }
            else
            {
                // Error, ET_WELDAVO and ET_STOP_ERROR all fall through to here and are written as
                // errors.
                Trace.TraceError(text);
            }
        }
    }
}
