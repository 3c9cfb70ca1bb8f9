using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.IO;
using System.Runtime.InteropServices;
using static System.Net.Mime.MediaTypeNames;

using static XMLlib.XMLroutines;
using static RMSDBLib.DBRoutines;
using static RMSDBLib.DBUtilities;
using System.Security.AccessControl;
using WinlinkInterop;

using static WinlinkInterop.Enumerations;


namespace RoutingLib
{
    public partial class RouteCalculation
    {
        public class clsChannel
        {
            public string m_strCallsign;
            public string m_strBaseCallsign;
            public int m_intMode;
            public string m_strServiceCode;
        }

        public class clsRMSRelayVersion
        {
            public string m_strCallsign;
            public string m_strVersion;
            public string m_strOptions;
            public string m_strServiceCodes;
            public DateTime m_dttLastTime;
            public string m_strGridSquare;
        }

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        private delegate IntPtr Predict([MarshalAs(UnmanagedType.LPStr)] string strInputparam);

        public struct RangeBearing
        {
            public int m_intRange;
            public int m_intBearing;
        }

        public String LoadMPS(string strServiceCodes)
        {
            string[] strMPSlist;
            string[] strSplit;
            string[] strServices;
            List<string> lstRMSs;
            string strRMSs = "";
            string strBatch = m_strDataDirectory + "MPS.txt";

            //  Read the main MPS list

            try
            {
                if (!System.IO.File.Exists(strBatch))
                    return "Unable to open " + strBatch;

                strMPSlist = File.ReadAllLines(strBatch);
            }
            catch
            {
                return "Unable to open " + strBatch;
            }

            m_dicMPS = new Dictionary<string, List<string>>();

            //  Parse each line in the file
            foreach (string strLine in strMPSlist)
            {
                if (strLine.Length < 3 || strLine[0] == '!')
                    continue;                       // Ignore blank and comment lines

                strSplit = strLine.Split(':');      // Callsign:RMS list
                strServices = strSplit[0].Split('.');       // Base callsign.service code
                string strMPSname = strServices[0];
                strRMSs = strSplit[1];
                string[] strRMS = strRMSs.Split(';');       // separate the RMSs

                // See if this callsign is already in our list
                if (m_dicMPS.ContainsKey(strMPSname))
                    lstRMSs = m_dicMPS[strMPSname];
                else
                    lstRMSs = new List<string>();           // Otherwise, start a new MPS List

                // Examine each RMS listed for this MPS Callsign
                foreach (string strR in strRMS)
                {
                    if (m_dicRMS.ContainsKey(strR) &&                                   // Make sure this RMS is an entry in our RMS list
                        MatchMPSServiceCodes(strServiceCodes, strR) &&                  // Check that the RMS statement has a compatible servicecode
                        !lstRMSs.Contains(strR))                                        // and don't allow duplicates
                        lstRMSs.Add(strR);                                              // Finally, add this RMS to the MPS List
                }
                if (lstRMSs.Count > 0)
                {
                    if (m_dicMPS.ContainsKey(strMPSname))
                        m_dicMPS[strMPSname] = lstRMSs;     // If already in our list, replace the entry
                    else
                        m_dicMPS.Add(strMPSname, lstRMSs);          // otherwise, just add it to our table
                }
            }

            //  Read the supplemental MPS list

            m_dicSupplementalMPS = new Dictionary<string, List<string>>();

            strBatch = m_strDataDirectory + "MPSsupplemental.txt";


            try
            {
                if (!System.IO.File.Exists(strBatch))
                    return "";

                strMPSlist = File.ReadAllLines(strBatch);
            }
            catch
            {
                return "";
            }

            //  Parse each line in the file
            foreach (string strLine in strMPSlist)
            {
                if (strLine == "" || strLine[0] == '!')
                    continue;                       // Ignore blank and comment lines

                strSplit = strLine.Split(':');      // Callsign:RMS

                string strKey = strSplit[0];

                if (strKey == "" || m_dicSupplementalMPS.ContainsKey(strKey))
                    continue;

                strRMSs = strSplit[1];
                string[] strRMS = strRMSs.Split(';');       // separate the RMSs

                if (strRMS.Count() <= 0)
                    continue;

                lstRMSs = new List<string>();           // Start a new MPS List
                lstRMSs.Add(strRMS[0]);                 // There will only be one RMS for supplemental MPSs

                if (lstRMSs.Count > 0)
                    m_dicSupplementalMPS.Add(strKey, lstRMSs);          // otherwise, just add it to our table
            }

            return "";
        }

