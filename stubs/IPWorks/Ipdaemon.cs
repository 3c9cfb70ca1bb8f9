// Replacement for the Ipdaemon component of nsoftware.IPWorks, written for this project.
// A TCP server on System.Net.Sockets with only the members the relay calls. One thread accepts and
// raises OnConnectionRequest, OnConnected and OnReadyToSend in that order; then one thread per
// connection raises OnDataIn and, when the connection ends (either side), OnDisconnected.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace nsoftware.IPWorks
{
    public class IpdaemonConnectionRequestEventArgs : EventArgs
    {
        public string Address { get; }
        public int Port { get; }
        /// <summary>Set to False to refuse the connection.</summary>
        public bool Accept { get; set; } = true;
        public IpdaemonConnectionRequestEventArgs(string address, int port) { Address = address; Port = port; }
    }

    public class IpdaemonConnectedEventArgs : EventArgs
    {
        public string ConnectionId { get; }
        public int StatusCode { get; }
        public string Description { get; }
        public IpdaemonConnectedEventArgs(string connectionId, int statusCode, string description) { ConnectionId = connectionId; StatusCode = statusCode; Description = description; }
    }

    public class IpdaemonReadyToSendEventArgs : EventArgs
    {
        public string ConnectionId { get; }
        public IpdaemonReadyToSendEventArgs(string connectionId) { ConnectionId = connectionId; }
    }

    public class IpdaemonDataInEventArgs : EventArgs
    {
        public string ConnectionId { get; }
        public string Text { get; }
        public byte[] TextB { get; }
        public IpdaemonDataInEventArgs(string connectionId, byte[] data) { ConnectionId = connectionId; TextB = data; Text = Ipport.Latin1.GetString(data); }
    }

    public class IpdaemonDisconnectedEventArgs : EventArgs
    {
        public string ConnectionId { get; }
        public int StatusCode { get; }
        public string Description { get; }
        public IpdaemonDisconnectedEventArgs(string connectionId, int statusCode, string description) { ConnectionId = connectionId; StatusCode = statusCode; Description = description; }
    }

    public class IpdaemonErrorEventArgs : EventArgs
    {
        public string ConnectionId { get; }
        public int ErrorCode { get; }
        public string Description { get; }
        public IpdaemonErrorEventArgs(string connectionId, int errorCode, string description) { ConnectionId = connectionId; ErrorCode = errorCode; Description = description; }
    }

    /// <summary>One accepted connection.</summary>
    public class IpdaemonConnection
    {
        internal readonly Socket Socket;
        public string ConnectionId { get; }
        public string RemoteHost { get; }
        public int RemotePort { get; }
        public bool Connected { get; internal set; } = true;

        internal IpdaemonConnection(string connectionId, Socket socket, IPEndPoint remote)
        {
            ConnectionId = connectionId;
            Socket = socket;
            RemoteHost = remote.Address.ToString();
            RemotePort = remote.Port;
        }
    }

    /// <summary>The open connections by id; an unknown id gives null (Nothing).</summary>
    public class IpdaemonConnectionList
    {
        private readonly Dictionary<string, IpdaemonConnection> _items = new Dictionary<string, IpdaemonConnection>();

        public IpdaemonConnection this[string connectionId]
        {
            get
            {
                lock (_items) return connectionId != null && _items.TryGetValue(connectionId, out IpdaemonConnection item) ? item : null;
            }
        }

        public int Count
        {
            get { lock (_items) return _items.Count; }
        }

        internal void Add(IpdaemonConnection item) { lock (_items) _items[item.ConnectionId] = item; }
        internal void Remove(string connectionId) { lock (_items) _items.Remove(connectionId); }
        internal IpdaemonConnection[] ToArray() { lock (_items) return _items.Values.ToArray(); }
    }

    public class Ipdaemon : IDisposable
    {
        private readonly object _lock = new object();
        private Socket _listener;
        private int _nextId;
        private volatile bool _disposed;

        public event EventHandler<IpdaemonConnectionRequestEventArgs> OnConnectionRequest;
        public event EventHandler<IpdaemonConnectedEventArgs> OnConnected;
        public event EventHandler<IpdaemonReadyToSendEventArgs> OnReadyToSend;
        public event EventHandler<IpdaemonDataInEventArgs> OnDataIn;
        public event EventHandler<IpdaemonDisconnectedEventArgs> OnDisconnected;
        public event EventHandler<IpdaemonErrorEventArgs> OnError;

        public int ConnectionBacklog { get; set; } = 5;
        public bool Linger { get; set; } = true;
        /// <summary>Address to listen on; empty means all addresses.</summary>
        public string LocalHost { get; set; } = "";
        /// <summary>Port to listen on; after listening starts on port 0 it holds the port chosen.</summary>
        public int LocalPort { get; set; }
        public IpdaemonConnectionList Connections { get; } = new IpdaemonConnectionList();

        /// <summary>Setting True binds and listens (throws on failure); False stops accepting, open connections stay.</summary>
        public bool Listening
        {
            get { return _listener != null; }
            set
            {
                if (value) StartListening(); else StopListening();
            }
        }

        public void Send(string connectionId, byte[] data)
        {
            IpdaemonConnection connection = Connections[connectionId];
            if (connection == null || !connection.Connected) throw new InvalidOperationException("Connection " + connectionId + " is not connected");
            lock (connection)
            {
                int intSent = 0;
                while (intSent < data.Length)
                    intSent += connection.Socket.Send(data, intSent, data.Length - intSent, SocketFlags.None);
            }
        }

        /// <summary>Closes the connection; its reader thread then removes it and raises OnDisconnected.</summary>
        public void Disconnect(string connectionId)
        {
            IpdaemonConnection connection = Connections[connectionId];
            if (connection == null) return;
            lock (connection)
            {
                if (!connection.Connected) return;
                connection.Connected = false;
            }
            try { connection.Socket.Shutdown(SocketShutdown.Both); } catch { }
            connection.Socket.Close();
        }

        /// <summary>Stops listening and closes every connection.</summary>
        public void Shutdown()
        {
            StopListening();
            foreach (IpdaemonConnection connection in Connections.ToArray()) Disconnect(connection.ConnectionId);
        }

        public void Dispose()
        {
            _disposed = true;
            Shutdown();
        }

        private void StartListening()
        {
            Socket listener;
            lock (_lock)
            {
                if (_listener != null) return;
                IPAddress address = string.IsNullOrEmpty(LocalHost) ? IPAddress.Any : Ipport.ResolveHost(LocalHost);
                listener = new Socket(address.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
                try
                {
                    listener.Bind(new IPEndPoint(address, LocalPort));
                    listener.Listen(ConnectionBacklog);
                }
                catch
                {
                    listener.Close();
                    throw;
                }
                LocalPort = ((IPEndPoint)listener.LocalEndPoint).Port;
                _listener = listener;
            }
            new Thread(AcceptLoop) { IsBackground = true, Name = "Ipdaemon " + LocalPort }.Start(listener);
        }

        private void StopListening()
        {
            Socket listener;
            lock (_lock)
            {
                listener = _listener;
                _listener = null;
            }
            if (listener != null) listener.Close();
        }

        private void AcceptLoop(object state)
        {
            Socket listener = (Socket)state;
            while (_listener == listener)
            {
                Socket socket;
                try
                {
                    socket = listener.Accept();
                }
                catch (Exception ex)
                {
                    if (_listener != listener) return;
                    Raise(OnError, new IpdaemonErrorEventArgs("", -1, ex.Message));
                    Thread.Sleep(100);
                    continue;
                }

                IPEndPoint remote = (IPEndPoint)socket.RemoteEndPoint;
                IpdaemonConnectionRequestEventArgs request = new IpdaemonConnectionRequestEventArgs(remote.Address.ToString(), remote.Port);
                Raise(OnConnectionRequest, request);
                if (!request.Accept)
                {
                    socket.Close();
                    continue;
                }

                socket.LingerState = new LingerOption(Linger, Linger ? 10 : 0);
                string strId = Interlocked.Increment(ref _nextId).ToString();
                IpdaemonConnection connection = new IpdaemonConnection(strId, socket, remote);
                Connections.Add(connection);
                Raise(OnConnected, new IpdaemonConnectedEventArgs(strId, 0, "Connected"));
                if (connection.Connected) Raise(OnReadyToSend, new IpdaemonReadyToSendEventArgs(strId));
                new Thread(ReadLoop) { IsBackground = true, Name = "Ipdaemon connection " + strId }.Start(connection);
            }
        }

        private void ReadLoop(object state)
        {
            IpdaemonConnection connection = (IpdaemonConnection)state;
            byte[] buffer = new byte[8192];
            int intStatus = 0;
            string strDescription = "Connection closed by remote host";
            try
            {
                while (true)
                {
                    int intCount = connection.Socket.Receive(buffer);
                    if (intCount == 0) break;
                    byte[] data = new byte[intCount];
                    Array.Copy(buffer, data, intCount);
                    Raise(OnDataIn, new IpdaemonDataInEventArgs(connection.ConnectionId, data));
                }
            }
            catch (SocketException ex)
            {
                intStatus = (int)ex.SocketErrorCode;
                strDescription = ex.Message;
            }
            catch (Exception)
            {
            }

            bool blnLocal;
            lock (connection)
            {
                blnLocal = !connection.Connected;
                connection.Connected = false;
            }
            if (blnLocal)
            {
                intStatus = 0;
                strDescription = "Disconnected";
            }
            else
            {
                try { connection.Socket.Shutdown(SocketShutdown.Both); } catch { }
                connection.Socket.Close();
            }
            Connections.Remove(connection.ConnectionId);
            Raise(OnDisconnected, new IpdaemonDisconnectedEventArgs(connection.ConnectionId, intStatus, strDescription));
        }

        // A handler's exception is reported through OnError instead of ending the thread.
        private void Raise<T>(EventHandler<T> handler, T e) where T : EventArgs
        {
            if (_disposed || handler == null) return;
            try
            {
                handler(this, e);
            }
            catch (Exception ex)
            {
                if (!(e is IpdaemonErrorEventArgs)) Raise(OnError, new IpdaemonErrorEventArgs("", -1, ex.Message));
            }
        }
    }
}
