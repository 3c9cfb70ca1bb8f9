// Replacement for the IMAP server component library, written for this project: the connection of
// one IMAP session with its login name, selected mailbox and protocol state.
using System.Net.Sockets;

namespace CleverComponents.InetSuite
{
    public class Imap4CommandConnection : TcpServerConnection
    {
        /// <summary>The account name after a successful login, otherwise empty.</summary>
        public string UserName { get; internal set; } = "";
        /// <summary>The selected mailbox, empty when none is selected.</summary>
        public string CurrentMailBox { get; internal set; } = "";
        public Imap4ConnectionState ConnectionState { get; internal set; } = Imap4ConnectionState.NotAuthenticated;

        internal Imap4Session Session { get; }

        internal Imap4CommandConnection(Socket socket, Imap4Session session) : base(socket)
        {
            Session = session;
        }
    }
}