        private bool MatchMPSServiceCodes(string strOurServiceCodes, string strRMS)
        {
            if (!m_dicRMSServiceCodes.ContainsKey(strRMS))
                return false;

            List<string> lstCodes = m_dicRMSServiceCodes[strRMS];

            string[] strCodes = strOurServiceCodes.Split(' ');          // Can have a space separated list of ServiceCodes

            foreach (string strCode in strCodes)
            {
                if (lstCodes.Contains(strCode))
                    return true;
            }

            return false;
        }

        public Dictionary<string, List<string>> GetMPSList()
        {
            return m_dicMPS;
        }

        public bool CheckMPSForCallsign(string strUserCallsign, string strRMSCallsign)
        {
            List<string> lstR = GetMPS(strUserCallsign);

            if (lstR != null && lstR.Count > 0)
            {
                foreach (string strRMS in lstR)
                    if (strRMS == strRMSCallsign)
                    {
                        return true;
                    }
            }

            return false;
        }

        public List<string> GetMPS(string strCallsign)
        {
            List<string> lstR;

            if(strCallsign == strMasterRMS)
            {
                lstR = new List<string>();
                lstR.Add(strMasterRMS);
                return lstR;
            }

            if(strCallsign == strHybridRMS)
            {
                lstR = new List<string>();
                lstR.Add(strHybridRMS);
                return lstR;
            }

            if(strCallsign == strCmsRMS)
            {
                lstR = new List<string>();
                lstR.Add(strCmsRMS);
                return lstR;
            }

            lock (m_MPSlock)
            {
                if (m_dicMPS.ContainsKey(strCallsign))
                {
                    // If the callsign is a key in our MPS dictionary

                    lstR = m_dicMPS[strCallsign];
                }
                else if (m_dicRMS.ContainsKey(strCallsign))
                {
                    // If the callsign is an RMS

                    lstR = new List<string>();
                    lstR.Add(strCallsign);
                }
                else if (m_blnUseSupplementalMPS && m_dicSupplementalMPS.ContainsKey(strCallsign))
                {
                    // If supplemental MPSs are enabled, check there

                    lstR = m_dicSupplementalMPS[strCallsign];
                }
                else
                {
                    // If no luck, return an empty list

                    lstR = new List<string>();
                }

                if (lstR != null)
                    lstR.Sort();
            }

            return lstR;
        }

        public bool AddSupplementalMPS(string strRecipient, string strRMS, bool blnForceAdd)
        {
            List<string> lstR;
            bool blnReturn = false;
            blnForceAdd = false;

            if (strRecipient == null || strRMS == null)
                return false;

            strRecipient = strRecipient.Trim();     // Trim off leading and trailing spaces
            strRMS = strRMS.Trim();

            // Do some filtering to see if it's worth adding

            if (strRecipient == "" ||
                strRMS == "" ||
                strRMS == "RMS" ||
                strRMS == strCmsRMS ||
                strRecipient == "SERVICE" ||
                strRecipient == strMasterRMS ||
                strRecipient == strHybridRMS ||
                strRecipient.StartsWith("SMTP", StringComparison.Ordinal) ||
                strRecipient == "INQUIRY" ||
                strRecipient == strRMS)
                return false;

            lock (m_MPSlock)
            {
                // See if we already have a supplemental MPS entry for this recipient
                if (!blnForceAdd && m_dicMPS.ContainsKey(strRecipient))
                {
                    return false;                       // If this is a main MPS station, leave it alone!
                }

                if (!m_dicSupplementalMPS.ContainsKey(strRecipient))
                {
                    // If not, add the entry
                    lstR = new List<string>();                  // Start a new MPS List
                    lstR.Add(strRMS);

                    // Finally, add this new MPSsupplemental entry to our list
                    m_dicSupplementalMPS.Add(strRecipient, lstR);

                    // And do a quick save of the new supplemtal station info

                    WriteSupplementalMPS();
                    blnReturn = true;
                    return blnReturn;
                }

                // We already have a supplement MPS for this callsign.
                // Retrieve and see if it's got the same RMS

                lstR = m_dicSupplementalMPS[strRecipient];

                if (!lstR.Contains(strRMS))
                {
                    // If the RMS doesn't match, replace the entry with this new one
                    // Shouldn't happen often.

                    m_dicSupplementalMPS.Remove(strRecipient);  // remove the old entry

                    lstR.Clear();
                    lstR.Add(strRMS);
                    m_dicSupplementalMPS.Add(strRecipient, lstR);   // and add this one
                }
            }

            return blnReturn;
        }

