// Replacement for the Ipport component of nsoftware.IPWorks, written for this project.
// A TCP client on System.Net.Sockets with only the members the relay calls. Events are raised on
// a background reader thread; a local Disconnect raises OnDisconnected on the caller's thread.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace nsoftware.IPWorks
{
    public class IpportConnectedEventArgs : EventArgs
    {
        public int StatusCode { get; }
        public string Description { get; }
        public IpportConnectedEventArgs(int statusCode, string description) { StatusCode = statusCode; Description = description; }
    }

    public class IpportConnectionStatusEventArgs : EventArgs
    {
        public int StatusCode { get; }
        public string Description { get; }
        public IpportConnectionStatusEventArgs(int statusCode, string description) { StatusCode = statusCode; Description = description; }
    }

    public class IpportDataInEventArgs : EventArgs
    {
        public string Text { get; }
        public byte[] TextB { get; }
        public IpportDataInEventArgs(byte[] data) { TextB = data; Text = Ipport.Latin1.GetString(data); }
    }

    public class IpportDisconnectedEventArgs : EventArgs
    {
        public int StatusCode { get; }
        public string Description { get; }
        public IpportDisconnectedEventArgs(int statusCode, string description) { StatusCode = statusCode; Description = description; }
    }

    public class IpportErrorEventArgs : EventArgs
    {
        public int ErrorCode { get; }
        public string Description { get; }
        public IpportErrorEventArgs(int errorCode, string description) { ErrorCode = errorCode; Description = description; }
    }

    public class Ipport : IDisposable
    {
        // ISO-8859-1: one byte is one char, so binary data survives a string round trip.
        internal static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        private readonly object _lock = new object();
        private readonly object _sendLock = new object();
        private readonly Dictionary<string, string> _config = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private Socket _socket;          // set while connecting or connected
        private volatile bool _connected;
        private volatile bool _acceptData = true;
        private volatile bool _disposed;

        public event EventHandler<IpportConnectedEventArgs> OnConnected;
        public event EventHandler<IpportConnectionStatusEventArgs> OnConnectionStatus;
        public event EventHandler<IpportDataInEventArgs> OnDataIn;
        public event EventHandler<IpportDisconnectedEventArgs> OnDisconnected;
        public event EventHandler<IpportErrorEventArgs> OnError;

        public string RemoteHost { get; set; } = "";
        public int RemotePort { get; set; }
        /// <summary>Seconds. Non-zero: Connect blocks and throws on failure. Zero: Connect returns at once and OnConnected reports the result.</summary>
        public int Timeout { get; set; }
        /// <summary>When not empty, OnDataIn is raised once per line with the EOL removed.</summary>
        public string EOL { get; set; } = "";
        public bool Linger { get; set; } = true;
        public bool KeepAlive { get; set; }

        /// <summary>While False, received data is held back (no OnDataIn) until AcceptData is True again.</summary>
        public bool AcceptData
        {
            get { return _acceptData; }
            set { _acceptData = value; }
        }

        public bool Connected
        {
            get { return _connected; }
            set
            {
                if (value && _socket == null) Connect(RemoteHost, RemotePort);
                if (!value) Disconnect();
            }
        }

        public byte[] DataToSendB
        {
            set { Send(value); }
        }

        /// <summary>"name=value" stores a setting and returns ""; "name" returns the stored value.</summary>
        public string Config(string setting)
        {
            int intEquals = setting.IndexOf('=');
            if (intEquals < 0) return _config.TryGetValue(setting.Trim(), out string strValue) ? strValue : "";
            _config[setting.Substring(0, intEquals).Trim()] = setting.Substring(intEquals + 1).Trim();
            return "";
        }

        public void Connect(string host, int port)
        {
            IPAddress address = ResolveHost(host);
            Socket socket = new Socket(address.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            socket.LingerState = new LingerOption(Linger, Linger ? 10 : 0);
            socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, KeepAlive);
            if (Timeout > 0) socket.SendTimeout = Timeout * 1000;
            lock (_lock)
            {
                if (_socket != null)
                {
                    socket.Close();
                    throw new InvalidOperationException("Already connected to " + RemoteHost + ":" + RemotePort);
                }
                RemoteHost = host;
                RemotePort = port;
                _socket = socket;
            }

            bool blnBlocking = Timeout > 0;
            if (blnBlocking)
            {
                try
                {
                    IAsyncResult result = socket.BeginConnect(address, port, null, null);
                    if (!result.AsyncWaitHandle.WaitOne(Timeout * 1000))
                        throw new TimeoutException("Timeout connecting to " + host + ":" + port);
                    socket.EndConnect(result);
                }
                catch
                {
                    Release(socket);
                    throw;
                }
                lock (_lock)
                {
                    if (_socket != socket) throw new InvalidOperationException("Disconnected while connecting");
                    _connected = true;
                }
            }

            Thread thread = new Thread(Run) { IsBackground = true, Name = "Ipport " + host + ":" + port };
            thread.Start(new object[] { socket, address, !blnBlocking });
        }

        public void Disconnect()
        {
            bool wasConnected = _connected;
            Socket socket = _socket;
            if (socket == null || !Release(socket)) return;
            if (wasConnected) Raise(OnDisconnected, new IpportDisconnectedEventArgs(0, "Disconnected"));
        }

        public void Send(byte[] data)
        {
            Socket socket = _socket;
            if (socket == null || !_connected) throw new InvalidOperationException("Not connected");
            lock (_sendLock)
            {
                int intSent = 0;
                while (intSent < data.Length)
                    intSent += socket.Send(data, intSent, data.Length - intSent, SocketFlags.None);
            }
        }

        public void SendLine(string text)
        {
            Send(Latin1.GetBytes(text + EOL));
        }

        public void Dispose()
        {
            _disposed = true;
            Socket socket = _socket;
            if (socket != null) Release(socket);
        }

        internal static IPAddress ResolveHost(string host)
        {
            if (IPAddress.TryParse(host, out IPAddress address)) return address;
            IPAddress[] addresses = Dns.GetHostAddresses(host);
            foreach (IPAddress candidate in addresses)
                if (candidate.AddressFamily == AddressFamily.InterNetwork) return candidate;
            return addresses[0];
        }

        // Closes the socket if it is still ours; False when Disconnect or the reader got there first.
        private bool Release(Socket socket)
        {
            lock (_lock)
            {
                if (_socket != socket) return false;
                _socket = null;
                _connected = false;
            }
            try { socket.Shutdown(SocketShutdown.Both); } catch { }
            socket.Close();
            return true;
        }

        private void Run(object state)
        {
            Socket socket = (Socket)((object[])state)[0];
            IPAddress address = (IPAddress)((object[])state)[1];
            if ((bool)((object[])state)[2])
            {
                // Timeout = 0: connect here and report the result through the events.
                try
                {
                    socket.Connect(address, RemotePort);
                }
                catch (Exception ex)
                {
                    if (!Release(socket)) return;
                    int intCode = ex is SocketException sex ? (int)sex.SocketErrorCode : -1;
                    Raise(OnConnectionStatus, new IpportConnectionStatusEventArgs(intCode, ex.Message));
                    Raise(OnConnected, new IpportConnectedEventArgs(intCode, ex.Message));
                    return;
                }
                lock (_lock)
                {
                    if (_socket != socket) return;
                    _connected = true;
                }
            }
            Raise(OnConnectionStatus, new IpportConnectionStatusEventArgs(0, "Connected to " + RemoteHost + ":" + RemotePort));
            Raise(OnConnected, new IpportConnectedEventArgs(0, "Connected to " + RemoteHost + ":" + RemotePort));

            byte[] buffer = new byte[8192];
            List<byte> pending = new List<byte>();
            int intStatus = 0;
            string strDescription = "Connection closed by remote host";
            try
            {
                while (true)
                {
                    int intCount = socket.Receive(buffer);
                    if (intCount == 0) break;
                    while (!_acceptData)
                    {
                        if (_socket != socket) return;
                        Thread.Sleep(50);
                    }
                    byte[] data = new byte[intCount];
                    Array.Copy(buffer, data, intCount);
                    Deliver(data, pending);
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

            if (!Release(socket)) return; // closed locally; Disconnect raised OnDisconnected
            if (pending.Count > 0) Raise(OnDataIn, new IpportDataInEventArgs(pending.ToArray()));
            Raise(OnDisconnected, new IpportDisconnectedEventArgs(intStatus, strDescription));
        }

        private void Deliver(byte[] data, List<byte> pending)
        {
            string strEOL = EOL;
            if (string.IsNullOrEmpty(strEOL))
            {
                Raise(OnDataIn, new IpportDataInEventArgs(data));
                return;
            }
            byte[] eol = Latin1.GetBytes(strEOL);
            pending.AddRange(data);
            int intStart = 0;
            for (int intIndex = 0; intIndex + eol.Length <= pending.Count; intIndex++)
            {
                int intMatch = 0;
                while (intMatch < eol.Length && pending[intIndex + intMatch] == eol[intMatch]) intMatch++;
                if (intMatch < eol.Length) continue;
                Raise(OnDataIn, new IpportDataInEventArgs(pending.GetRange(intStart, intIndex - intStart).ToArray()));
                intStart = intIndex + eol.Length;
                intIndex = intStart - 1;
            }
            pending.RemoveRange(0, intStart);
        }

        // A handler's exception is reported through OnError instead of ending the reader thread.
        private void Raise<T>(EventHandler<T> handler, T e) where T : EventArgs
        {
            if (_disposed || handler == null) return;
            try
            {
                handler(this, e);
            }
            catch (Exception ex)
            {
                if (!(e is IpportErrorEventArgs)) Raise(OnError, new IpportErrorEventArgs(-1, ex.Message));
            }
        }
    }
}
