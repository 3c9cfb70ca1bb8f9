// Replacement for the WinlinkInterop library, written for this project: the connections, internet
// checks, HTTP requests and settings the relay program uses. Server connections go to the host and
// port of the WINLINK_SERVER setting (see WinlinkInterop.cs), never to an address in the code.
using System;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Threading;
using nsoftware.IPWorks;

namespace WinlinkInterop
{
    public partial class WinlinkInterop
    {
        private string strCallsign = "";
        private string strLogsFolder = "";
        private int intTimeoutSeconds = 30;
        private bool blnEnableInternet = true;
        private string strCMSConnectFail = "";
        private string strCMSServiceOffline = "";

        // State of the last reachability check of the configured server.
        private readonly object objCheckLock = new object();
        private bool blnChecked;
        private bool blnLastCheckGood;
        private DateTime dttLastCheck = DateTime.MinValue;
        private string strLastFailedSite = "";
        private int intMonitorSeconds = 60;
        private Timer tmrMonitor;

        #region Settings
        public void SetCallsign(string strCallsign)
        {
            this.strCallsign = strCallsign ?? "";
        }

        // Nothing to set: host names are resolved by the system resolver.
        public void SetDNSServer(string strServer)
        {
        }

        // Connect, check and HTTP timeout in seconds (at least 1).
        public void SetTimeoutSeconds(int intSeconds)
        {
            intTimeoutSeconds = Math.Max(1, intSeconds);
        }

        // Folder of the interop log (connection failures, logged internet tests).
        public void SetLogsFolder(string strFolder)
        {
            strLogsFolder = strFolder ?? "";
        }

        // While False, no internet check passes, no server connection is made and the service calls fail.
        public void SetEnableInternet(bool blnEnable)
        {
            lock (objCheckLock)
            {
                blnEnableInternet = blnEnable;
                blnLastCheckGood &= blnEnable;
                dttLastCheck = DateTime.MinValue;
            }
        }

        // Nothing to set: there is one server, the one of the WINLINK_SERVER setting.
        public void UseTestCMS(bool blnTest)
        {
        }

        // A test setting: while not empty, every ConnectToServer fails.
        public void SetCMSConnectFail(string strValue)
        {
            strCMSConnectFail = strValue ?? "";
        }

        // A test setting: while not empty, every service call (store) fails with an error.
        public void SetCMSServiceOffline(string strValue)
        {
            strCMSServiceOffline = strValue ?? "";
        }

        // "" when a service call may go ahead, otherwise the reason it fails.
        private string ServiceCheck()
        {
            if (!blnEnableInternet)
                return "Internet access is disabled";
            if (strCMSServiceOffline != "")
                return "CMS service is offline (" + strCMSServiceOffline + ")";
            return "";
        }

        private void Log(string strText)
        {
            try
            {
                if (strLogsFolder != "")
                    File.AppendAllText(Path.Combine(strLogsFolder, "WinlinkInterop " + DateTime.UtcNow.ToString("yyyyMMdd") + ".log"),
                        DateTime.UtcNow.ToString("yyyy/MM/dd HH:mm:ss") + " " + strText + Environment.NewLine);
            }
            catch
            {
            }
        }
        #endregion

        #region Server connections
        // Connects to the server of the WINLINK_SERVER setting (strServer when not empty), on its
        // port or intPort when the setting names none; over TLS when blnSSL (the server's certificate
        // is accepted). Tries up to intRetries times within the timeout; Nothing on failure.
        public Enumerations.CMSconnection ConnectToServer(string strServer = "", int intPort = 8773, bool blnSSL = false, int intRetries = 1)
        {
            string strHost = string.IsNullOrEmpty(strServer) ? ServerHost() : strServer;
            int intServerPort = ServerPort(intPort);
            if (!blnEnableInternet || strCMSConnectFail != "")
            {
                Log("ConnectToServer " + strHost + ":" + intServerPort + " not tried: " + (blnEnableInternet ? "connect fail set" : "internet disabled"));
                return null;
            }
            DateTime dttLimit = DateTime.UtcNow.AddSeconds(intTimeoutSeconds);
            for (int intTry = 1; ; intTry++)
            {
                int intSeconds = Math.Max(1, (int)Math.Ceiling((dttLimit - DateTime.UtcNow).TotalSeconds));
                try
                {
                    Enumerations.CMSconnection objConnection = new Enumerations.CMSconnection { blnSSL = blnSSL, strCMSCity = strHost };
                    if (blnSSL)
                    {
                        objConnection.objTcpClient = OpenTcpClient(strHost, intServerPort, intSeconds);
                        SslStream objStream = new SslStream(objConnection.objTcpClient.GetStream(), false, (s, c, ch, e) => true);
                        objConnection.objTcpClient.ReceiveTimeout = intSeconds * 1000;
                        try
                        {
                            objStream.AuthenticateAsClient(strHost);
                        }
                        catch
                        {
                            objConnection.objTcpClient.Close();
                            throw;
                        }
                        objConnection.objTcpClient.ReceiveTimeout = 0;
                        objConnection.objSSL = objStream;
                    }
                    else
                    {
                        // AcceptData stays False until the caller has attached its handlers.
                        Ipport objPort = new Ipport { AcceptData = false, Timeout = intSeconds };
                        objPort.Connect(strHost, intServerPort);
                        objConnection.objIPPort = objPort;
                    }
                    return objConnection;
                }
                catch (Exception ex)
                {
                    Log("ConnectToServer " + strHost + ":" + intServerPort + " try " + intTry + ": " + ex.Message);
                    if (intTry >= intRetries || DateTime.UtcNow.AddMilliseconds(500) >= dttLimit)
                        return null;
                    Thread.Sleep(500);
                }
            }
        }

