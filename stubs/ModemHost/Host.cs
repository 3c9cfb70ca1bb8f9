// Stand-in for the HF modem host program and the radio behind it, written for this project.
// The command port takes CR-ended command lines and answers each with its status lines, then CMD (a
// refused command gets a FAULT line first). The data port carries the bytes of the radio link. A
// call (TARGETCALLSIGN, INITIATECALL) is a TCP connection to the relay the called station runs: once
// it is up, CONNECTED is reported, and the called station's side logs in at that relay as a radio
// gateway does ("CALL-X" for the caller, then "password gateway frequency mode"); from then on the
// link carries the bytes both ways. DISCONNECTED is reported when a call fails or the link ends.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace ModemHost
{
    internal class Host
    {
        private static readonly Encoding objLatin1 = Encoding.GetEncoding(28591);

        private readonly TcpListener objCommandListener;
        private readonly TcpListener objDataListener;
        private readonly Dictionary<string, IPEndPoint> dicTargets;
        private readonly string strPassword;
        private readonly string strBusy;
        private readonly object objLock = new object();
        private readonly object objReplyLock = new object();
        private NetworkStream objCommandStream;
        private NetworkStream objDataStream;
        private TcpClient objLink;
        private bool blnLoggedIn;
        private long lngReceived;
        private long lngSent;
        private string strMyCallsign = "";
        private string strTargetCallsign = "";
        private string strFrequency = "";
        private string strProtocol = "PAC2";

        public Host(IPAddress objAddress, int intCommandPort, Dictionary<string, IPEndPoint> dicTargetList, string strGatewayPassword, string strBusyChannels)
        {
            objCommandListener = new TcpListener(objAddress, intCommandPort);
            objDataListener = new TcpListener(objAddress, intCommandPort + 1);
            dicTargets = dicTargetList;
            strPassword = strGatewayPassword;
            strBusy = ("," + strBusyChannels.Replace(" ", "") + ",").ToUpperInvariant();
        }

        public void Start()
        {
            objCommandListener.Start();
            objDataListener.Start();
            Console.WriteLine("Listening on " + objCommandListener.LocalEndpoint + " (commands) and " + objDataListener.LocalEndpoint + " (data)");
        }

        // One command connection at a time; the data port is served on its own thread.
        public void Serve()
        {
            new Thread(ServeData) { IsBackground = true }.Start();
            while (true)
            {
                using (TcpClient objClient = objCommandListener.AcceptTcpClient())
                {
                    objCommandStream = objClient.GetStream();
                    StringBuilder sbdLine = new StringBuilder();
                    int intByte;
                    while ((intByte = ReadByte(objCommandStream)) >= 0)
                    {
                        if (intByte == 13)
                        {
                            if (sbdLine.ToString().Trim() != "") Command(sbdLine.ToString().Trim());
                            sbdLine.Length = 0;
                        }
                        else if (intByte != 10) sbdLine.Append((char)intByte);
                    }
                    objCommandStream = null;
                }
            }
        }

        private void ServeData()
        {
            while (true)
            {
                TcpClient objClient = objDataListener.AcceptTcpClient();
                NetworkStream objStream = objClient.GetStream();
                objDataStream = objStream;
                byte[] bytBuffer = new byte[8192];
                int intCount;
                while ((intCount = Read(objStream, bytBuffer)) > 0)
                {
                    TcpClient objCurrent = objLink;
                    if (objCurrent == null || !blnLoggedIn) continue;
                    if (Write(objCurrent.GetStream(), bytBuffer, intCount)) Reply("BUFFERS " + lngReceived + ",0," + (lngSent += intCount));
                }
                objClient.Close();
            }
        }

        private void Command(string strLine)
        {
            string[] strWords = strLine.Split(new[] { ' ' }, 2);
            string strArgument = strWords.Length > 1 ? strWords[1].Trim() : "";
            switch (strWords[0].ToUpperInvariant())
            {
                case "READY":
                    Reply("READY TRUE");
                    break;
                case "SCANSTOP":
                    Reply("CMD");
                    if (strArgument.ToUpperInvariant() == "TRUE") Reply("SCANSTOPPED TRUE");
                    return;
                case "MYCALLSIGN":
                    strMyCallsign = strArgument;
                    break;
                case "TARGETCALLSIGN":
                    strTargetCallsign = strArgument;
                    break;
                case "CHANNEL":
                    strFrequency = strArgument.Split(',')[0].Trim();
                    break;
                case "PROTOCOL":
                    strProtocol = strArgument.ToUpperInvariant();
                    break;
                case "BUSY":
                    Reply("BUSY " + (strBusy == ",ALL," || strBusy.Contains("," + strFrequency + ",") ? "TRUE" : "FALSE"));
                    break;
                case "INITIATECALL":
                    Reply("CMD");
                    string strCallsign = strTargetCallsign;
                    new Thread(() => Call(strCallsign)) { IsBackground = true }.Start();
                    return;
                case "DISCONNECT":
                    Reply("CMD");
                    if (!EndLink(objLink)) Reply("DISCONNECTED");
                    return;
                case "QUIET":
                case "SCAN":
                case "ENABLEBUSY":
                case "FLAGCALLSIGN":
                case "CLOSE":
                    break;
                default:
                    Reply("FAULT COMMAND NOT RECOGNIZED: " + strLine);
                    break;
            }
            Reply("CMD");
        }

        // The radio link: a connection to the called station's relay, logged in there by that
        // station's gateway, then carried both ways until either side ends it.
        private void Call(string strCallsign)
        {
            TcpClient objClient = new TcpClient();
            try
            {
                if (!dicTargets.TryGetValue(strCallsign, out IPEndPoint objTarget)) throw new IOException("no station " + strCallsign + " in the targets");
                objClient.Connect(objTarget);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Call to " + strCallsign + " failed: " + ex.Message);
                objClient.Close();
                Reply("DISCONNECTED");
                return;
            }
            lock (objLock)
            {
                objLink = objClient;
                blnLoggedIn = false;
                lngReceived = 0;
                lngSent = 0;
            }
            Reply("CONNECTED " + strCallsign);

            NetworkStream objStream = objClient.GetStream();
            StringBuilder sbdLine = new StringBuilder();
            byte[] bytBuffer = new byte[8192];
            int intCount;
            while ((intCount = Read(objStream, bytBuffer)) > 0)
            {
                int intStart = 0;
                while (!blnLoggedIn && intStart < intCount)
                {
                    char chrNext = (char)bytBuffer[intStart++];
                    if (chrNext != '\r' && chrNext != '\n') sbdLine.Append(chrNext);
                    string strPrompt = sbdLine.ToString().Trim().ToUpperInvariant();
                    if (strPrompt == "CALLSIGN :")
                    {
                        Write(objStream, objLatin1.GetBytes(strMyCallsign + "-X\r"), -1);
                        sbdLine.Length = 0;
                    }
                    else if (strPrompt == "PASSWORD :")
                    {
                        Write(objStream, objLatin1.GetBytes(strPassword + " " + strCallsign + " " + strFrequency + " " + ModeIndicator() + "\r"), -1);
                        blnLoggedIn = true;
                    }
                    else if (chrNext == '\r') sbdLine.Length = 0;
                }
                NetworkStream objData = objDataStream;
                if (intStart < intCount && objData != null && Write(objData, bytBuffer, intCount - intStart, intStart))
                    Reply("BUFFERS " + (lngReceived += intCount - intStart) + ",0," + lngSent);
            }
            EndLink(objClient);
        }

        // True when this call ended the link (and reported it).
        private bool EndLink(TcpClient objClient)
        {
            lock (objLock)
            {
                if (objClient == null || objLink != objClient) return false;
                objLink = null;
                blnLoggedIn = false;
            }
            objClient.Close();
            Console.WriteLine("Link to " + strTargetCallsign + " ended");
            Reply("DISCONNECTED");
            return true;
        }

        // The mode number a gateway gives with its login: Pactor 2, 3, 4 or VARA HF.
        private string ModeIndicator()
        {
            switch (strProtocol)
            {
                case "PAC3": return "13";
                case "PAC4": return "17";
                case "VARA": return "50";
                default: return "12";
            }
        }

        private void Reply(string strLine)
        {
            NetworkStream objStream = objCommandStream;
            lock (objReplyLock)
            {
                if (objStream != null) Write(objStream, objLatin1.GetBytes(strLine + "\r"), -1);
            }
        }

        private static int ReadByte(NetworkStream objStream)
        {
            try { return objStream.ReadByte(); } catch (IOException) { return -1; } catch (ObjectDisposedException) { return -1; }
        }

        private static int Read(NetworkStream objStream, byte[] bytBuffer)
        {
            try { return objStream.Read(bytBuffer, 0, bytBuffer.Length); } catch (IOException) { return 0; } catch (ObjectDisposedException) { return 0; }
        }

        private static bool Write(NetworkStream objStream, byte[] bytData, int intCount, int intOffset = 0)
        {
            try
            {
                objStream.Write(bytData, intOffset, intCount < 0 ? bytData.Length : intCount);
                return true;
            }
            catch (IOException) { return false; }
            catch (ObjectDisposedException) { return false; }
        }
    }
}
