// Stand-in for the HF modem host program and the radio behind it, written for this project.
// Settings are "name=value" arguments or MODEMHOST_<NAME> environment variables (an argument wins;
// other arguments, such as the "nosplash" the relay passes, are ignored):
//   address   the address both ports listen on (default 127.0.0.1)
//   port      the command port (default 8510); the data port is the next one
//   targets   "CALL=host:port;CALL2=host:port": where each called station's relay takes gateway logins
//   password  what the gateway login answers to "Password :"
//   busy      channel frequencies in Hz, comma separated, that report a busy channel ("all": every one)
using System;
using System.Collections.Generic;
using System.Net;

namespace ModemHost
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            Dictionary<string, string> dicArgs = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string strArg in args)
            {
                int intEquals = strArg.IndexOf('=');
                if (intEquals > 0) dicArgs[strArg.Substring(0, intEquals)] = strArg.Substring(intEquals + 1);
            }
            string Setting(string strName, string strDefault)
            {
                if (dicArgs.TryGetValue(strName, out string strValue)) return strValue;
                return Environment.GetEnvironmentVariable("MODEMHOST_" + strName.ToUpperInvariant()) ?? strDefault;
            }

            Dictionary<string, IPEndPoint> dicTargets = new Dictionary<string, IPEndPoint>(StringComparer.OrdinalIgnoreCase);
            foreach (string strTarget in Setting("targets", "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] strParts = strTarget.Split('=', ':');
                if (strParts.Length != 3 || !IPAddress.TryParse(strParts[1].Trim(), out IPAddress objAddress) || !int.TryParse(strParts[2], out int intPort))
                {
                    Console.Error.WriteLine("Invalid target (CALL=host:port): " + strTarget);
                    return 2;
                }
                dicTargets[strParts[0].Trim()] = new IPEndPoint(objAddress, intPort);
            }

            Host objHost = new Host(IPAddress.Parse(Setting("address", "127.0.0.1")), int.Parse(Setting("port", "8510")),
                                    dicTargets, Setting("password", ""), Setting("busy", ""));
            try
            {
                objHost.Start();
            }
            catch (Exception ex)
            {
                // Another copy already holds the ports.
                Console.Error.WriteLine("Unable to listen: " + ex.Message);
                return 1;
            }
            objHost.Serve();
            return 0;
        }
    }
}
