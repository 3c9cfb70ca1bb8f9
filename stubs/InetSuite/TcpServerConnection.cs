// Replacement for the IMAP server component library, written for this project: one accepted TCP
// connection of a server (addresses, local port and a slot for the caller's own state).
using System.Net;
using System.Net.Sockets;

namespace CleverComponents.InetSuite
{
    public class TcpServerConnection
    {
        /// <summary>The address of the client.</summary>
        public IPAddress PeerIP { get; }
        /// <summary>The local address the client reached.</summary>
        public IPAddress IP { get; }
        /// <summary>The local port the client reached.</summary>
        public int Port { get; }
        /// <summary>State the caller keeps with the connection.</summary>
        public object Data { get; set; }

        internal TcpServerConnection(Socket socket)
        {
            IPEndPoint objPeer = (IPEndPoint)socket.RemoteEndPoint;
            IPEndPoint objLocal = (IPEndPoint)socket.LocalEndPoint;
            PeerIP = objPeer.Address;
            IP = objLocal.Address;
            Port = objLocal.Port;
        }
    }
}
