// Replacement for the WinlinkInterop library, written for this project. The calls that would reach the
// central web service work against the local store (Store.cs); the network checks connect to the host
// and port named by the environment variable WINLINK_SERVER ("host[:port]", default 127.0.0.1); the
// pure helpers (callsign and service-code checks) do their work here.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using WinlinkServiceClasses;

namespace WinlinkInterop
{
    public partial class WinlinkInterop
    {
        private string strCaller;
        private string strWebServiceKey = "";
        private string strApiServer = "";

        public WinlinkInterop(string strCaller)
        {
            this.strCaller = strCaller;
        }

        public void SetWebServiceKey(string strKey)
        {
            strWebServiceKey = strKey ?? "";
        }

        public void SetApiServer(string strServer)
        {
            strApiServer = strServer ?? "";
        }

        public string GetApiServer()
        {
            return strApiServer != "" ? strApiServer : ServerHost();
        }

        #region Server setting
        // Host of the WINLINK_SERVER setting (default 127.0.0.1).
        internal static string ServerHost()
        {
            string strSetting = Environment.GetEnvironmentVariable("WINLINK_SERVER");
            if (string.IsNullOrEmpty(strSetting))
                return "127.0.0.1";
            int intColon = strSetting.LastIndexOf(':');
            return intColon > 0 ? strSetting.Substring(0, intColon) : strSetting;
        }

        // Port of the WINLINK_SERVER setting, or intDefault when the setting names none.
        internal static int ServerPort(int intDefault)
        {
            string strSetting = Environment.GetEnvironmentVariable("WINLINK_SERVER") ?? "";
            int intColon = strSetting.LastIndexOf(':');
            int intPort;
            if (intColon > 0 && int.TryParse(strSetting.Substring(intColon + 1), out intPort))
                return intPort;
            return intDefault;
        }

        // The state of the last check while it is younger than the monitor period, otherwise (or when
        // blnRecheck) a new check: can a TCP connection to the configured server be opened?
        public bool HaveInternetConnection(string strCaller, bool blnRecheck)
        {
            lock (objCheckLock)
            {
                if (!blnRecheck && blnChecked && (DateTime.UtcNow - dttLastCheck).TotalSeconds < intMonitorSeconds)
                    return blnLastCheckGood;
            }
            return CheckServer();
        }
        #endregion

        #region Network parameters, channels, MPS, passwords, group addresses (local store)
        public bool SetNetworkParameter(string strCallsign, string strPassword, string strParam, string strValue)
        {
            try
            {
                Store.Upsert("NetworkParameters",
                    new ParamRecord { Callsign = strCallsign, Param = strParam, Value = strValue, Timestamp = DateTime.UtcNow },
                    r => r.Callsign == strCallsign && r.Param == strParam);
                return true;
            }
            catch
            {
                return false;
            }
        }

        public List<ParamRecord> GetAllNetworkParameters()
        {
            try { return Store.Load<ParamRecord>("NetworkParameters"); } catch { return null; }
        }

        public List<MessagePickupStationRecord> GetAllMPS(string strCallsign)
        {
            try { return Store.Load<MessagePickupStationRecord>("MPS"); } catch { return null; }
        }

        // Channel records of the store whose service code is one of strServiceCodes and whose mode is
        // in the comma-separated strModes (all modes when empty).
        public List<GatewayChannelReportRecord> GatewayChannelReportHF(string strServiceCodes, string strModes = "")
        {
            try
            {
                string[] strCodes = (strServiceCodes ?? "").Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries);
                string[] strModeList = (strModes ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()).ToArray();
                return Store.Load<GatewayChannelReportRecord>("Channels")
                    .Where(r => r.Frequency >= Enumerations.intFrequencyMinHF && r.Frequency <= Enumerations.intFrequencyMaxHF)
                    .Where(r => strCodes.Length == 0 || strCodes.Contains(r.ServiceCode))
                    .Where(r => strModeList.Length == 0 || strModeList.Contains(r.Mode.ToString()))
                    .ToList();
            }
            catch
            {
                return null;
            }
        }

