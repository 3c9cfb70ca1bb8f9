// Replacement for the WinlinkInterop library, written for this project: the account, message, usage,
// traffic, version, sysop, channel, watch and e-mail calls of the relay program, worked against the
// local store (Store.cs), and the central authorization, which refuses like a licence server that
// knows no registered callsign.
using System;
using System.Collections.Generic;
using System.Linq;
using WinlinkServiceClasses;

namespace WinlinkInterop
{
    internal class MessageRecord
    {
        public string MessageId = "", Callsign = "", Mime = "";
        public DateTime Timestamp;
    }

    internal class UsageRecord
    {
        public string Callsign = "", Key = "", Record = "";
        public DateTime Timestamp;
    }

    internal class TrafficRecord
    {
        public string Reporter = "";
        public TrafficAdd Traffic;
        public DateTime Timestamp;
    }

    internal class VersionRecord
    {
        public string Callsign = "", Program = "", Version = "", Options = "";
        public DateTime Timestamp;
    }

    internal class PublishedVersionRecord
    {
        public string Program = "", Version = "";
        public bool Test = false;
    }

    internal class WatchRecord
    {
        public string Callsign = "", Program = "", Emails = "";
        public int Hours;
        public DateTime Registered, LastPing;
    }

    internal class EmailRecord
    {
        public string Callsign = "", From = "", To = "", Subject = "", Body = "";
        public DateTime Timestamp;
    }

    public partial class WinlinkInterop
    {
        #region Central authorization (always refuses)
        public Enumerations.AccountValidationCodes ValidateWinlinkLogon(string strCallsign, string strAccount, string strPassword)
        {
            return Enumerations.AccountValidationCodes.CallsignNotRegistered;
        }

        public Enumerations.AccountValidationCodes AccountPasswordValidate(string strCallsign, string strPassword, string strOption1, string strOption2)
        {
            return Enumerations.AccountValidationCodes.CallsignNotRegistered;
        }

        public AccountGatewayAccessGetResponse CheckGatewayAccess(string strCallsign, bool blnFlag)
        {
            return new AccountGatewayAccessGetResponse { GatewayAccess = false };
        }
        #endregion

        #region Accounts
        // Adds (or replaces) the account; DownloadPasswords reads the accounts back.
        public string AccountAdd(string strCallsign, string strPassword)
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            if (!IsValidHamCallsign(strCallsign) && !IsTacticalAddress(strCallsign) && !IsValidSHARESCallsign(strCallsign))
                return "Invalid callsign: " + strCallsign;
            string strCall = strCallsign.Trim().ToUpperInvariant();
            Store.Upsert("Accounts", new Enumerations.CallsignEntry { strCallsign = strCall, strPassword = strPassword ?? "", dttTimestamp = DateTime.UtcNow },
                a => a.strCallsign == strCall);
            return "";
        }