        //  Save our supplemental MPS conversions
        private bool WriteSupplementalMPS()
        {
            StringBuilder sb = new StringBuilder();
            bool blnFirst = true;
            bool blnSaved = true;

            lock (m_MPSlock)
            {
                foreach (KeyValuePair<string, List<string>> kvp in m_dicSupplementalMPS)
                {
                    sb.Append(kvp.Key + ":");
                    blnFirst = true;

                    foreach (string strElement in kvp.Value)
                    {
                        if (blnFirst)
                        {
                            sb.Append(strElement);
                            blnFirst = false;
                        }
                        else
                            sb.Append(";" + strElement);
                    }
                    sb.AppendLine("");
                }
                try
                {
                    if (File.Exists(m_strDataDirectory + "MPSsupplemental.txt"))
                        File.Delete(m_strDataDirectory + "MPSsupplemental.txt");    // Delete the old (messed up) Supplemental file

                    File.WriteAllText(m_strDataDirectory + "MPSsupplemental.txt", sb.ToString());
                    blnSaved = true;
                }
                catch
                {
                    blnSaved = false;
                }
            }

            return blnSaved;
        }
        public string MakeMPSSysopFile(string strSiteCallsign, string strServiceCodes, bool blnGetAllChannels, double dblMaxHoursOld = 0.0, string strFileName = null)
        {
            if (strFileName == null || strFileName == "")
                strFileName = m_strDataDirectory + "MPSsysop.txt";

            //  Get the static information about RMS sysops
            SortedDictionary<string, clsSysop> dicSysop = GetSysops();

            //  Check the activity levels of channels owned by this RMS Relay
            List<clsChannel> lstChannels = GetChannelRMS(strSiteCallsign, strServiceCodes);
            if (lstChannels == null)
                return "Unable to get information about channels";

            SortedDictionary<string, clsRMSRelayVersion> dicRMSrelayVersion = GetRMSRelayVersions(strSiteCallsign);
            if (dicRMSrelayVersion == null)
                return "Unable to get RMS Relay version info";

            StringBuilder sb = new StringBuilder();

            foreach (clsChannel objChannel in lstChannels)
            {
                string strCall = objChannel.m_strCallsign;
                string strBaseCall = objChannel.m_strBaseCallsign;
                int intMode = objChannel.m_intMode;
                bool blnHFmode;
                bool blnMARS;

                if (intMode < 11)
                    blnHFmode = false;
                else
                    blnHFmode = true;

                blnMARS = IsMARSServiceCode(objChannel.m_strServiceCode);

                if (dicSysop.ContainsKey(strBaseCall))
                {
                    // We already know about this channel
                    clsSysop objSysop = dicSysop[strBaseCall];

                    // Double check - we don't want exceptions

                    if (dicRMSrelayVersion.ContainsKey(strBaseCall))
                    {
                        // If we have an RMS Relay Version for this call, check for legal RMS Relay options
                        // and skip this item if the C option exists.
                        string strOptions = dicRMSrelayVersion[strBaseCall].m_strOptions;
                        if (strOptions.Length < 2 || strOptions[0] != '*' || strOptions[1] == 'C')
                            continue;
                    }

                    // and append the channel data to its line
                    sb.Append(strCall + ";");
                    sb.Append(objSysop.strName + ";");
                    sb.Append(objSysop.strEmail + ";");
                    if (blnHFmode)
                        sb.Append("HF;");
                    else
                        sb.Append("Packet;");
                    if (blnMARS)
                        sb.Append("MARS");
                    else
                        sb.Append("Amateur");

                    sb.AppendLine("");
                }
            }

            //  Finally, write our MPSsysop.txt file

            try
            {
                if (File.Exists(strFileName))
                    File.Delete(strFileName);    // Delete the old sysop file

                File.WriteAllText(strFileName, sb.ToString());
            }
            catch
            {
                return "Error creating file: " + strFileName;
            }

            return "";
        }

