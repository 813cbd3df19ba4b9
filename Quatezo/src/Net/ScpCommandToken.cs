using System.Globalization;
using System.Text;

namespace Quatezo.Net
{
    /// <summary>
    /// One message of the SCP exchange: a status byte (0 ok, 1 warning, 2 error), or a text line
    /// such as "C0644 120 a.txt" (a file follows), "D0755 0 dir" (enter a directory) or "E" (leave
    /// it).
    /// </summary>
    internal class ScpCommandToken
    {
        private readonly ScpCommand _command;
        private readonly byte[] _mode;
        private readonly long _filelength;
        private readonly string _filename;

        public ScpCommandToken(ScpCommand command)
        {
            _command = command;
        }

        /// <summary>
        /// mode holds the four octal digits as ASCII, for example "0644".
        /// </summary>
        public ScpCommandToken(ScpCommand command, byte[] mode, long filelength, string filename)
        {
            _command = command;
            _mode = mode;
            _filelength = filelength;
            _filename = filename;
        }

        public ScpCommand Command
        {
            get { return _command; }
        }

        public long Filelength
        {
            get { return _filelength; }
        }

        /// <summary>
        /// The text of a status byte for the log, or the letter of a line command.
        /// </summary>
        public static string CommandToString(ScpCommand command)
        {
            switch (command)
            {
                case ScpCommand.SetSuccess:
                    return "OK";
                case ScpCommand.SetWarning:
                    return "Warning: ";
                case ScpCommand.SetFatalError:
                    return "Error: ";
                default:
                    return ((char)command).ToString();
            }
        }

        /// <summary>
        /// The line as sent, ending in a line feed.
        /// </summary>
        public byte[] ToArray(Encoding encoding)
        {
            return encoding.GetBytes(ToString() + "\n");
        }

        public override string ToString()
        {
            if (_mode == null)
                return CommandToString(_command);
            return string.Format(CultureInfo.InvariantCulture, "{0}{1} {2} {3}", CommandToString(_command), Encoding.ASCII.GetString(_mode), _filelength, _filename);
        }
    }
}
