// Replacement for the M2Mqtt client library (uPLibrary.Networking.M2Mqtt), written for this project:
// a small MQTT 3.1.1 client over TCP (after the OASIS MQTT 3.1.1 standard) with only the members
// that MQTT.vb calls. QoS 0 and 1 are supported; the session is always a clean session.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using uPLibrary.Networking.M2Mqtt.Messages;

namespace uPLibrary.Networking.M2Mqtt
{
    public class MqttClient
    {
        public const int MQTT_BROKER_DEFAULT_PORT = 1883;

        private const ushort KeepAliveSeconds = 60;
        private const int ConnAckTimeoutMs = 30000;

        // Control packet types (upper four bits of the fixed header, with the flags MQTT 3.1.1 requires).
        private const byte CONNECT = 0x10;
        private const byte CONNACK = 0x20;
        private const byte PUBLISH = 0x30;
        private const byte PUBACK = 0x40;
        private const byte SUBSCRIBE = 0x82;
        private const byte SUBACK = 0x90;
        private const byte UNSUBSCRIBE = 0xA2;
        private const byte UNSUBACK = 0xB0;
        private const byte PINGREQ = 0xC0;
        private const byte PINGRESP = 0xD0;
        private const byte DISCONNECT = 0xE0;

        public delegate void MqttMsgPublishEventHandler(object sender, MqttMsgPublishEventArgs e);
        public delegate void MqttMsgSubscribedEventHandler(object sender, MqttMsgSubscribedEventArgs e);
        public delegate void MqttMsgUnsubscribedEventHandler(object sender, MqttMsgUnsubscribedEventArgs e);
        public delegate void MqttMsgPublishedEventHandler(object sender, MqttMsgPublishedEventArgs e);

        /// <summary>Raised on the reader thread for every PUBLISH received from the broker.</summary>
        public event MqttMsgPublishEventHandler MqttMsgPublishReceived;
        /// <summary>Raised on the reader thread when SUBACK arrives.</summary>
        public event MqttMsgSubscribedEventHandler MqttMsgSubscribed;
        /// <summary>Raised on the reader thread when UNSUBACK arrives.</summary>
        public event MqttMsgUnsubscribedEventHandler MqttMsgUnsubscribed;
        /// <summary>Raised after a QoS 0 message is sent, or on the reader thread when PUBACK arrives for QoS 1.</summary>
        public event MqttMsgPublishedEventHandler MqttMsgPublished;

        private readonly string _brokerHostName;
        private readonly int _brokerPort;
        private readonly object _stateLock = new object();
        private readonly object _writeLock = new object();
        private readonly HashSet<ushort> _pendingPublishes = new HashSet<ushort>();
        private TcpClient _tcpClient;
        private NetworkStream _stream;
        private Thread _readerThread;
        private ManualResetEvent _stopEvent;
        private volatile bool _connected;
        private int _lastMessageId;
        private int _lastSendTicks;
        private int _lastReceiveTicks;

        public MqttClient(string brokerHostName) : this(brokerHostName, MQTT_BROKER_DEFAULT_PORT)
        {
        }

        public MqttClient(string brokerHostName, int brokerPort)
        {
            _brokerHostName = brokerHostName;
            _brokerPort = brokerPort;
        }

        /// <summary>
        /// True from an accepted CONNECT until Disconnect, a failed write, the broker closing the socket
        /// or the broker staying silent past one and a half keep-alive periods.
        /// </summary>
        public bool IsConnected
        {
            get { return _connected; }
        }