        private string GetXMLfield(string strXML, string strTag)
        {
            int intStart, intLength, intEnd;

            intStart = strXML.IndexOf("<" + strTag);
            if (intStart < 0)
                return "";

            intStart = strXML.IndexOf('>', intStart + 1);
            if (intStart < 0)
                return "";

            intStart++;     // step past the left delimiter

            intEnd = strXML.IndexOf("</" + strTag, intStart);
            if (intEnd < 0)
                return "";

            intLength = intEnd - intStart;

            return strXML.Substring(intStart, intLength);
        }
    }


    //  Holds activity statistics for channels
    public class ChannelStats
    {
        public string strCallsign;
        public int intNumFail;
        public int intNumSuccess;
        public int intNumIncoming;
        public string strLastCall;
        public string strLastSuccess;
        public string strLastFail;

        public DateTime GetLastCall()
        {
            return ParseNetworkDate(strLastCall);
        }

        public void SetLastCall(DateTime dttValue)
        {
            strLastCall = FormatNetworkDate(dttValue);
        }

        public DateTime GetLastSuccess()
        {
            return ParseNetworkDate(strLastSuccess);
        }

        public void SetLastSuccess(DateTime dttValue)
        {
            strLastSuccess = FormatNetworkDate(dttValue);
        }

        public DateTime GetLastFail()
        {
            return ParseNetworkDate(strLastFail);
        }

        public void SetLastFail(DateTime dttValue)
        {
            strLastFail = FormatNetworkDate(dttValue);
        }

        public ChannelStats()
        {
            strCallsign = "";
            intNumFail = 0;
            intNumSuccess = 0;
            intNumIncoming = 0;
            SetLastCall(DateTime.MinValue);
            SetLastSuccess(DateTime.MinValue);
            SetLastFail(DateTime.MinValue);
        }

        private string FormatNetworkDate(DateTime dttDateTime)
        {
            // Formats a DateTime to "yyyyMMddHHmmss"

            return dttDateTime.ToString("yyyyMMddHHmmss");
        }

        private DateTime ParseNetworkDate(string strDate)
        {
            // String must be 14 bytes long

            if (strDate != null && strDate.Length == 14)
            {
                // Try to parse the date
                try
                {
                    DateTime dttReturn;
                    CultureInfo cinfo = CultureInfo.InvariantCulture;
                    dttReturn = DateTime.ParseExact(strDate, "yyyyMMddHHmmss", cinfo);
                    return dttReturn;
                }
                catch
                {
                    // Sink
                }
            }

            // In the case of an error, just return the minimum date

            return DateTime.MinValue;

        }
    }

    public class RMSAccess
    {
        public string strSource = "";
        public string strDestination = "";
        public bool blnAccessible;
        public bool blnHaveChannels;
        public bool blnRMSRelayRunning;
        public bool blnIsHybridStation;     // Standard non-RMS Express CMS Access Point
        public int intNumHops;
        public bool blnManualForwarding;
        public double dblDelayMinutes;
    }

    //  Holds the set of parameters that RMS Relay will send across the HF
    //  network to all of its peers to keep them in sync

    public class NetworkUpdateParameters
    {
        public NetworkUpdateParameters()
        {
            strSiteCallsign = "";
            strFromCallsign = "";
            strCallsign = "";
            strServiceCodes = "";
            strChannelHash = "";
            strMPSHash = "";
            strNetParamHash = "";
            strProgramVerHash = "";
            strPasswordHash = "";
            strPasswordHashcodesHash = "";
            strPasswordChallenge = "";
            strGroupAddressHash = "";
            strErrorMessage = "";
        }

        public string strSiteCallsign = "";         // The RMS Relay issuing this data
        public string strFromCallsign = "";         // The RMS Callsign that sent this
        public string strCallsign = "";             // Always prefixed by "*Update "
        public string strServiceCodes = "";         // The types of traffic we can forward
        public string strChannelHash = "";          
        public string strMPSHash = "";
        public string strNetParamHash = "";
        public string strProgramVerHash = "";
        public string strPasswordHash = "";         // Current forwarding passwords
        public string strPasswordHashcodesHash ="";
        public string strPasswordChallenge = "";
        public string strGroupAddressHash = "";
        public string strErrorMessage = "";
    }

