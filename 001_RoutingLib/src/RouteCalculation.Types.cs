/*
 * Declares the data shapes the routing code passes around, plus a few small helpers. Inside the
 * partial RouteCalculation class are private types for band-failure holds, station health
 * snapshots and cached station lists, along with a tag-content reader for XML text. The public
 * read-only event-argument classes report health and band-hold transitions, and their constructors
 * are internal to the assembly. The plain holders cover channels, call statistics, graph nodes,
 * hops and blocks. ChannelStats keeps its timestamps as 14-digit strings behind typed Get/Set
 * pairs, and an RMSnode can be built from a RouteHop, with its frequency turned into text.
 */
using System;
using System.Numerics;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        /// <summary>
        /// Mutable record of repeated connection failures from one reporting station to one
        /// destination on one band, plus the start and end of any hold. The empty constructor
        /// leaves the strings null, the numbers zero and every DateTime at DateTime.MinValue until
        /// a caller fills them in.
        /// </summary>
        private class BandFailureState
        {
            public string ReportingCallsign;
            public string DestinationCallsign;
            public int BandMHz;
            public int ConsecutiveFailures;
            public DateTime LastFailureUtc;
            /// <summary>
            /// Stored as a double in kHz, separate from the integer BandMHz, so the exact frequency
            /// of the last failure is kept alongside its band.
            /// </summary>
            public double LastFailureFrequencyKHz;
            public DateTime HoldStartedUtc;
            public DateTime HoldUntilUtc;

            public BandFailureState()
            {
            }
        }

        /// <summary>
        /// Immutable snapshot of one health judgement: the private setters are only assigned in the
        /// constructor, so a held instance never changes.
        /// </summary>
        private sealed class StationHealthEvaluation
        {
            public StationHealthState State { get; private set; }
            public int Penalty { get; private set; }
            public int FailingDestinationPaths { get; private set; }
            public long ConsecutiveFailures { get; private set; }
            public long OutgoingFailures { get; private set; }
            public DateTime LastOutgoingSuccessUtc { get; private set; }
            public DateTime LastFailureUtc { get; private set; }
            public DateTime EvaluationTimeUtc { get; private set; }

            /// <summary>
            /// Copies every argument straight into its property with no validation or clamping, so
            /// range and consistency checks are up to the caller.
            /// </summary>
            public StationHealthEvaluation(
                StationHealthState enmState,
                int intPenalty,
                int intFailingDestinationPaths,
                long lngConsecutiveFailures,
                long lngOutgoingFailures,
                DateTime dttLastOutgoingSuccessUtc,
                DateTime dttLastFailureUtc,
                DateTime dttEvaluationTimeUtc)
            {
                State = enmState;
                Penalty = intPenalty;
                FailingDestinationPaths = intFailingDestinationPaths;
                ConsecutiveFailures = lngConsecutiveFailures;
                OutgoingFailures = lngOutgoingFailures;
                LastOutgoingSuccessUtc = dttLastOutgoingSuccessUtc;
                LastFailureUtc = dttLastFailureUtc;
                EvaluationTimeUtc = dttEvaluationTimeUtc;
            }
        }

        /// <summary>
        /// Plain field holder; the empty constructor leaves all strings null and m_intMode zero.
        /// </summary>
        public class clsChannel
        {
            public string m_strCallsign;
            public string m_strBaseCallsign;
            public int m_intMode;
            public string m_strServiceCode;

            //-----------------construct the object-------------------------//
            public clsChannel()
            {

            }
        }

        //----------Structure for RMS Relay Version Info-----------------//
        public class clsRMSRelayVersion
        {
            /// <summary>
            /// The empty constructor initialises nothing, so these strings start null and
            /// m_dttLastTime starts at DateTime.MinValue.
            /// </summary>
            public string m_strCallsign;
            public string m_strVersion;
            public string m_strOptions;
            public string m_strServiceCodes;
            public DateTime m_dttLastTime;
            public string m_strGridSquare;
            public clsRMSRelayVersion()
            {
            }
        }

        /// <summary>
        /// The string argument is marshalled as a null-terminated ANSI string and the StdCall
        /// convention must match the native export. The IntPtr comes back raw, and the delegate
        /// does not turn it into managed data.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        private delegate IntPtr Predict([MarshalAs(UnmanagedType.LPStr)] string strInputparam);

        /// <summary>
        /// Value type, so assignment and passing copy both fields; a default instance has range and
        /// bearing zero.
        /// </summary>
        public struct RangeBearing
        {
            public int m_intRange;
            public int m_intBearing;
        }

        /// <summary>
        /// The values are set explicitly, so each member keeps its integer even if the members are
        /// reordered.
        /// </summary>
        private enum RouteDestinationType
        {
            Specific = 0,
            Hybrid = 1,
            Master = 2,
            Cms = 3
        }

        /// <summary>
        /// Pairs the full station list with a per-service-code lookup in one object.
        /// </summary>
        private sealed class RMSListCache
        {
            public readonly List<string> lstAllRMS;
            public readonly Dictionary<string, List<string>> dicRMSByServiceCode;

            /// <summary>
            /// Stores the caller's references without copying, so later edits to either collection
            /// through the caller's references show up here. The readonly modifier stops
            /// reassignment, not mutation.
            /// </summary>
            public RMSListCache(List<string> lstRMS, Dictionary<string, List<string>> dicServiceCodes)
            {
                lstAllRMS = lstRMS;
                dicRMSByServiceCode = dicServiceCodes;
            }
        }

        /// <summary>
        /// Returns the raw text between the first opening tag and its closing tag, or "" when any
        /// part is missing. For "&lt;a x='1'&gt;hello&lt;/a&gt;" and tag "a", the opening match is
        /// at 0, '&gt;' is at 8, content starts at 9, "&lt;/a" is at 14, so 5 characters "hello"
        /// come back.
        /// </summary>
        private string GetXMLfield(string strXML, string strTag)
        {
            // Only the prefix "<" + tag is matched, so the first element whose name begins with
            // the tag text is the one used.
            int intOpen = strXML.IndexOf("<" + strTag);
            if (intOpen < 0)
                return "";
            // Skips any attributes by moving to the '>' that ends the opening tag.
            intOpen = strXML.IndexOf('>', intOpen + 1);
            if (intOpen < 0)
                return "";
            intOpen += 1;
            // The closing-tag search starts after the opening tag, so the result runs up to the
            // first matching close and keeps any inner markup verbatim.
            int intClose = strXML.IndexOf("</" + strTag, intOpen);
            if (intClose < 0)
                return "";
            int intLength = intClose - intOpen;
            return strXML.Substring(intOpen, intLength);
        }
    }

    /// <summary>
    /// Explicit numbers pin each reason to a fixed integer.
    /// </summary>
    public enum BlockReason
    {
        PreviousPath = 0,
        Excluded = 1,
        ExcludedOther = 2,
        Unreachable = 3,
        Busy = 4,
        Any = 5
    }

    /// <summary>
    /// Numerically Degraded (3) is above Severe (2), so comparing the underlying values does not
    /// follow the order the names might suggest.
    /// </summary>
    public enum StationHealthState
    {
        Normal = 0,
        Early = 1,
        Severe = 2,
        Degraded = 3
    }

    public enum BandHoldChangeType
    {
        Started = 0,
        Released = 1
    }

    /// <summary>
    /// Includes None as well as the two concrete release reasons.
    /// </summary>
    public enum BandHoldReleaseReason
    {
        None = 0,
        LinkSuccess = 1,
        Expired = 2
    }

    /// <summary>
    /// Read-only to event handlers: setters are private and the constructor is internal, so only
    /// this assembly can create instances.
    /// </summary>
    public sealed class StationHealthChangedEventArgs : EventArgs
    {
        public string Callsign { get; private set; }
        public StationHealthState PreviousState { get; private set; }
        public StationHealthState CurrentState { get; private set; }
        public int PreviousPenalty { get; private set; }
        public int CurrentPenalty { get; private set; }
        public int FailingDestinationPaths { get; private set; }
        public long ConsecutiveFailures { get; private set; }
        public long OutgoingFailures { get; private set; }
        public DateTime LastOutgoingSuccessUtc { get; private set; }
        public DateTime LastFailureUtc { get; private set; }
        public DateTime EvaluationTimeUtc { get; private set; }
        public bool IsInitialEvaluation { get; private set; }

        /// <summary>
        /// Stores each argument unchanged. Previous and current state and penalty are passed in
        /// together, so a handler can see the change without keeping history.
        /// </summary>
        internal StationHealthChangedEventArgs(
            string strCallsign,
            StationHealthState enmPreviousState,
            StationHealthState enmCurrentState,
            int intPreviousPenalty,
            int intCurrentPenalty,
            int intFailingDestinationPaths,
            long lngConsecutiveFailures,
            long lngOutgoingFailures,
            DateTime dttLastOutgoingSuccessUtc,
            DateTime dttLastFailureUtc,
            DateTime dttEvaluationTimeUtc,
            bool blnInitialEvaluation)
        {
            Callsign = strCallsign;
            PreviousState = enmPreviousState;
            CurrentState = enmCurrentState;
            PreviousPenalty = intPreviousPenalty;
            CurrentPenalty = intCurrentPenalty;
            FailingDestinationPaths = intFailingDestinationPaths;
            ConsecutiveFailures = lngConsecutiveFailures;
            OutgoingFailures = lngOutgoingFailures;
            LastOutgoingSuccessUtc = dttLastOutgoingSuccessUtc;
            LastFailureUtc = dttLastFailureUtc;
            EvaluationTimeUtc = dttEvaluationTimeUtc;
            IsInitialEvaluation = blnInitialEvaluation;
        }
    }

    /// <summary>
    /// Carries both the hold window (start and until) and the moment of this particular transition,
    /// so one type serves Started and Released events.
    /// </summary>
    public sealed class BandHoldChangedEventArgs : EventArgs
    {
        public string ReportingCallsign { get; private set; }
        public string DestinationCallsign { get; private set; }
        public int BandMHz { get; private set; }
        public double TriggerFrequencyKHz { get; private set; }
        public int FailureThreshold { get; private set; }
        public double HoldMinutes { get; private set; }
        public DateTime HoldStartedUtc { get; private set; }
        public DateTime HoldUntilUtc { get; private set; }
        public DateTime TransitionTimeUtc { get; private set; }
        public BandHoldChangeType ChangeType { get; private set; }
        public BandHoldReleaseReason ReleaseReason { get; private set; }

        /// <summary>
        /// Assigns each argument unchanged with no checks; the constructor is internal, so
        /// instances come only from inside the assembly.
        /// </summary>
        internal BandHoldChangedEventArgs(
            string strReportingCallsign,
            string strDestinationCallsign,
            int intBandMHz,
            double dblTriggerFrequencyKHz,
            int intFailureThreshold,
            double dblHoldMinutes,
            DateTime dttHoldStartedUtc,
            DateTime dttHoldUntilUtc,
            DateTime dttTransitionTimeUtc,
            BandHoldChangeType enmChangeType,
            BandHoldReleaseReason enmReleaseReason)
        {
            ReportingCallsign = strReportingCallsign;
            DestinationCallsign = strDestinationCallsign;
            BandMHz = intBandMHz;
            TriggerFrequencyKHz = dblTriggerFrequencyKHz;
            FailureThreshold = intFailureThreshold;
            HoldMinutes = dblHoldMinutes;
            HoldStartedUtc = dttHoldStartedUtc;
            HoldUntilUtc = dttHoldUntilUtc;
            TransitionTimeUtc = dttTransitionTimeUtc;
            ChangeType = enmChangeType;
            ReleaseReason = enmReleaseReason;
        }
    }

    /// <summary>
    /// Both minimums start at zero.
    /// </summary>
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

    //----------------Structures used for routing--------------------------------------//
    public class RoutingParamClass
    {
        /// <summary>
        /// The constructor assigns nothing, so the two delays start at 0.0 and both flags start
        /// false.
        /// </summary>
        public double m_dblHopDelay;
        public double m_dblSysHopDelay;
        public bool m_blnRadioOnlyEndpoint;
        public bool m_blnNoCMSForwarding;
        public RoutingParamClass()
        {

        }
    }
    //----------Structure for parameters used in a network update-----------------//
    public class NetworkUpdateParameters
    {
        /// <summary>
        /// Every string starts as "" rather than null, so reading or concatenating an untouched
        /// field does not need a null check.
        /// </summary>
        public string strSiteCallsign = "";
        public string strFromCallsign = "";
        public string strCallsign = "";
        public string strServiceCodes = "";

        public string strChannelHash = "";
        public string strMPSHash = "";
        public string strNetParamHash = "";
        public string strProgramVerHash = "";

        public string strPasswordHash = "";
        public string strPasswordHashcodesHash = "";
        public string strPasswordChallenge = "";

        public string strGroupAddressHash = "";


        public string strErrorMessage = "";
    }
    //--------------- Structure for Channel Statistics ----------------------//
    public class ChannelStats
    {
        /// <summary>
        /// Call counters and timestamps for one reporting station talking to one other station.
        /// Timestamps are kept as strings and should be read and written through the Get/Set
        /// methods below, which convert them.
        /// </summary>
        public string strReportingCallsign;
        public string strOtherCallsign;
        public int intNumFail;
        public int intNumSuccess;
        public int intNumIncoming;
        public int intConsecutiveOutgoingFail;
        public string strLastCall;
        public string strLastSuccess;
        public string strLastOutgoingSuccess;
        public string strLastIncomingSuccess;
        public string strLastFail;

        /// <summary>
        /// Writes year, month, day, hour, minute and second as 14 digits with no separators; the
        /// DateTime's Kind is not recorded, so the value is written as given.
        /// </summary>
        private string FormatNetworkDate(DateTime dttDateTime)
        {
            return dttDateTime.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Only 14-character input is attempted, and any parse failure is swallowed. Both cases
        /// return DateTime.MinValue, which the getters treat as "no time known".
        /// </summary>
        private DateTime ParseNetworkDate(string strDate)
        {
            if (strDate != null && strDate.Length == 14)
            {
                try
                {
                    CultureInfo invariantCulture = CultureInfo.InvariantCulture;
                    DateTime dttDate = DateTime.ParseExact(strDate, "yyyyMMddHHmmss", invariantCulture);
                    // Whatever the stored text was, the result is tagged as UTC.
                    return DateTime.SpecifyKind(dttDate, DateTimeKind.Utc);
                }
                catch
                {
                }
            }

            return DateTime.MinValue;
        }

        /// <summary>
        /// Returns DateTime.MinValue when the stored string is null, the wrong length or
        /// unparseable.
        /// </summary>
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

        /// <summary>
        /// Falls back when no separate outgoing timestamp is stored. For example, with
        /// strLastOutgoingSuccess unparseable, intNumSuccess 5 and intNumIncoming 2, the count test
        /// is true, so the general last-success time is returned.
        /// </summary>
        public DateTime GetLastOutgoingSuccess()
        {
            DateTime dttDate = ParseNetworkDate(strLastOutgoingSuccess);
            // DateTime equality ignores Kind, so the UTC-tagged MinValue produced by parsing still
            // compares equal to DateTime.MinValue here.
            if (dttDate != DateTime.MinValue)
                return dttDate;

            if (intNumSuccess > intNumIncoming)
                return GetLastSuccess();

            return DateTime.MinValue;
        }

        public void SetLastOutgoingSuccess(DateTime dttValue)
        {
            strLastOutgoingSuccess = FormatNetworkDate(dttValue);
        }

        /// <summary>
        /// Same fallback as the outgoing getter, but it needs only one recorded incoming call. With
        /// intNumIncoming 1 and no stored incoming timestamp, the general last-success time is
        /// returned.
        /// </summary>
        public DateTime GetLastIncomingSuccess()
        {
            DateTime dttDate = ParseNetworkDate(strLastIncomingSuccess);
            if (dttDate != DateTime.MinValue)
                return dttDate;

            if (intNumIncoming > 0)
                return GetLastSuccess();

            return DateTime.MinValue;
        }

        public void SetLastIncomingSuccess(DateTime dttValue)
        {
            strLastIncomingSuccess = FormatNetworkDate(dttValue);
        }

        public DateTime GetLastFail()
        {
            return ParseNetworkDate(strLastFail);
        }

        public void SetLastFail(DateTime dttValue)
        {
            strLastFail = FormatNetworkDate(dttValue);
        }


        /// <summary>
        /// The timestamps are set through the setters with DateTime.MinValue. That text parses back
        /// to MinValue, so a fresh object reports every time as unknown, while the string fields
        /// hold 14 characters rather than null.
        /// </summary>
        public ChannelStats()
        {
            strReportingCallsign = "";
            strOtherCallsign = "";
            intNumFail = 0;
            intNumSuccess = 0;
            intNumIncoming = 0;
            intConsecutiveOutgoingFail = 0;
            SetLastCall(DateTime.MinValue);
            SetLastSuccess(DateTime.MinValue);
            SetLastOutgoingSuccess(DateTime.MinValue);
            SetLastIncomingSuccess(DateTime.MinValue);
            SetLastFail(DateTime.MinValue);

        }
    }


    /// <summary>
    /// No constructor, so the strings start null and the counts start at zero; the timestamps are
    /// raw strings with no conversion helpers here.
    /// </summary>
    public class ChannelStatsOld
    {
        public string strCallsign;
        public int intNumFail;
        public int intNumSuccess;
        public int intNumIncoming;
        public string strLastCall;
        public string strLastSuccess;
        public string strLastFail;
    }

    /// <summary>
    /// dblDelayMinutes has no initializer, so it starts at 0.0; every other field is given an
    /// explicit starting value.
    /// </summary>
    public class RMSAccess
    {
        public bool blnAccessible = false;
        public bool blnHaveChannels = false;
        public bool blnRMSRelayRunning = false;
        public bool blnIsHybridStation = false;
        public bool blnManualForwarding = false;
        public int intNumHops = 0;
        public double dblDelayMinutes;

        public string strSource = "";
        public string strDestination = "";
    }

    /// <summary>
    /// Starts with an empty gridsquare and zero level and protocols.
    /// </summary>
    public class ReceivingRMS
    {
        public string strGridsquare = "";
        public int intMaxPactorLevel = 0;
        public int intProtocols = 0;
    }

    public class ReceivingChannel
    {
        /// <summary>
        /// Every field has an initializer, so a new instance holds "" or 0, never null.
        /// </summary>
        public string strGridsquare = "";
        public int intPactorMode = 0;
        public string strHours = "";
        public string strOptions = "";
        public string strServiceCode = "";
    }

    public class GroupAddressClass
    {
        public string m_strCallsign; //Callsign receiving mail addressed from this callsign
        public List<string> m_lstAddress; //Callsigns assigned to this callsign.
        /// <summary>
        /// Only the address list is created by the constructor; this and m_strEnteredBy stay null
        /// until assigned.
        /// </summary>
        public string m_strSubjectFilter;
        public string m_strEnteredBy;

        public GroupAddressClass()
        {
            m_lstAddress = new List<string>();
        }
    }

    public class ChannelDescriptor
    {
        /// <summary>
        /// Both arrays are created with exactly 24 entries, indices 0 to 23, all zero; an index
        /// outside that range throws IndexOutOfRangeException.
        /// </summary>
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


    } //ChannelDescriptor

    public class PropOverride
    {
        /// <summary>
        /// Both fields get an empty or zero value in the constructor.
        /// </summary>
        public string strFrequency;
        public int intPathQuality;

        public PropOverride()
        {
            strFrequency = "";
            intPathQuality = 0;
        }
    }//PropOverride

    public class RMSnode
    {
        /// <summary>
        /// One node of the route graph, carrying the accumulated delay, cost and risk to reach it,
        /// plus the per-hop breakdown of the hop that reached it.
        /// </summary>
        public string m_strCallsign;
        public string m_strFrequency;
        public string m_strGridSquare;
        public string m_strSelectedRoutePath;
        public int m_intBestHop;
        public int m_intPreviousNode;
        public double m_dblDelay;
        public double m_dblRouteCost;
        public int m_intReliabilityRisk;
        public int m_intRadioHopCount;
        public double m_dblTransmissionDelay;
        public double m_dblStartDelay;
        public double m_dblFreq;
        public DateTime m_dttStartTime;
        public int m_intPactorMode; //2 = Pactor-2  3=Pactor-3  4=Pactor-4  8=Robust Packet
        public int m_intPathQuality;
        public int m_intPathReliability;
        public int m_intHistoryBias;
        public int m_intAdjustedPathQuality;
        public int m_intHopReliabilityRisk;
        public double m_dblHopElapsedTime;
        public double m_dblPropagationWait;
        public double m_dblHoldWait;
        public double m_dblConnectionOverhead;
        public double m_dblAutomaticForwardingDelay;
        public double m_dblManualForwardingDelay;
        public double m_dblAdditionalForwardingDelay;
        public double m_dblCoLocatedTransferDelay;
        public double m_dblSelectionScore;
        /// <summary>
        /// Set false by the default constructor, true when built from a RouteHop, and copied as-is
        /// by the copy constructor.
        /// </summary>
        public bool m_Visited;

        /// <summary>
        /// The accumulated delay, cost, start delay and selection score start at 9999, and
        /// reliability risk and radio hop count start at int.MaxValue. The per-hop breakdown fields
        /// start at zero, and both index links start at -1.
        /// </summary>
        public RMSnode()
        {
            m_strCallsign = "";
            m_strFrequency = "";
            m_strGridSquare = "";
            m_strSelectedRoutePath = "";
            m_intBestHop = -1;
            m_intPreviousNode = -1;
            m_dblDelay = 9999;
            m_dblRouteCost = 9999;
            m_intReliabilityRisk = int.MaxValue;
            m_intRadioHopCount = int.MaxValue;
            m_dblTransmissionDelay = 9999;
            m_dblStartDelay = 9999;
            m_dblFreq = 0;
            m_intPactorMode = 0;
            m_intPathQuality = 0;
            m_intPathReliability = 0;
            m_intHistoryBias = 0;
            m_intAdjustedPathQuality = 0;
            m_intHopReliabilityRisk = 0;
            m_dblHopElapsedTime = 0;
            m_dblPropagationWait = 0;
            m_dblHoldWait = 0;
            m_dblConnectionOverhead = 0;
            m_dblAutomaticForwardingDelay = 0;
            m_dblManualForwardingDelay = 0;
            m_dblAdditionalForwardingDelay = 0;
            m_dblCoLocatedTransferDelay = 0;
            m_dblSelectionScore = 9999;
            m_Visited = false;
        }

        /// <summary>
        /// Field-by-field copy, including m_dttStartTime and m_Visited; string fields share the
        /// same instances.
        /// </summary>
        public RMSnode(RMSnode objFrom)
        {
            m_strCallsign = objFrom.m_strCallsign;
            m_strFrequency = objFrom.m_strFrequency;
            m_strGridSquare = objFrom.m_strGridSquare;
            m_strSelectedRoutePath = objFrom.m_strSelectedRoutePath;
            m_intBestHop = objFrom.m_intBestHop;
            m_intPreviousNode = objFrom.m_intPreviousNode;
            m_dblDelay = objFrom.m_dblDelay;
            m_dblRouteCost = objFrom.m_dblRouteCost;
            m_intReliabilityRisk = objFrom.m_intReliabilityRisk;
            m_intRadioHopCount = objFrom.m_intRadioHopCount;
            m_dblTransmissionDelay = objFrom.m_dblTransmissionDelay;
            m_dblStartDelay = objFrom.m_dblStartDelay;
            m_dblFreq = objFrom.m_dblFreq;
            m_dttStartTime = objFrom.m_dttStartTime;
            m_intPactorMode = objFrom.m_intPactorMode;
            m_intPathQuality = objFrom.m_intPathQuality;
            m_intPathReliability = objFrom.m_intPathReliability;
            m_intHistoryBias = objFrom.m_intHistoryBias;
            m_intAdjustedPathQuality = objFrom.m_intAdjustedPathQuality;
            m_intHopReliabilityRisk = objFrom.m_intHopReliabilityRisk;
            m_dblHopElapsedTime = objFrom.m_dblHopElapsedTime;
            m_dblPropagationWait = objFrom.m_dblPropagationWait;
            m_dblHoldWait = objFrom.m_dblHoldWait;
            m_dblConnectionOverhead = objFrom.m_dblConnectionOverhead;
            m_dblAutomaticForwardingDelay = objFrom.m_dblAutomaticForwardingDelay;
            m_dblManualForwardingDelay = objFrom.m_dblManualForwardingDelay;
            m_dblAdditionalForwardingDelay = objFrom.m_dblAdditionalForwardingDelay;
            m_dblCoLocatedTransferDelay = objFrom.m_dblCoLocatedTransferDelay;
            m_dblSelectionScore = objFrom.m_dblSelectionScore;
            m_Visited = objFrom.m_Visited;
        }

        /// <summary>
        /// Builds a node already marked visited from a hop, and m_strSource is not carried over.
        /// m_dttStartTime stays DateTime.MinValue, and m_dblSelectionScore is reset to 9999 instead
        /// of copied.
        /// </summary>
        public RMSnode(RouteHop objHop)
        {
            m_strCallsign = objHop.m_strDest;
            m_strGridSquare = objHop.m_strGridSquare;
            m_strSelectedRoutePath = "";
            m_intBestHop = -1;
            m_intPreviousNode = -1;
            m_dblDelay = objHop.m_dblDelay;
            m_dblRouteCost = objHop.m_dblRouteCost;
            m_intReliabilityRisk = objHop.m_intReliabilityRisk;
            m_intRadioHopCount = objHop.m_intRadioHopCount;
            m_dblTransmissionDelay = objHop.m_dblTransmissionDelay;
            m_dblStartDelay = objHop.m_dblStartDelay;
            m_dblFreq = objHop.m_dblFreq;
            // Formats with two decimals, padded to width 7. For example, 14.1 gives "14.10" padded
            // to "  14.10", while a value needing more than 7 characters is returned unpadded.
            m_strFrequency = FormatDouble(objHop.m_dblFreq, 7, 2, true);
            m_intPactorMode = objHop.m_intPactorMode;
            m_intPathQuality = objHop.m_intPathQuality;
            m_intPathReliability = objHop.m_intPathReliability;
            m_intHistoryBias = objHop.m_intHistoryBias;
            m_intAdjustedPathQuality = objHop.m_intAdjustedPathQuality;
            // Taken from the hop's own m_intHopReliabilityRisk, not from its accumulated
            // m_intReliabilityRisk.
            m_intHopReliabilityRisk = objHop.m_intHopReliabilityRisk;
            // Taken from the hop's own m_dblHopElapsedTime, not from its m_dblDelay.
            m_dblHopElapsedTime = objHop.m_dblHopElapsedTime;
            m_dblPropagationWait = objHop.m_dblPropagationWait;
            m_dblHoldWait = objHop.m_dblHoldWait;
            m_dblConnectionOverhead = objHop.m_dblConnectionOverhead;
            m_dblAutomaticForwardingDelay = objHop.m_dblAutomaticForwardingDelay;
            m_dblManualForwardingDelay = objHop.m_dblManualForwardingDelay;
            m_dblAdditionalForwardingDelay = objHop.m_dblAdditionalForwardingDelay;
            m_dblCoLocatedTransferDelay = objHop.m_dblCoLocatedTransferDelay;
            m_dblSelectionScore = 9999;
            m_Visited = true;
        }

        /// <summary>
        /// The "F" format follows the current culture, so a decimal comma is turned into '.' to
        /// give the same text everywhere. PadLeft only adds spaces and never truncates.
        /// </summary>
        private string FormatDouble(double dblValue, int intTotalWidth, int intDecPlaces, bool blnForceDecimal = false)
        {
            string strUnpadded = dblValue.ToString("F" + intDecPlaces.ToString()).Replace(',', '.');
            // Only applies when no decimals are asked for: 7.0 with 0 places and the flag set
            // gives "7." before padding.
            if (intDecPlaces == 0 & blnForceDecimal == true)
                strUnpadded += ".";
            return (strUnpadded.PadLeft(intTotalWidth));
        }
    } //RMSnode

    //--------- Class for Route Hops -------------//
    public class RouteHop
    {
        /// <summary>
        /// Holds the source station; the constructor's optional argument sets it, and it defaults
        /// to "".
        /// </summary>
        public string m_strSource;
        public string m_strDest;
        public string m_strGridSquare;
        public double m_dblFreq;
        public double m_dblStartDelay;
        public double m_dblDelay;
        public double m_dblRouteCost;
        public double m_dblTransmissionDelay;
        public int m_intPactorMode;
        public int m_intPathQuality;
        public int m_intPathReliability;
        public int m_intHistoryBias;
        public int m_intReliabilityRisk;
        public int m_intRadioHopCount;
        public int m_intAdjustedPathQuality;
        public int m_intHopReliabilityRisk;
        public double m_dblHopElapsedTime;
        public double m_dblPropagationWait;
        public double m_dblHoldWait;
        public double m_dblConnectionOverhead;
        public double m_dblAutomaticForwardingDelay;
        public double m_dblManualForwardingDelay;
        public double m_dblAdditionalForwardingDelay;
        public double m_dblCoLocatedTransferDelay;
        public double m_dblSelectionScore;

        /// <summary>
        /// Unlike RMSnode, m_dblStartDelay starts at 0 here. Delay, cost and transmission delay
        /// start at 9999, and risk and radio hop count start at int.MaxValue.
        /// </summary>
        public RouteHop(string strSource = "")
        {
            m_strSource = strSource;
            m_strDest = "";
            m_strGridSquare = "";
            m_dblFreq = 0;
            m_dblStartDelay = 0;
            m_dblDelay = 9999;
            m_dblRouteCost = 9999;
            m_dblTransmissionDelay = 9999;
            m_intPactorMode = 0;
            m_intPathQuality = 0;
            m_intPathReliability = 0;
            m_intHistoryBias = 0;
            m_intReliabilityRisk = int.MaxValue;
            m_intRadioHopCount = int.MaxValue;
            m_intAdjustedPathQuality = 0;
            m_intHopReliabilityRisk = 0;
            m_dblHopElapsedTime = 0;
            m_dblPropagationWait = 0;
            m_dblHoldWait = 0;
            m_dblConnectionOverhead = 0;
            m_dblAutomaticForwardingDelay = 0;
            m_dblManualForwardingDelay = 0;
            m_dblAdditionalForwardingDelay = 0;
            m_dblCoLocatedTransferDelay = 0;
            m_dblSelectionScore = 9999;
        }

        /// <summary>
        /// Copies every field, including m_strSource and m_intHopReliabilityRisk, so the new hop
        /// matches the original exactly.
        /// </summary>
        public RouteHop(RouteHop objHop)
        {
            m_strSource = objHop.m_strSource;
            m_strDest = objHop.m_strDest;
            m_strGridSquare = objHop.m_strGridSquare;
            m_dblFreq = objHop.m_dblFreq;
            m_dblStartDelay = objHop.m_dblStartDelay;
            m_dblDelay = objHop.m_dblDelay;
            m_dblRouteCost = objHop.m_dblRouteCost;
            m_dblTransmissionDelay = objHop.m_dblTransmissionDelay;
            m_intPactorMode = objHop.m_intPactorMode;
            m_intPathQuality = objHop.m_intPathQuality;
            m_intPathReliability = objHop.m_intPathReliability;
            m_intHistoryBias = objHop.m_intHistoryBias;
            m_intReliabilityRisk = objHop.m_intReliabilityRisk;
            m_intRadioHopCount = objHop.m_intRadioHopCount;
            m_intAdjustedPathQuality = objHop.m_intAdjustedPathQuality;
            m_intHopReliabilityRisk = objHop.m_intHopReliabilityRisk;
            m_dblHopElapsedTime = objHop.m_dblHopElapsedTime;
            m_dblPropagationWait = objHop.m_dblPropagationWait;
            m_dblHoldWait = objHop.m_dblHoldWait;
            m_dblConnectionOverhead = objHop.m_dblConnectionOverhead;
            m_dblAutomaticForwardingDelay = objHop.m_dblAutomaticForwardingDelay;
            m_dblManualForwardingDelay = objHop.m_dblManualForwardingDelay;
            m_dblAdditionalForwardingDelay = objHop.m_dblAdditionalForwardingDelay;
            m_dblCoLocatedTransferDelay = objHop.m_dblCoLocatedTransferDelay;
            m_dblSelectionScore = objHop.m_dblSelectionScore;
        }


    } //RouteHop

    //--------- Class for blocking User -------------//
    public class BlockClass
    {
        /// <summary>
        /// One blocked item with its reason, delay, failure count and timing.
        /// </summary>
        public string m_strItem;
        public BlockReason m_enmReason;
        /// <summary>
        /// This initializer is always overwritten by the constructor, whose dblDelay parameter also
        /// defaults to 9999.
        /// </summary>
        public double m_dblDelay = 9999;
        public int m_intFailureCount;
        public DateTime m_dttTime;
        public DateTime m_dttExpiration;

        /// <summary>
        /// Both times come from separate DateTime.UtcNow reads, so m_dttExpiration equals or barely
        /// trails m_dttTime until a caller sets a later expiration.
        /// </summary>
        public BlockClass(string strItem, BlockReason enmReason, double dblDelay = 9999, int intFailureCount = 0)
        {
            m_strItem = strItem;
            m_enmReason = enmReason;
            m_dblDelay = dblDelay;
            m_intFailureCount = intFailureCount;

            m_dttTime = DateTime.UtcNow;

            m_dttExpiration = DateTime.UtcNow;
        }
    } //BlockClass

    public class FrequencyRange
    {
        /// <summary>
        /// Both bounds start at 0.0; nothing here checks that the low bound is below the high
        /// bound.
        /// </summary>
        public double m_dblLowRange;
        public double m_dblHighRange;
    }

    public class PactorForwardingLevels
    {
        public bool m_HavePactorLevels;
        public int m_MinFwdPactorLevel;
        public int m_MaxFwdPactorLevel;

        /// <summary>
        /// Starts with the minimum at 2 and the maximum at 4, and with m_HavePactorLevels false, so
        /// the flag shows whether the levels were ever supplied.
        /// </summary>
        public PactorForwardingLevels()
        {
            m_HavePactorLevels = false;
            m_MinFwdPactorLevel = 2;
            m_MaxFwdPactorLevel = 4;
        }
    }

    /// <summary>
    /// No explicit values, so the members number 0, 1 and 2 in declaration order.
    /// </summary>
    public enum ChannelTypeSet
    {
        PactorOnly,
        HFchannels,
        AllChannels
    }

    public class ForwardingProtocols
    {
        public int m_ProtocolsAllowed;
        public int m_ProtocolChannels;
        public bool m_AllowedProtocolsSpecified;
        public bool m_VaraRegistered;

        /// <summary>
        /// Starts with zero allowed protocols and zero protocol channels, and both flags false.
        /// </summary>
        public ForwardingProtocols()
        {
            m_ProtocolsAllowed = 0;
            m_ProtocolChannels = 0;
            m_AllowedProtocolsSpecified = false;
            m_VaraRegistered = false;
        }

    }
}