        /// <summary>
        /// Opens the TCP connection, sends CONNECT (clean session, 60 s keep-alive) and waits for CONNACK.
        /// Returns the CONNACK return code (0 = accepted); on any other code the socket is closed again.
        /// A socket failure or a missing CONNACK throws.
        /// </summary>
        public byte Connect(string clientId, string username, string password)
        {
            if (_connected)
                throw new InvalidOperationException("The client is already connected");

            TcpClient tcpClient = new TcpClient();
            try
            {
                tcpClient.Connect(_brokerHostName, _brokerPort);
                NetworkStream stream = tcpClient.GetStream();

                byte flags = 0x02; // clean session
                if (username != null)
                {
                    flags |= 0x80;
                    if (password != null)
                        flags |= 0x40;
                }
                MemoryStream body = new MemoryStream();
                WriteString(body, "MQTT");
                body.WriteByte(0x04); // protocol level 3.1.1
                body.WriteByte(flags);
                body.WriteByte(KeepAliveSeconds >> 8);
                body.WriteByte(KeepAliveSeconds & 0xFF);
                WriteString(body, clientId ?? "");
                if ((flags & 0x80) != 0)
                    WriteString(body, username);
                if ((flags & 0x40) != 0)
                    WriteString(body, password);
                WritePacket(stream, CONNECT, body.ToArray());

                stream.ReadTimeout = ConnAckTimeoutMs;
                byte header;
                byte[] connAck = ReadPacket(stream, out header);
                if (header != CONNACK || connAck.Length != 2)
                    throw new IOException("The broker did not answer CONNECT with CONNACK");
                byte returnCode = connAck[1];
                if (returnCode != 0)
                {
                    tcpClient.Close();
                    return returnCode;
                }
                stream.ReadTimeout = Timeout.Infinite;

                lock (_stateLock)
                {
                    _tcpClient = tcpClient;
                    _stream = stream;
                    _stopEvent = new ManualResetEvent(false);
                    _pendingPublishes.Clear();
                    _lastSendTicks = _lastReceiveTicks = Environment.TickCount;
                    _connected = true;
                }
                _readerThread = new Thread(ReadLoop) { IsBackground = true, Name = "MqttClient reader" };
                _readerThread.Start(stream);
                new Thread(KeepAliveLoop) { IsBackground = true, Name = "MqttClient keep-alive" }.Start(_stopEvent);
                return returnCode;
            }
            catch
            {
                tcpClient.Close();
                throw;
            }
        }

        /// <summary>
        /// Sends SUBSCRIBE with one QoS (0 or 1) per topic and returns its message id. MqttMsgSubscribed
        /// reports the SUBACK.
        /// </summary>
        public ushort Subscribe(string[] topics, byte[] qosLevels)
        {
            if (topics == null || qosLevels == null || topics.Length == 0 || topics.Length != qosLevels.Length)
                throw new ArgumentException("Subscribe needs one QoS level for each topic");

            ushort messageId = NextMessageId();
            MemoryStream body = new MemoryStream();
            WriteUShort(body, messageId);
            for (int i = 0; i < topics.Length; i++)
            {
                CheckQos(qosLevels[i]);
                WriteString(body, topics[i]);
                body.WriteByte(qosLevels[i]);
            }
            Send(SUBSCRIBE, body.ToArray());
            return messageId;
        }

        /// <summary>
        /// Sends UNSUBSCRIBE for the topics and returns its message id. MqttMsgUnsubscribed reports the UNSUBACK.
        /// </summary>
        public ushort Unsubscribe(string[] topics)
        {
            if (topics == null || topics.Length == 0)
                throw new ArgumentException("Unsubscribe needs at least one topic");

            ushort messageId = NextMessageId();
            MemoryStream body = new MemoryStream();
            WriteUShort(body, messageId);
            foreach (string topic in topics)
                WriteString(body, topic);
            Send(UNSUBSCRIBE, body.ToArray());
            return messageId;
        }