    public enum ChannelTypeSet { PactorOnly = 0, HFchannels = 1, AllChannels = 2 };

    public class PathQualityClass
    {
        public int m_intMinPathQuality;
        public int m_intMinPathReliability;

        public PathQualityClass()
        {
            m_intMinPathQuality = 0;
            m_intMinPathReliability = 0;
        }
    }

    public class RoutingParamClass
    {
        public double m_dblHopDelay;
        public double m_dblSysHopDelay;
        public bool m_blnRadioOnlyEndpoint;
        public bool m_blnNoCMSForwarding;


        public RoutingParamClass()
        {
        }
    }

    public enum BlockReason { PreviousPath, Excluded, ExcludedOther, Unreachable, Busy, Any };

    public class ReceivingRMS
    {
        public string strGridsquare = "";
        public int intMaxPactorLevel;
        public int intProtocols;         // Bit-set: (1) Pactor, (2) Varascan, (4) Vara FM
    }

    public class ReceivingChannel
    {
        public string strServiceCode = "";
        public int intPactorMode;
        public string strHours = "";
        public string strGridsquare = "";
        public string strOptions = "";
    }

    public class BlockClass
    {
        public BlockReason m_enmReason;
        public string m_strItem;
        public double m_dblDelay = 9999.0;
        public int m_intFailureCount;
        public DateTime m_dttTime;
        public DateTime m_dttExpiration;

        //  Constructor
        public BlockClass(string strItem, BlockReason enmReason, double dblDelay = 9999.0, int intFailureCount = 0)
        {
            m_strItem = strItem;
            m_enmReason = enmReason;
            m_dblDelay = dblDelay;
            m_intFailureCount = intFailureCount;
            m_dttTime = DateTime.UtcNow;
            m_dttExpiration = DateTime.UtcNow;
        }
    }

    public class GroupAddressClass
    {
        public string m_strCallsign;
        public List<string> m_lstAddress;
        public string m_strSubjectFilter;
        public string m_strEnteredBy;

        public GroupAddressClass()
        {
            m_lstAddress = new List<string>();
        }
    }

    public class ChannelDescriptor
    {
        public string m_strCallsign;
        public string m_strFrequency;
        public int m_intPactorMode;
        public int[] m_intPathQuality;
        public int[] m_intPathReliability;

        public ChannelDescriptor()
        {
            m_strCallsign = "";
            m_strFrequency = "";
            m_intPactorMode = 0;
            m_intPathQuality = new int[24];
            m_intPathReliability = new int[24];
        }
    }

    //  For possibly overriding propagation prediction

    public class PropOverride
    {
        public string strFrequency;
        public int intPathQuality;

        public PropOverride()
        {
            strFrequency = "";
            intPathQuality = 0;
        }
    }

    public class RMSnode
    {
        public string m_strCallsign;      // Callsign of this node
        public string m_strFrequency;     // Frequency in MHz (or appropriately-typed text)
        public int m_intBestHop;          // Relationship of this node to the start
        public int m_intPreviousNode;     // Tells where to go to get to the start
        public double m_dblTransmissionDelay;   // Delay for above frequency & mode, minutes
        public double m_dblDelay;               // Delay allowing for previous delays, minutes
        public double m_dblStartDelay;          // Estimated delay to startup 
        public double m_dblFreq;          // Center frequency in KHz, usually for HF access
        public DateTime m_dttStartTime;   // When to start the radio
        public int m_intPactorMode;      // Mode code from objNewHop.intMode. For HF frequencies.
        public int m_intPathQuality;      // 0..99
        public int m_intPathReliability;  // 0..99
        public bool m_Visited;            // True if visited by algorithm

        public RMSnode()
        {
            m_strCallsign = "";
            m_strFrequency = "";
            m_intBestHop = -1;          // Unknown
            m_intPreviousNode = -1;     // Unknown
            m_dblDelay = 9999.0;
            m_dblTransmissionDelay = 9999.0;
            m_dblStartDelay = 9999.0;
            m_dblFreq = 0.0;
            m_intPactorMode = 0;
            m_intPathQuality = 0;
            m_intPathReliability = 0;
            m_Visited = false;
        }

