// Replacement for the IMAP server component library, written for this project: the arguments of
// the connection-level events of Imap4Server (accept, close, data read, command, response, error).
using System;
using System.IO;

namespace CleverComponents.InetSuite
{
    public class ConnectionEventArgs : EventArgs
    {
        public TcpServerConnection Connection { get; }

        public ConnectionEventArgs(TcpServerConnection connection)
        {
            Connection = connection;
        }
    }

    public class ConnectionAcceptedEventArgs : ConnectionEventArgs
    {
        public ConnectionAcceptedEventArgs(TcpServerConnection connection) : base(connection)
        {
        }
    }

    /// <summary>One block of bytes as it was read from the client.</summary>
    public class ConnectionDataEventArgs : ConnectionEventArgs
    {
        public Stream Data { get; }

        public ConnectionDataEventArgs(TcpServerConnection connection, Stream data) : base(connection)
        {
            Data = data;
        }
    }

    public class TcpCommandParams
    {
        /// <summary>The command name in upper case, e.g. LOGIN or UID.</summary>
        public string Command { get; }
        /// <summary>The whole command line as received (literals shown as {n}).</summary>
        public string RawCommand { get; }

        public TcpCommandParams(string command, string rawCommand)
        {
            Command = command;
            RawCommand = rawCommand;
        }
    }

    public class TcpCommandEventArgs : ConnectionEventArgs
    {
        public TcpCommandParams CommandParams { get; }

        public TcpCommandEventArgs(TcpServerConnection connection, TcpCommandParams commandParams) : base(connection)
        {
            CommandParams = commandParams;
        }
    }

    /// <summary>Raised after the tagged completion line of a command was sent.</summary>
    public class TcpResponseEventArgs : ConnectionEventArgs
    {
        public string Command { get; }
        public string Response { get; }

        public TcpResponseEventArgs(TcpServerConnection connection, string command, string response) : base(connection)
        {
            Command = command;
            Response = response;
        }
    }

    public class ServerErrorEventArgs : EventArgs
    {
        public Exception Exception { get; }

        public ServerErrorEventArgs(Exception exception)
        {
            Exception = exception;
        }
    }
}