        public string AccountRemove(string strSiteCallsign, string strCallsign)
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            string strCall = (strCallsign ?? "").Trim().ToUpperInvariant();
            List<Enumerations.CallsignEntry> lstAccounts = Store.Load<Enumerations.CallsignEntry>("Accounts");
            if (lstAccounts.RemoveAll(a => a.strCallsign == strCall) == 0)
                return "No account for " + strCall;
            Store.Save("Accounts", lstAccounts);
            return "";
        }

        // True when the store's list of blocked callsigns names the base callsign.
        public bool BlockedCallsign(string strCallsign)
        {
            string strBase = (strCallsign ?? "").Split('-')[0].Trim().ToUpperInvariant();
            return Store.Load<string>("BlockedCallsigns").Any(c => c.Trim().ToUpperInvariant() == strBase);
        }

        // "" when the account is in order, otherwise the problem.
        public string CheckAccountStatus(string strCallsign)
        {
            return BlockedCallsign(strCallsign) ? "The callsign " + strCallsign + " has been blocked." : "";
        }
        #endregion

        #region Messages, usage, traffic, versions
        // Stores the message under its ID; MessageOnCMS(ID) is then True.
        public string MessageSend(string strCallsign, string strPassword, string strMessageId, string strMime)
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            if (string.IsNullOrEmpty(strMessageId) || string.IsNullOrEmpty(strMime))
                return "Message ID and message are required";
            Store.Upsert("Messages", new MessageRecord { MessageId = strMessageId, Callsign = strCallsign ?? "", Mime = strMime, Timestamp = DateTime.UtcNow },
                r => r.MessageId == strMessageId);
            return "";
        }

        public bool MessageOnCMS(string strMessageId)
        {
            return ServiceCheck() == "" && Store.Load<MessageRecord>("Messages").Any(r => r.MessageId == strMessageId);
        }

        // Appends the usage record (Upsert with no match appends).
        public string PostUsageRecord(string strCallsign, string strPassword, string strKey, string strRecord)
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            Store.Upsert("Usage", new UsageRecord { Callsign = strCallsign ?? "", Key = strKey ?? "", Record = strRecord ?? "", Timestamp = DateTime.UtcNow }, r => false);
            return "";
        }

        // Appends the traffic record, with the callsign this object was set to as the reporter.
        public string TrafficAdd(TrafficAdd objTraffic)
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            if (objTraffic == null || string.IsNullOrEmpty(objTraffic.MessageId))
                return "Traffic record without a message ID";
            Store.Upsert("Traffic", new TrafficRecord { Reporter = strCallsign, Traffic = objTraffic, Timestamp = DateTime.UtcNow }, r => false);
            return "";
        }

        // One record per callsign and program.
        public string PostVersionRecord(string strCallsign, string strProgram, string strVersion, string strOptions = "")
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            Store.Upsert("Versions", new VersionRecord { Callsign = strCallsign ?? "", Program = strProgram ?? "", Version = strVersion ?? "", Options = strOptions ?? "", Timestamp = DateTime.UtcNow },
                r => r.Callsign == strCallsign && r.Program == strProgram);
            return "";
        }

        // The published version of a program (the test release when blnTest) from the store's list,
        // or Nothing when the store has none.
        public string GetProgramVersion(string strProgram, bool blnTest)
        {
            if (ServiceCheck() != "")
                return null;
            return Store.Load<PublishedVersionRecord>("PublishedVersions").Where(r => r.Program == strProgram && r.Test == blnTest).Select(r => r.Version).FirstOrDefault();
        }
        #endregion

        #region Sysops and channels
        // One sysop record per callsign; GetSysops reads them back.
        public string RegisterSysopCallsign(string strCallsign, string strPassword, string strCity, string strComments, string strCountry, string strEmail,
            string strGridSquare, string strPhones, string strPostalCode, string strState, string strAddress1, string strAddress2, string strSysopName, string strWebSite)
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            if (string.IsNullOrEmpty(strCallsign))
                return "Sysop callsign is required";
            Store.Upsert("Sysops", new SysopRecord
            {
                Callsign = strCallsign, GridSquare = strGridSquare ?? "", SysopName = strSysopName ?? "", StreetAddress1 = strAddress1 ?? "",
                StreetAddress2 = strAddress2 ?? "", City = strCity ?? "", State = strState ?? "", Country = strCountry ?? "", PostalCode = strPostalCode ?? "",
                Email = strEmail ?? "", Phones = strPhones ?? "", Website = strWebSite ?? "", Comments = strComments ?? ""
            }, r => r.Callsign == strCallsign);
            return "";
        }

        // One channel record per callsign, frequency and mode; GatewayChannelReportHF/VHF read them back.
        public string PostGatewayChannelRecord(string strRMSCallsign, string strCallsign, string strGridSquare, int intFrequency, int intMode, int intBaud,
            int intPower, int intAntennaHeight, int intAntennaGain, int intAntennaDirection, string strHours, string strServiceCode)
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            if (string.IsNullOrEmpty(strCallsign))
                return "Channel callsign is required";
            if (intFrequency < 1)
                return "Invalid channel frequency: " + intFrequency;
            Store.Upsert("Channels", new GatewayChannelReportRecord
            {
                Callsign = strCallsign, Gridsquare = strGridSquare ?? "", Frequency = intFrequency, Mode = intMode, Hours = strHours ?? "",
                ServiceCode = string.IsNullOrEmpty(strServiceCode) ? "PUBLIC" : strServiceCode
            }, r => r.Callsign == strCallsign && r.Frequency == intFrequency && r.Mode == intMode);
            return "";
        }

        // Like GatewayChannelReportHF, for the channels above the HF range.
        public List<GatewayChannelReportRecord> GatewayChannelReportVHF(string strServiceCodes, string strModes = "")
        {
            try
            {
                string[] strCodes = (strServiceCodes ?? "").Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries);
                string[] strModeList = (strModes ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()).ToArray();
                return Store.Load<GatewayChannelReportRecord>("Channels")
                    .Where(r => r.Frequency > Enumerations.intFrequencyMaxHF)
                    .Where(r => strCodes.Length == 0 || strCodes.Contains(r.ServiceCode))
                    .Where(r => strModeList.Length == 0 || strModeList.Contains(r.Mode.ToString()))
                    .ToList();
            }
            catch
            {
                return null;
            }
        }
        #endregion

        #region Program watch and e-mail
        // Registers a watch: e-mail strEmails when the program has not pinged for intHours.
        public string WatchSet(string strCallsign, string strPassword, string strProgram, int intHours, string strEmails)
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            if (intHours < 1 || string.IsNullOrEmpty(strEmails))
                return "A watch needs a number of hours and an e-mail address";
            Store.Upsert("Watches", new WatchRecord { Callsign = strCallsign ?? "", Program = strProgram ?? "", Hours = intHours, Emails = strEmails, Registered = DateTime.UtcNow, LastPing = DateTime.UtcNow },
                r => r.Callsign == strCallsign && r.Program == strProgram);
            return "";
        }

        public string WatchDelete(string strCallsign, string strPassword, string strProgram)
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            List<WatchRecord> lstWatches = Store.Load<WatchRecord>("Watches");
            if (lstWatches.RemoveAll(r => r.Callsign == strCallsign && r.Program == strProgram) == 0)
                return "No watch for " + strCallsign + " " + strProgram;
            Store.Save("Watches", lstWatches);
            return "";
        }

        // Records that the program is alive; an error when no watch is registered for it.
        public string WatchPing(string strCallsign, string strProgram)
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            WatchRecord objWatch = Store.Load<WatchRecord>("Watches").FirstOrDefault(r => r.Callsign == strCallsign && r.Program == strProgram);
            if (objWatch == null)
                return "No watch registered for " + strCallsign + " " + strProgram;
            objWatch.LastPing = DateTime.UtcNow;
            Store.Upsert("Watches", objWatch, r => r.Callsign == strCallsign && r.Program == strProgram);
            return "";
        }

        // Queues the e-mail in the store's outbox.
        public string SendEmailMessage(string strCallsign, string strPassword, string strFrom, string strTo, string strSubject, string strBody)
        {
            string strError = ServiceCheck();
            if (strError != "")
                return strError;
            if (string.IsNullOrEmpty(strTo))
                return "No recipient";
            Store.Upsert("EmailMessages", new EmailRecord { Callsign = strCallsign ?? "", From = strFrom ?? "", To = strTo, Subject = strSubject ?? "", Body = strBody ?? "", Timestamp = DateTime.UtcNow }, r => false);
            return "";
        }
        #endregion
    }
}