        public RMSnode(RMSnode objFrom)        // Copy constructor
        {
            m_strCallsign = objFrom.m_strCallsign;
            m_strFrequency = objFrom.m_strFrequency;
            m_intBestHop = objFrom.m_intBestHop;
            m_intPreviousNode = objFrom.m_intPreviousNode;
            m_dblDelay = objFrom.m_dblDelay;
            m_dblTransmissionDelay = objFrom.m_dblTransmissionDelay;
            m_dblStartDelay = objFrom.m_dblStartDelay;
            m_dblFreq = objFrom.m_dblFreq;
            m_dttStartTime = objFrom.m_dttStartTime;
            m_intPactorMode = objFrom.m_intPactorMode;
            m_intPathQuality = objFrom.m_intPathQuality;
            m_intPathReliability = objFrom.m_intPathReliability;
            m_Visited = objFrom.m_Visited;
        }

        public RMSnode(RouteHop objHop)         // Route Hop Constructor
        {
            m_strCallsign = objHop.m_strDest;
            m_intBestHop = -1;
            m_intPreviousNode = -1;
            m_dblDelay = objHop.m_dblDelay;
            m_dblTransmissionDelay = objHop.m_dblTransmissionDelay;
            m_dblStartDelay = objHop.m_dblStartDelay;
            m_dblFreq = objHop.m_dblFreq;
            m_strFrequency = FormatDouble(objHop.m_dblFreq, 7, 2, true);
            m_intPactorMode = objHop.m_intPactorMode;
            m_intPathQuality = objHop.m_intPathQuality;
            m_intPathReliability = objHop.m_intPathReliability;
            m_Visited = true;
        }

        private string FormatDouble(double dblValue, int intTotalWidth, int intDecPlaces, bool blnForceDecimal = false)
        {
            string strDouble = dblValue.ToString("F" + intDecPlaces.ToString()).Replace(',', '.');
            if (intDecPlaces == 0 & blnForceDecimal == true)
                strDouble = strDouble + ".";
            return strDouble.PadLeft(intTotalWidth);
        }
    }

    public class RouteHop
    {
        public string m_strSource;
        public string m_strDest;
        public double m_dblFreq;
        public double m_dblStartDelay;
        public double m_dblDelay;
        public double m_dblTransmissionDelay;
        public int m_intPactorMode;
        public int m_intPathQuality;
        public int m_intPathReliability;

        //  Constructor

        public RouteHop(string strSource = "")
        {
            m_strSource = strSource;
            m_strDest = "";
            m_dblFreq = 0.0;
            m_dblStartDelay = 0.0;
            m_dblDelay = 9999.0;
            m_dblTransmissionDelay = 9999.0;
            m_intPactorMode = 0;
            m_intPathQuality = 0;
            m_intPathReliability = 0;
        }

        //  Copy Constructor

        public RouteHop(RouteHop objHop)
        {
            m_strSource = objHop.m_strSource;
            m_strDest = objHop.m_strDest;
            m_dblFreq = objHop.m_dblFreq;
            m_dblStartDelay = objHop.m_dblStartDelay;
            m_dblDelay = objHop.m_dblDelay;
            m_dblTransmissionDelay = objHop.m_dblTransmissionDelay;
            m_intPactorMode = objHop.m_intPactorMode;
            m_intPathQuality = objHop.m_intPathQuality;
            m_intPathReliability = objHop.m_intPathReliability;
        }
    }

    public class FrequencyRange
    {
        public double m_dblLowRange;
        public double m_dblHighRange;
    }

    public class PactorForwardingLevels
    {
        public int m_MinFwdPactorLevel = 2;
        public int m_MaxFwdPactorLevel = 4;
        public bool m_HavePactorLevels;

        public PactorForwardingLevels()
        {

        }
    }

    public class ForwardingProtocols
    {
        public int m_ProtocolsAllowed;
        public int m_ProtocolChannels;
        public bool m_AllowedProtocolsSpecified; 
        public bool m_VaraRegistered;

        public ForwardingProtocols()
        {

        }
    }
}