        /// <summary>
        /// Sends PUBLISH at QoS 0 or 1 and returns the message id; for QoS 1 MqttMsgPublished is raised when
        /// the broker's PUBACK arrives.
        /// </summary>
        public ushort Publish(string topic, byte[] message, byte qosLevel, bool retain)
        {
            if (string.IsNullOrEmpty(topic))
                throw new ArgumentException("Publish needs a topic");
            CheckQos(qosLevel);

            ushort messageId = NextMessageId();
            MemoryStream body = new MemoryStream();
            WriteString(body, topic);
            if (qosLevel > 0)
            {
                WriteUShort(body, messageId);
                lock (_pendingPublishes)
                    _pendingPublishes.Add(messageId);
            }
            if (message != null)
                body.Write(message, 0, message.Length);
            Send((byte)(PUBLISH | (qosLevel << 1) | (retain ? 0x01 : 0x00)), body.ToArray());

            if (qosLevel == 0)
                MqttMsgPublished?.Invoke(this, new MqttMsgPublishedEventArgs(messageId, true));
            return messageId;
        }

        /// <summary>
        /// Sends DISCONNECT and closes the connection.
        /// </summary>
        public void Disconnect()
        {
            if (_connected)
            {
                try
                {
                    Send(DISCONNECT, new byte[0]);
                }
                catch (Exception)
                {
                    // The connection is being closed anyway.
                }
            }
            CloseConnection();
            Thread readerThread = _readerThread;
            if (readerThread != null && readerThread != Thread.CurrentThread)
                readerThread.Join(5000);
        }

        private void CloseConnection()
        {
            lock (_stateLock)
            {
                _connected = false;
                if (_tcpClient == null)
                    return;
                _stopEvent.Set();
                _tcpClient.Close();
                _tcpClient = null;
                _stream = null;
            }
        }

        /// <summary>
        /// Reads packets until the socket closes. Any exception here (socket closed, broker gone, a packet
        /// this client does not expect) ends the connection.
        /// </summary>
        private void ReadLoop(object state)
        {
            NetworkStream stream = (NetworkStream)state;
            try
            {
                while (true)
                {
                    byte header;
                    byte[] body = ReadPacket(stream, out header);
                    _lastReceiveTicks = Environment.TickCount;
                    switch (header & 0xF0)
                    {
                        case PUBLISH:
                            ReceivePublish(header, body);
                            break;
                        case PUBACK:
                            ushort publishedId = ReadUShort(body, 0);
                            bool pending;
                            lock (_pendingPublishes)
                                pending = _pendingPublishes.Remove(publishedId);
                            if (pending)
                                MqttMsgPublished?.Invoke(this, new MqttMsgPublishedEventArgs(publishedId, true));
                            break;
                        case SUBACK:
                            byte[] granted = new byte[body.Length - 2];
                            Array.Copy(body, 2, granted, 0, granted.Length);
                            MqttMsgSubscribed?.Invoke(this, new MqttMsgSubscribedEventArgs(ReadUShort(body, 0), granted));
                            break;
                        case UNSUBACK:
                            MqttMsgUnsubscribed?.Invoke(this, new MqttMsgUnsubscribedEventArgs(ReadUShort(body, 0)));
                            break;
                        case PINGRESP:
                            break;
                        default:
                            throw new IOException("Unexpected MQTT packet type 0x" + header.ToString("X2"));
                    }
                }
            }
            catch (Exception)
            {
                // Falls through to close the connection.
            }
            CloseConnection();
        }

        private void ReceivePublish(byte header, byte[] body)
        {
            int qosLevel = (header >> 1) & 0x03;
            if (qosLevel > 1)
                throw new IOException("QoS " + qosLevel + " PUBLISH received, but only QoS 0 and 1 are subscribed");

            int topicLength = ReadUShort(body, 0);
            string topic = Encoding.UTF8.GetString(body, 2, topicLength);
            int position = 2 + topicLength;
            if (qosLevel == 1)
            {
                ushort messageId = ReadUShort(body, position);
                position += 2;
                Send(PUBACK, new byte[] { (byte)(messageId >> 8), (byte)(messageId & 0xFF) });
            }
            byte[] message = new byte[body.Length - position];
            Array.Copy(body, position, message, 0, message.Length);
            MqttMsgPublishReceived?.Invoke(this, new MqttMsgPublishEventArgs(topic, message, (header & 0x08) != 0, (byte)qosLevel, (header & 0x01) != 0));
        }

