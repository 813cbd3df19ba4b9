using System;
using System.Diagnostics;
using System.Globalization;
using System.Text;

namespace Quatezo.Diagnostics
{
    /// <summary>
    /// Writes the components' trace lines to the "Quatezo" TraceSource. Its switch is off unless the
    /// application's configuration (system.diagnostics/sources) turns it on, so tracing costs
    /// nothing by default. A line reads "[category] #id Source: message".
    /// </summary>
    public static class XTrace
    {
        private static readonly TraceSource Source = new TraceSource("Quatezo", SourceLevels.Off);

        /// <summary>
        /// Writes a message. <paramref name="context"/> is not used; callers pass null.
        /// </summary>
        public static void WriteLine(object context, object source, TraceEventType level, int id, string message, string category)
        {
            if (Source.Switch.ShouldTrace(level))
            {
                Source.TraceEvent(level, id, Format(source, id, category, message));
            }
        }

        /// <summary>
        /// Writes a message built from a format string and its arguments.
        /// </summary>
        public static void WriteLine(object context, object source, TraceEventType level, string category, int id, string format, params object[] args)
        {
            if (Source.Switch.ShouldTrace(level))
            {
                string message = args == null || args.Length == 0 ? format : string.Format(CultureInfo.InvariantCulture, format, args);
                Source.TraceEvent(level, id, Format(source, id, category, message));
            }
        }

        /// <summary>
        /// Writes a message followed by the bytes buffer[offset..offset+count) in hexadecimal.
        /// </summary>
        public static void WriteLine(object context, object source, TraceEventType level, int id, string message, string category, byte[] buffer, int offset, int count)
        {
            if (Source.Switch.ShouldTrace(level))
            {
                var line = new StringBuilder(message);
                for (int i = offset; buffer != null && i < offset + count && i < buffer.Length; i++)
                {
                    line.Append(i == offset ? ": " : " ").Append(buffer[i].ToString("x2", CultureInfo.InvariantCulture));
                }
                Source.TraceEvent(level, id, Format(source, id, category, line.ToString()));
            }
        }

        private static string Format(object source, int id, string category, string message)
        {
            return string.Format(CultureInfo.InvariantCulture, "[{0}] #{1} {2}: {3}", category, id, source == null ? null : source.GetType().Name, message);
        }
    }
}
