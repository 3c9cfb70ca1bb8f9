// Replacement for the SyslogLib library, written for this project: sends one message as an RFC 3164
// syslog packet over UDP to the host and port named by the environment variable SYSLOG_SERVER
// ("host[:port]", default 127.0.0.1:514).
using System;
using System.Globalization;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Text;

namespace SyslogLib
{
    // RFC 3164 severities; SeverityInformational is the name the relay program uses.
    public enum SyslogSeverity
    {
        Emergency = 0,
        Alert = 1,
        Critical = 2,
        Error = 3,
        Warning = 4,
        Notice = 5,
        Informational = 6,
        Debug = 7,
        SeverityInformational = Informational,
    }

    // RFC 3164 facility codes; FacilityLocal6 is the name the relay program uses.
    public enum SyslogFacility
    {
        User = 1,
        Local0 = 16,
        Local1 = 17,
        Local2 = 18,
        Local3 = 19,
        Local4 = 20,
        Local5 = 21,
        Local6 = 22,
        Local7 = 23,
        FacilityLocal6 = Local6,
    }

    public class Syslog
    {
        // Returns "" when the packet was sent, otherwise the error.
        public string Write(string strMessage, SyslogSeverity enmSeverity, SyslogFacility enmFacility)
        {
            try
            {
                string strSetting = Environment.GetEnvironmentVariable("SYSLOG_SERVER");
                string strHost = string.IsNullOrEmpty(strSetting) ? "127.0.0.1" : strSetting;
                int intPort = 514;
                int intColon = strHost.LastIndexOf(':');
                if (intColon > 0)
                {
                    intPort = int.Parse(strHost.Substring(intColon + 1));
                    strHost = strHost.Substring(0, intColon);
                }

                // <PRI>Mmm dd hh:mm:ss HOSTNAME TAG: MSG (day padded with a space, local time).
                DateTime dttNow = DateTime.Now;
                string strTimestamp = dttNow.ToString("MMM", CultureInfo.InvariantCulture) + " " +
                    dttNow.Day.ToString().PadLeft(2) + " " + dttNow.ToString("HH:mm:ss", CultureInfo.InvariantCulture);
                string strHostName = Environment.MachineName.Split('.')[0];
                string strTag = new string((Assembly.GetEntryAssembly()?.GetName().Name ?? "relay").Where(char.IsLetterOrDigit).Take(32).ToArray());
                byte[] bytPacket = Encoding.UTF8.GetBytes("<" + ((int)enmFacility * 8 + (int)enmSeverity) + ">" +
                    strTimestamp + " " + strHostName + " " + strTag + ": " + strMessage);

                using (UdpClient objClient = new UdpClient())
                    objClient.Send(bytPacket, bytPacket.Length, strHost, intPort);
                return "";
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }
    }
}
