using System;

namespace Quatezo.Net
{
    public delegate void CommandResponseEventHandler(object sender, CommandResponseEventArgs e);

    /// <summary>
    /// Provides data for the CommandResponse event: either a command sent to the server or a
    /// response received from it. The other one is null.
    /// </summary>
    public class CommandResponseEventArgs : EventArgs
    {
        private readonly string _command;
        private readonly string _response;

        public CommandResponseEventArgs(string command, string response)
        {
            _command = command;
            _response = response;
        }

        public string Command
        {
            get { return _command; }
        }

        public string Response
        {
            get { return _response; }
        }
    }
}
