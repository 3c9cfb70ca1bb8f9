// Replacement for parts of WinlinkInterop.Enumerations, written for this project: the server
// connection that ConnectToServer returns, the latitude/longitude pair and the packet mode codes.
using System.Net.Security;
using System.Net.Sockets;
using nsoftware.IPWorks;

namespace WinlinkInterop
{
    public partial class Enumerations
    {
        // One connection to the message server. Plain: objIPPort is connected with AcceptData False,
        // so nothing is delivered before the caller sets AcceptData True. TLS: objSSL is read and
        // written by the caller, objTcpClient stays set until Close.
        public class CMSconnection
        {
            public bool blnSSL;
            public Ipport objIPPort;
            public SslStream objSSL;
            public TcpClient objTcpClient;
            public string strCMSCity = "";

            public void Close()
            {
                Ipport objPort = objIPPort;
                SslStream objStream = objSSL;
                TcpClient objClient = objTcpClient;
                objTcpClient = null;
                objSSL = null;
                try { if (objPort != null && objPort.Connected) objPort.Disconnect(); } catch { }
                try { if (objStream != null) objStream.Close(); } catch { }
                try { if (objClient != null) objClient.Close(); } catch { }
            }
        }

        public struct LatitudeLongitude
        {
            public bool blnValid;
            public double dblLatitude;
            public double dblLongitude;

            public LatitudeLongitude(bool blnValid)
            {
                this.blnValid = blnValid;
                dblLatitude = 0;
                dblLongitude = 0;
            }
        }

        // Packet modes 0-5 (see WinlinkInterop.ModeToBaud).
        public enum WL2KOperatingMode
        {
            Mode1200 = 0,
            Mode2400 = 1,
            Mode4800 = 2,
            Mode9600 = 3,
            Mode19200 = 4,
            Mode38400 = 5,
        }
    }
}