        // A blocking connect to the address the operator gave; the connected Ipport, or Nothing.
        public Ipport ConnectToIP(string strAddress, int intPort, int intSeconds)
        {
            Ipport objPort = new Ipport { Timeout = Math.Max(1, intSeconds) };
            try
            {
                objPort.Connect(strAddress, intPort);
                return objPort;
            }
            catch (Exception ex)
            {
                Log("ConnectToIP " + strAddress + ":" + intPort + ": " + ex.Message);
                objPort.Dispose();
                return null;
            }
        }

        private static TcpClient OpenTcpClient(string strHost, int intPort, int intSeconds)
        {
            TcpClient objClient = new TcpClient();
            try
            {
                IAsyncResult objResult = objClient.BeginConnect(strHost, intPort, null, null);
                if (!objResult.AsyncWaitHandle.WaitOne(intSeconds * 1000))
                    throw new TimeoutException("Timeout connecting to " + strHost + ":" + intPort);
                objClient.EndConnect(objResult);
                return objClient;
            }
            catch
            {
                objClient.Close();
                throw;
            }
        }
        #endregion

        #region Internet checks
        // A real check: can a TCP connection to the configured server be opened? Updates the state.
        private bool CheckServer()
        {
            string strSite = ServerHost() + ":" + ServerPort(8773);
            bool blnGood = false;
            if (blnEnableInternet)
            {
                try
                {
                    OpenTcpClient(ServerHost(), ServerPort(8773), Math.Min(intTimeoutSeconds, 15)).Close();
                    blnGood = true;
                }
                catch
                {
                }
            }
            lock (objCheckLock)
            {
                blnChecked = true;
                blnLastCheckGood = blnGood;
                dttLastCheck = DateTime.UtcNow;
                strLastFailedSite = blnGood ? "" : strSite;
            }
            return blnGood;
        }

        // Always checks anew.
        public bool TestInternet(string strCaller, bool blnLog)
        {
            bool blnGood = CheckServer();
            if (blnLog)
                Log("TestInternet (" + strCaller + "): " + (blnGood ? "server reachable" : "server not reachable: " + strLastFailedSite));
            return blnGood;
        }

        // The last known state; checks when there is none.
        public bool CheckInternetKnownStatus(string strCaller)
        {
            lock (objCheckLock)
            {
                if (blnChecked)
                    return blnLastCheckGood;
            }
            return CheckServer();
        }

        // True once a check has finished.
        public bool MonitoringCompleted(string strCaller)
        {
            lock (objCheckLock)
                return blnChecked;
        }

        // The server ("host:port") the last check failed to reach, or "" after a good check.
        public string LastFailedInternetSite()
        {
            lock (objCheckLock)
                return strLastFailedSite;
        }

        // The next HaveInternetConnection checks anew; a running monitor checks at once.
        public void ClearInternetCheckTime()
        {
            lock (objCheckLock)
            {
                dttLastCheck = DateTime.MinValue;
                if (tmrMonitor != null)
                    tmrMonitor.Change(0, intMonitorSeconds * 1000);
            }
        }

        // Checks now and every intSeconds on a timer thread.
        public void StartMonitoring(int intSeconds)
        {
            lock (objCheckLock)
            {
                intMonitorSeconds = Math.Max(1, intSeconds);
                if (tmrMonitor == null)
                    tmrMonitor = new Timer(s => CheckServer(), null, 0, intMonitorSeconds * 1000);
                else
                    tmrMonitor.Change(0, intMonitorSeconds * 1000);
            }
        }

        // Stops the monitor.
        public void Close()
        {
            lock (objCheckLock)
            {
                if (tmrMonitor != null)
                    tmrMonitor.Dispose();
                tmrMonitor = null;
            }
        }
        #endregion

        // A real HTTP GET of strUrl: the response text, or "*" followed by the error.
        public string HttpClientRequest(string strUrl)
        {
            try
            {
                HttpWebRequest objRequest = (HttpWebRequest)WebRequest.Create(strUrl);
                objRequest.Method = "GET";
                objRequest.Timeout = intTimeoutSeconds * 1000;
                objRequest.ReadWriteTimeout = intTimeoutSeconds * 1000;
                using (HttpWebResponse objResponse = (HttpWebResponse)objRequest.GetResponse())
                using (StreamReader objReader = new StreamReader(objResponse.GetResponseStream(), true))
                    return objReader.ReadToEnd();
            }
            catch (Exception ex)
            {
                Log("HttpClientRequest " + strUrl + ": " + ex.Message);
                return "*" + ex.Message;
            }
        }
    }
}