        // One entry per account of the store, its password hashed with the challenge.
        public List<Enumerations.PasswordEntry> DownloadPasswords(string strSiteCallsign, string strChallenge, bool blnFlag1, bool blnFlag2, string strOption = "")
        {
            try
            {
                MD5lib.MD5 objMD5 = new MD5lib.MD5();
                return Store.Load<Enumerations.CallsignEntry>("Accounts").Select(a => new Enumerations.PasswordEntry
                {
                    strCallsign = a.strCallsign,
                    strChallenge = strChallenge,
                    strPasswordHash = objMD5.ChallengedPasswordString(strChallenge, a.strPassword)
                }).ToList();
            }
            catch
            {
                return null;
            }
        }

        public SortedDictionary<string, SysopRecord> GetSysops()
        {
            try { return new SortedDictionary<string, SysopRecord>(Store.Load<SysopRecord>("Sysops").ToDictionary(r => r.Callsign)); } catch { return null; }
        }

        // Packet modes 0-5 run at 1200 to 38400 baud; 51 and 52 are the 1200 and 9600 baud VHF modes.
        public int ModeToBaud(int intMode)
        {
            int[] intPacket = { 1200, 2400, 4800, 9600, 19200, 38400 };
            if (intMode >= 0 && intMode < intPacket.Length)
                return intPacket[intMode];
            return intMode == 51 ? 1200 : intMode == 52 ? 9600 : 0;
        }

        public List<GroupAddressRecord> DownloadGroupAddresses()
        {
            try { return Store.Load<GroupAddressRecord>("GroupAddresses"); } catch { return null; }
        }

        // Sunspot number for an SFI (the same relation the routing library uses), the SFI weighted by
        // its proportion against the standard 70 of a quiet sun.
        public double GetSSN(double dblSFI, double dblProportion)
        {
            double dblWeighted = dblProportion > 0 && dblProportion < 1 ? dblSFI * dblProportion + 70 * (1 - dblProportion) : dblSFI;
            return Math.Max(0, 33.52 * Math.Sqrt(85.12 + dblWeighted) - 408.99);
        }
        #endregion

        #region Callsign and service-code checks
        private static readonly Regex rgxHamCallsign = new Regex(@"^(?=[A-Z0-9]*[A-Z])[A-Z0-9]{1,3}[0-9][A-Z]{1,4}(-([0-9]|1[0-5]))?$");
        private static readonly Regex rgxAlphanumeric = new Regex(@"^[A-Z0-9]{3,10}(-[A-Z0-9]{1,3})?$");
        private static readonly Regex rgxTactical = new Regex(@"^[A-Z][A-Z0-9]{2,11}(-[A-Z0-9]{1,6})?$");

        private static string[] Codes(string strServiceCodes)
        {
            return (strServiceCodes ?? "").ToUpperInvariant().Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries);
        }

        public bool IsHamServiceCode(string strServiceCodes)
        {
            return Codes(strServiceCodes).Any(c => c == "PUBLIC" || c == "EMCOMM");
        }

        public bool IsSHARESServiceCode(string strServiceCodes)
        {
            return Codes(strServiceCodes).Any(c => c.StartsWith("SHARES"));
        }

        public bool IsSHARESorMARSServiceCode(string strServiceCodes)
        {
            return Codes(strServiceCodes).Any(c => c.StartsWith("SHARES") || c.StartsWith("MARS"));
        }

        public bool IsValidHamCallsign(string strCallsign)
        {
            return rgxHamCallsign.IsMatch((strCallsign ?? "").Trim().ToUpperInvariant());
        }

        // Any other alphanumeric station identifier of 3 to 10 characters.
        public bool IsValidSHARESCallsign(string strCallsign)
        {
            string strCall = (strCallsign ?? "").Trim().ToUpperInvariant();
            return rgxAlphanumeric.IsMatch(strCall) && !IsValidHamCallsign(strCall);
        }

        // A tactical address is a name, not a callsign: a letter, then letters or digits, optional -suffix.
        public bool IsTacticalAddress(string strAddress)
        {
            string strAddr = (strAddress ?? "").Trim().ToUpperInvariant();
            return rgxTactical.IsMatch(strAddr) && !IsValidHamCallsign(strAddr);
        }
        #endregion
    }
}
