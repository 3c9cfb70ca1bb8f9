// Replacement for WinlinkInterop.Enumerations, written for this project: the constants, codes and
// entry classes the project uses.
using System;

namespace WinlinkInterop
{
    public partial class Enumerations
    {
        // HF mode codes (Pactor 1-4 combinations, WINMOR, VARA) and the hybrid set (HF plus packet).
        public const string strModesHF = "11,12,13,14,15,16,17,18,19,20,21,22,31,50,53,54";
        public const string strModesHybrid = "0,1,2,3,4,5,11,12,13,14,15,16,17,18,19,20,21,22,31,50,51,52,53,54";
        // Hz
        public const int intFrequencyMinHF = 1800000;
        public const int intFrequencyMaxHF = 30000000;

        public enum AccountValidationCodes
        {
            AccountOk = 0,
            AccountUnknown = 1,
            AccountBlocked = 2,
            AccountSecure = 3,
            AccountInsecure = 4,
            // The names the relay program uses; names that mean the same thing share a value.
            Valid = AccountOk,
            Authenticated = AccountOk,
            CallsignNotRegistered = AccountUnknown,
            UnregisteredCallsign = AccountUnknown,
            CallsignLockedOut = AccountBlocked,
            LockedAccount = AccountBlocked,
            PasswordIncorrect = 5,
            InvalidPassword = PasswordIncorrect,
            PasswordError = PasswordIncorrect,
            TemporaryPassword = 6,
        }

        public class CallsignEntry
        {
            public string strCallsign = "", strPassword = "", strPasswordHash = "", strPasswordChallenge = "", strPrefix = "", strSuffix = "";
            public DateTime dttTimestamp;
            public long intSecureLogin, intTactical, intNoPurge, intUseWhiteList, intAttachments, intGatewayAccess, intOptions, intHF;
        }

        public class PasswordEntry
        {
            public string strCallsign = "";
            public string strPasswordHash = "";
            public string strChallenge = "";
        }

        public class clsSysop
        {
            public string strName = "";
            public string strEmail = "";
        }
    }
}