        /// <summary>
        /// Sends PINGREQ when nothing was sent for a keep-alive period, and drops the connection when nothing
        /// was received for one and a half periods (the broker would answer PINGREQ with PINGRESP).
        /// </summary>
        private void KeepAliveLoop(object state)
        {
            ManualResetEvent stopEvent = (ManualResetEvent)state;
            while (!stopEvent.WaitOne(1000))
            {
                int now = Environment.TickCount;
                if (unchecked(now - _lastReceiveTicks) > KeepAliveSeconds * 1500)
                {
                    CloseConnection();
                    return;
                }
                if (unchecked(now - _lastSendTicks) >= KeepAliveSeconds * 1000)
                {
                    try
                    {
                        Send(PINGREQ, new byte[0]);
                    }
                    catch (Exception)
                    {
                        return;
                    }
                }
            }
        }

        private void Send(byte header, byte[] body)
        {
            NetworkStream stream = _stream;
            if (!_connected || stream == null)
                throw new InvalidOperationException("Not connected to the MQTT broker");
            try
            {
                lock (_writeLock)
                    WritePacket(stream, header, body);
                _lastSendTicks = Environment.TickCount;
            }
            catch (Exception)
            {
                CloseConnection();
                throw;
            }
        }

        private static void WritePacket(Stream stream, byte header, byte[] body)
        {
            MemoryStream packet = new MemoryStream(body.Length + 5);
            packet.WriteByte(header);
            int remaining = body.Length;
            do
            {
                byte digit = (byte)(remaining % 128);
                remaining /= 128;
                if (remaining > 0)
                    digit |= 0x80;
                packet.WriteByte(digit);
            } while (remaining > 0);
            packet.Write(body, 0, body.Length);
            stream.Write(packet.GetBuffer(), 0, (int)packet.Length);
            stream.Flush();
        }

        private static byte[] ReadPacket(Stream stream, out byte header)
        {
            header = ReadByte(stream);
            int length = 0;
            int multiplier = 1;
            for (int i = 0; ; i++)
            {
                if (i == 4)
                    throw new IOException("Malformed MQTT remaining length");
                byte digit = ReadByte(stream);
                length += (digit & 0x7F) * multiplier;
                multiplier *= 128;
                if ((digit & 0x80) == 0)
                    break;
            }
            byte[] body = new byte[length];
            int offset = 0;
            while (offset < length)
            {
                int count = stream.Read(body, offset, length - offset);
                if (count <= 0)
                    throw new EndOfStreamException("The broker closed the connection");
                offset += count;
            }
            return body;
        }

        private static byte ReadByte(Stream stream)
        {
            int value = stream.ReadByte();
            if (value < 0)
                throw new EndOfStreamException("The broker closed the connection");
            return (byte)value;
        }

        private static ushort ReadUShort(byte[] buffer, int offset)
        {
            return (ushort)((buffer[offset] << 8) | buffer[offset + 1]);
        }

        private static void WriteUShort(Stream stream, ushort value)
        {
            stream.WriteByte((byte)(value >> 8));
            stream.WriteByte((byte)(value & 0xFF));
        }

        private static void WriteString(Stream stream, string value)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(value);
            if (bytes.Length > ushort.MaxValue)
                throw new ArgumentException("MQTT string longer than 65535 bytes");
            WriteUShort(stream, (ushort)bytes.Length);
            stream.Write(bytes, 0, bytes.Length);
        }

        private static void CheckQos(byte qosLevel)
        {
            if (qosLevel > 1)
                throw new ArgumentException("Only QoS 0 and 1 are supported");
        }

        /// <summary>
        /// Message ids run 1..65535 and wrap; 0 is not a valid id.
        /// </summary>
        private ushort NextMessageId()
        {
            uint next = (uint)Interlocked.Increment(ref _lastMessageId);
            return (ushort)((next - 1) % 65535 + 1);
        }
    }
}
