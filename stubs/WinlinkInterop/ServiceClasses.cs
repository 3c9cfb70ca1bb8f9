// Replacement for the WinlinkServiceClasses records of the central web service, written for this project:
// plain data classes with the fields the project reads and writes.
using System;

namespace WinlinkServiceClasses
{
    public class ParamRecord
    {
        public DateTime Timestamp;
        public string Callsign = "";
        public string Param = "";
        public string Value = "";
    }

    public class GatewayChannelReportRecord
    {
        public string Callsign = "";
        public string Gridsquare = "";
        public string ServiceCode = "";
        public string Hours = "";
        public int Frequency;
        public int Mode;
    }

    public class MessagePickupStationRecord
    {
        public string Callsign = "";
        public string MpsCallsign = "";
        public DateTime Timestamp;
    }

    public class GatewayStatusRecord
    {
        public string Callsign = "";
    }

    public class SysopRecord
    {
        public string Callsign = "", GridSquare = "", SysopName = "", StreetAddress1 = "", StreetAddress2 = "", City = "",
            State = "", Country = "", PostalCode = "", Email = "", Phones = "", Website = "", Comments = "";
    }

    public class GroupAddressRecord
    {
        public string GroupCallsign = "";
        public string Address = "";
        public string SubjectContains = "";
        public string EnteredBy = "";
    }
}
