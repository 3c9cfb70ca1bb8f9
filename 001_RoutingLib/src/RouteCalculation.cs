/*
 * Turns the stored connection history between pairs of stations into a bounded routing bias, and
 * flags stations and destinations that keep failing. ConnectionBias reads one directed record from
 * the shared dicHistory under lockHistory. It then checks a station-wide failure penalty, a
 * receive hold on the destination and a per-path failure penalty, and only then weighs decayed
 * successes against decayed failures. Station health results and receive holds are cached in
 * dictionaries that LoadCallHistory clears whenever it replaces the history. Health state changes
 * are raised as events only after the lock is released. Old-format history rows are converted to
 * UTC, completed and stored once, after which their table is dropped.
 */
using System;
using System.Collections.Generic;
using WinlinkInterop;
using XMLlib;
using System.Globalization;
using System.Collections.Concurrent;
using RMSDatabaseLib;
using System.Linq;
using MD5lib;
using System.Runtime.InteropServices;
using System.Runtime.Remoting.Messaging;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        const int intExpirationDays = 90;
        /// <summary>
        /// Tolerance for future-dated timestamps. An event more than 0.25 hours (15 minutes) ahead
        /// of now makes the penalty, health and hold checks give up rather than act on it.
        /// </summary>
        const double dblAllowedHistoryClockSkewHours = 0.25;
        /// <summary>
        /// Window after the latest failure during which the directed-path penalty, the Early and
        /// Severe station states and the receive hold stay in force. Cached Severe and Early
        /// evaluations expire after it.
        /// </summary>
        const double dblFailureHoldHours = 48.0;
        /// <summary>
        /// Longer window used for the Degraded state. A failure older than 168 hours no longer
        /// counts towards station health at all.
        /// </summary>
        const double dblDegradedFailureHoldHours = 168.0;
        /// <summary>
        /// The penalty methods return exactly this value or the intermediate one, and
        /// ConnectionBias tests for them by equality, so the two must differ from each other and
        /// from zero. This value is returned without LimitBias, so it lies below the default clamp
        /// of -15.
        /// </summary>
        const int intSevereFailureBias = -25;
        const int intIntermediateFailureBias = -10;
        /// <summary>
        /// Severe per-path rule: at least 10 outgoing attempts with a failure rate of at least
        /// 0.95, or 8 consecutive failures whatever the attempt count.
        /// </summary>
        const int intSevereMinimumAttempts = 10;
        const double dblSevereFailureRate = 0.95;
        const int intSevereConsecutiveFailures = 8;
        /// <summary>
        /// Intermediate per-path rule: at least 15 attempts with a failure rate of at least 0.9.
        /// For example, 16 failures and 1 success give 17 attempts at a rate of about 0.94, which
        /// is intermediate but not severe.
        /// </summary>
        const int intIntermediateMinimumAttempts = 15;
        const double dblIntermediateFailureRate = 0.9;
        /// <summary>
        /// Used by DecayedHistoryCount: every 30 days of age halve the weight of a counted event.
        /// </summary>
        const double dblHistoryHalfLifeDays = 30;
        const int intBandFailureThreshold = 4;
        const double dblBandFailureStreakHours = 2.0;
        const double dblBandHoldMinutes = 30.0;
        const int intMaximumBandHoldJitterSeconds = 600;

        #region <DLL Import>
        /// <summary>
        /// Win32 entry points for loading a native library at run time and resolving an export by
        /// name. The handle returned by LoadLibrary is what GetProcAddress and FreeLibrary take.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "LoadLibrary")]
        public static extern nint LoadLibrary(string dllToLoad);

        [DllImport("kernel32.dll", EntryPoint = "GetProcAddress")]
        public static extern nint GetProcAddress(nint hModule, string procedureName);

        [DllImport("kernel32.dll", EntryPoint = "FreeLibrary")]
        public static extern bool FreeLibrary(nint hModule);
        #endregion
        private nint pAddressOfFunctionToCall;
        Predict PredictFunction;

        public int PhsCount = 0;
        int intPropagationSleep;
        // supported protocols
        public const int intProtocolPactor = 1;
        public const int intProtocolVara = 16;
        /// <summary>
        /// Because the bits don't overlap, adding the values equals OR-ing them: 1 + 16 = 17 marks
        /// both protocols.
        /// </summary>
        public const int intSupportedProtocols = intProtocolPactor + intProtocolVara;
        public const int intDefaultProtocols = intProtocolPactor;

        public const double dblInfCost = 9999.0F;
        const double dblReliabilityRiskCostMinutes = 5.0;
        int intMinAutoPathReliability = 0;
        public const int intPactorLevelVara = 9;
        const int intRadioHopReliabilityRisk = 2;
        const int intDoubledHistoryBiasFloor = -8;
        const int intIntermediateHistoryRisk = 25;
        const int intSevereHistoryRisk = 100;
        const int intPreviousPathReliabilityRisk = 50;
        public const string strDefaultRelayFlags = "*HARANNNN";
        const int intFullSpeedPathQuality = 50;
        const int intIntermediatePathQualityFloor = 30;
        const int intNormalPathQualityFloor = 40;

        double dblHopDelayExtra = 0.0F;

        bool blnUseSupplementalMPS = false;
        bool blnAllowBacktrack = false;
        bool blnOverridePropagation = false;
        bool blnDebugMode = false;
        /// <summary>
        /// volatile makes a flag written on one thread visible to readers on other threads without
        /// taking a lock.
        /// </summary>
        volatile bool m_blnMakingPropagationMatrix = false;
        volatile bool m_blnMakingPropagationFiles = false;
        bool m_blnUseLocalDatabase = false;
        int m_intPropagationSleep = 0; // how long to wait after opening a propagation file
        /// <summary>
        /// LimitBias clamps every computed history bias to plus or minus this value, so with 15 the
        /// normal range is -15..15. The failure penalties are returned before that clamp is
        /// applied.
        /// </summary>
        int m_intMaxCallHistoryBias = 15; // db of bias in proportion to the reliability score
        double m_dblSFI = 70.0F; // the solar flux index
        double m_dblSFIproportion = 0.5F;
        int m_intRFpower = 10; // the RF power, in Watts
        int m_intRequiredSNR = 5; // SNR required to make the link
        int m_intMaxDelayHours = 336; // 2 weeks maximum message delay allowed
        double m_dblMultipathTolerance = 0.800F;
        double m_dblMultipathDelay = 0.060F;

        string m_strSiteCallsign;
        string m_strProgramDirectory;
        string m_strLogsDirectory;
        string m_strDataDirectory;
        string m_strITSHFBCDirectory;
        string m_strDecimalSeparator;
        System.Collections.Generic.List<string> lstAllNetParam;
        string m_strRadioForwardingHours;
        string m_strCoLocatedRMS;
        SortedDictionary<string, string> dicRelayProgramVersions;
        Dictionary<string, string> m_dicRMS = new Dictionary<string, string>(); // station callsigns and URLs
        Dictionary<string, List<string>> m_dicChannelRMSByServiceCode = new Dictionary<string, List<string>>();
        List<string> lstAllChannels;
        /// <summary>
        /// volatile, so a reference swapped in by one thread is seen by readers on other threads.
        /// </summary>
        volatile RMSListCache m_objRMSListCache = null;
        Dictionary<string, string> m_dicGridSquares = null;
        Dictionary<string, clsRMSRelayVersion> m_dicMasterRMS = null;
        Dictionary<string, List<string>> m_dicServiceCodes = new Dictionary<string, List<string>>();
        Dictionary<string, List<string>> m_dicRMSServiceCodes = new Dictionary<string, List<string>>();
        Dictionary<string, string> m_dicPropagation = new Dictionary<string, string>(); // predictions already calculated, mapped by source and destination grid squares
        Dictionary<string, string> m_dicRMStoCMS = null;
        Dictionary<string, List<string>> m_dicCMSTargetsBySource = null;
        Dictionary<string, List<string>> m_dicMPS = null; // SID mapped to Mail Propagation Station callsigns
        Dictionary<string, List<string>> m_dicSupplementalMPS = null;
        Dictionary<string, List<string>> m_dicAllowedFrequency = null;
        Dictionary<string, List<string>> m_dicBlockedFrequency = null;
        Dictionary<string, List<string>> m_dicP3Frequency = null;
        Dictionary<string, List<string>> m_dicBlockedRMS = null; // source callsign mapped to blocked RMS's
        Dictionary<string, PathQualityClass> m_dicMinReqPath = null;
        Dictionary<string, ForwardingProtocols> m_dicForwardingProtocols = null;
        Dictionary<string, PactorForwardingLevels> m_dicPactorForwardingLevels = null;
        Dictionary<string, PropOverride[]> m_dicPropOverride = null;
        Dictionary<string, RoutingParamClass> m_dicRoutingParam = new Dictionary<string, RoutingParamClass>();
        Dictionary<string, string> m_dicForwardingHours = null; // enable forwarding in the future, no sooner than these times
        Dictionary<string, List<string>> m_dicCoLocatedRMS = null;
        List<string> m_lstServiceCodes = new List<string>();
        List<string> m_lstGlobalBlockRMS = null;
        List<string> m_lstRMStoCMS = null;
        List<string> m_lstChans = null; // list of available channels
        int m_intMinAutoPathQuality = 50;
        int m_intMinAutoPathReliability = 0;
        int m_intMaxHops = 10;
        double m_dblMaxTransitHours = 0;
        bool m_blnAutomaticPathAdjustment = false;
        bool m_blnUseSupplementalMPS = false;
        double m_dblHopDelayAuto = 2.0F;
        double m_dblHopDelayManual = 2.0F;
        double m_dblHopDelayCoLocated = 0.0F;
        double m_dblHopDelayExtra = 0.0F;
        double m_dblHopDelayPreviousPath = 2.0F;
        double m_dblAltPathDelay = 10.0F;
        double m_dblVaraSpeedFactor = 2.60F;
        int m_intMinPactorMode = 1;
        int m_intMaxPactorMode = 4;
        int m_intMaxMPS = 5;
        object m_MPSlock = new object();
        /// <summary>
        /// One bit per mode, so any combination of allowed modes fits in one int. The Vara bit
        /// equals intProtocolVara.
        /// </summary>
        const int intModeMaskPactor1 = 1;
        const int intModeMaskPactor2 = 2;
        const int intModeMaskPactor3 = 4;
        const int intModeMaskPactor4 = 8;
        const int intModeMaskVara = 16;
        WinlinkInterop.WinlinkInterop m_objWL2KInterop;
        /// <summary>
        /// Database used here to read the current and old call history and to drop the old table.
        /// </summary>
        RMSDatabaseLib.RMSDatabaseLib m_objSQLdatabase;

        /// <summary>
        /// Raised when a station's evaluated health state differs from the last announced one, or
        /// on its first evaluation if that isn't Normal. Announcement state is tracked only while a
        /// handler is attached.
        /// </summary>
        public event EventHandler<StationHealthChangedEventArgs> StationHealthChanged;
        public event EventHandler<BandHoldChangedEventArgs> BandHoldChanged;

        protected virtual void OnStationHealthChanged(StationHealthChangedEventArgs objEventArgs)
        {
            // Copying the delegate to a local first means a handler removed on another thread
            // between the null check and the call cannot cause a null reference.
            EventHandler<StationHealthChangedEventArgs> objHandler = StationHealthChanged;
            if (objHandler != null)
            {
                objHandler(this, objEventArgs);
            }
        }
        protected virtual void OnBandHoldChanged(BandHoldChangedEventArgs objEventArgs)
        {
            EventHandler<BandHoldChangedEventArgs> objHandler = BandHoldChanged;
            // Unlike OnStationHealthChanged, this drops a null argument object silently instead of
            // passing it to handlers.
            if (objHandler != null && objEventArgs != null)
            {
                objHandler(this, objEventArgs);
            }
        }
        /// <summary>
        /// Converts every row of the old CallHistory table into a ChannelStats with this site as
        /// the reporting station and the old local-time dates moved to UTC. It then drops the
        /// table, so the conversion runs only once. A row that fails to parse or convert is skipped
        /// without logging. The table is dropped even when every row was skipped.
        /// </summary>
        public void MigrateOldCallHistory()
        {
            // Nothing to do when the old table is absent, which is also the state after an earlier
            // completed run.
            if (!m_objSQLdatabase.TableExists("CallHistory")) return;

            var oldHistory = m_objSQLdatabase.GetOldCallHistory();
            // Returning here leaves the old table in place, so a later call tries the migration
            // again.
            if (oldHistory == null) return;

            foreach (var Json in oldHistory)
            {
                try
                {
                    ChannelStatsOld objOldChannel = null;

                    // A row that cannot be deserialised becomes null and is passed over.
                    try
                    {
                        objOldChannel = JsonSerializer<ChannelStatsOld>.DeSerialize(Json);
                    }
                    catch
                    {
                        objOldChannel = null;
                    }

                    if (objOldChannel != null)
                    {
                        // Old records only name the other station, so the reporting side is always
                        // this site's callsign. The consecutive-failure count and the separate
                        // incoming and outgoing success dates are not copied.
                        var objNewChannel = new ChannelStats
                        {
                            strReportingCallsign = m_strSiteCallsign,
                            strOtherCallsign = objOldChannel.strCallsign,
                            strLastCall = ConvertOldHistoryDateToUtc(objOldChannel.strLastCall),
                            strLastFail = ConvertOldHistoryDateToUtc(objOldChannel.strLastFail),
                            strLastSuccess = ConvertOldHistoryDateToUtc(objOldChannel.strLastSuccess),
                            intNumFail = objOldChannel.intNumFail,
                            intNumIncoming = objOldChannel.intNumIncoming,
                            intNumSuccess = objOldChannel.intNumSuccess
                        };
                        // Must run before storing, so the record gets incoming and outgoing
                        // success dates derived from its total-success date and counters.
                        InitializeCompatibleHistoryFields(objNewChannel);
                        StoreChannelStats(objNewChannel);
                    }
                }
                catch
                {
                    // Skip invalid old records.
                }
            }

            // Reached after every row has been tried, whether or not it converted.
            m_objSQLdatabase.DropTable("CallHistory");
        }

        /// <summary>
        /// Parses a 14-digit yyyyMMddHHmmss stamp as this machine's local time and formats it again
        /// in UTC. For example, on a machine at UTC+2 with no daylight saving, a local 12:00 stamp
        /// becomes 10:00 on the same day.
        /// </summary>
        private string ConvertOldHistoryDateToUtc(string strLocalDate)
        {
            DateTime dttLocal = DateTime.ParseExact(strLocalDate, "yyyyMMddHHmmss", CultureInfo.InvariantCulture);
            // The DateTime.MinValue stamp is returned unchanged rather than shifted by the zone
            // offset, so it still matches the exact "00010101000000" marker that
            // InitializeCompatibleHistoryFields tests for.
            if (dttLocal == DateTime.MinValue) return strLocalDate;
            // ParseExact returns an Unspecified kind. Marking it Local makes ToUniversalTime apply
            // this machine's zone rules, including daylight saving at that date.
            dttLocal = DateTime.SpecifyKind(dttLocal, DateTimeKind.Local);
            return dttLocal.ToUniversalTime().ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture);
        }
        /// <summary>
        /// Rebuilds the history from the database into a new dictionary and swaps it in whole, so
        /// code holding lockHistory never sees a half-loaded set. Returns the number of valid
        /// records kept. When the database returns null it returns 0 and leaves the existing
        /// history and caches unchanged.
        /// </summary>
        public int LoadCallHistory()
        {
            lock (lockHistory)
            {
                // Each element is one record's JSON text.
                var records = m_objSQLdatabase.GetCallHistory();
                if (records == null)
                {
                    return 0;
                }

                Dictionary<string, ChannelStats> loadedHistory = new Dictionary<string, ChannelStats>();
                foreach (var Json in records)
                {
                    // Rejected records are logged and skipped, so one bad row doesn't stop the
                    // load.
                    TryAddLoadedCallHistoryRecord(Json, loadedHistory);
                }

                dicHistory = loadedHistory;
                // The cached health evaluations and receive holds were derived from the old
                // history and would otherwise keep returning stale answers.
                // dicLastAnnouncedStationHealth is kept, so the next announcement is relative to
                // what listeners were last told.
                dicStationHealthEvaluation.Clear();
                dicStationReceiveHold.Clear();
                return dicHistory.Count;
            }
        }
        /// <summary>
        /// Validates one JSON record and adds it under its reporting|other key. On rejection it
        /// logs the reason and returns false. The checks run in order: non-empty text,
        /// deserialisation with both callsigns, consistent counters, a usable last-call date, then
        /// a date for every kind of event that has a positive count.
        /// </summary>
        private bool TryAddLoadedCallHistoryRecord(string Json, Dictionary<string, ChannelStats> dicLoadedHistory)
        {
            // Used in the log message if an exception occurs before the record's key is known.
            string strPath = "unknown";
            try
            {
                if (string.IsNullOrEmpty(Json))
                {
                    MatrixLog("Skipped invalid call-history record: empty JSON value.");
                    return false;
                }

                ChannelStats objChannel = null;

                try
                {
                    objChannel = JsonSerializer<ChannelStats>.DeSerialize(Json);
                }
                catch
                {
                    objChannel = null;
                }

                if (objChannel == null || string.IsNullOrEmpty(objChannel.strReportingCallsign) || string.IsNullOrEmpty(objChannel.strOtherCallsign))
                {
                    MatrixLog("Skipped invalid call-history record: missing callsign.");
                    return false;
                }
                // Fills the split success dates of older records before validation, so a record
                // lacking them is not rejected by the date checks below.
                InitializeCompatibleHistoryFields(objChannel);

                // Incoming successes must be a subset of all successes, and consecutive failures a
                // subset of all failures. For example, 3 successes with 4 incoming is rejected.
                if (
                    objChannel.intNumSuccess < 0 ||
                    objChannel.intNumFail < 0 ||
                    objChannel.intNumIncoming < 0 ||
                    objChannel.intNumIncoming > objChannel.intNumSuccess ||
                    objChannel.intConsecutiveOutgoingFail < 0 ||
                    objChannel.intConsecutiveOutgoingFail > objChannel.intNumFail
                )
                {
                    MatrixLog("Skipped invalid call-history record for " + CallHistoryPath(objChannel.strReportingCallsign, objChannel.strOtherCallsign) + ": invalid counter value.");
                    return false;
                }

                // A last-call date equal to DateTime.MinValue is treated as missing, and the
                // record is dropped.
                if (objChannel.GetLastCall() == DateTime.MinValue)
                {
                    MatrixLog("Skipped invalid call-history record for " + CallHistoryPath(objChannel.strReportingCallsign, objChannel.strOtherCallsign) + ": invalid last-call date.");
                    return false;
                }
                // Each positive counter needs a matching date, or DecayedHistoryCount would give
                // those events zero weight. Outgoing successes are total minus incoming, so 5
                // successes with 2 incoming require an outgoing-success date.
                if (
                    (objChannel.intNumSuccess > 0 && objChannel.GetLastSuccess() == DateTime.MinValue) ||
                    (objChannel.intNumFail > 0 && objChannel.GetLastFail() == DateTime.MinValue) ||
                    (objChannel.intNumSuccess > objChannel.intNumIncoming && objChannel.GetLastOutgoingSuccess() == DateTime.MinValue) ||
                    (objChannel.intNumIncoming > 0 && objChannel.GetLastIncomingSuccess() == DateTime.MinValue)
                )
                {
                    MatrixLog("Skipped invalid call-history record for " + CallHistoryPath(objChannel.strReportingCallsign, objChannel.strOtherCallsign) + ": invalid event date.");
                    return false;
                }

                strPath = CallHistoryPath(objChannel.strReportingCallsign, objChannel.strOtherCallsign);
                // Add throws on a duplicate key, and the catch below then logs and skips the later
                // record, so the first record loaded for a path wins.
                dicLoadedHistory.Add(strPath, objChannel);
                return true;
            }
            catch (Exception ex)
            {
                MatrixLog("Skipped invalid call-history record for " + strPath + ": " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Returns the records reported by one station, sorted ordinally by the other callsign. The
        /// match is exact and case-sensitive, unlike the station-health scans. The list holds the
        /// ChannelStats objects held in the history itself, so changing one changes the shared
        /// history.
        /// </summary>
        public List<ChannelStats> GetCallHistory(string strReportingCallsign)
        {
            List<ChannelStats> outputList = new List<ChannelStats>();
            lock (lockHistory)
            {
                foreach (var objStat in dicHistory)
                {
                    if (objStat.Value.strReportingCallsign == strReportingCallsign)
                    {
                        outputList.Add(objStat.Value);
                    }
                }
            }
            // Sorting is done after the lock is released because it only touches the local list.
            outputList.Sort(delegate (ChannelStats x, ChannelStats y)
            {
                return string.CompareOrdinal(x.strOtherCallsign, y.strOtherCallsign);
            });
            return outputList;
        }
        /// <summary>
        /// Returns the history bias for routing a hop from strFrom to strTo. Failure checks come
        /// first and are returned unclamped: a severe station or path failure gives -25, and a
        /// station intermediate penalty, a receive hold on strTo or an intermediate path penalty
        /// gives -10. With no outgoing record the result is 0. Otherwise decayed successes are
        /// weighed against decayed failures and clamped by LimitBias. blnFirstHop skips the
        /// station-wide check on strFrom.
        /// </summary>
        public int ConnectionBias(string strFrom, string strTo, bool blnFirstHop = false)
        {
            int intOutSuccess = 0;
            int intOutFail = 0;
            int intInSuccess = 0;
            int intOutgoingFailureScore = 0;
            // One clock reading is shared by every check in this call, so they all judge ages
            // against the same moment.
            DateTime dttNow = DateTime.UtcNow;
            DateTime dttLastOutgoingSuccess = DateTime.MinValue;
            DateTime dttLastIncomingSuccess = DateTime.MinValue;
            DateTime dttLastFail = DateTime.MinValue;

            // The key is directional: strFrom is the reporting station, and strTo|strFrom is a
            // different record.
            string strPath = CallHistoryPath(strFrom, strTo);
            lock (lockHistory)
            {
                ChannelStats objStats;
                if (dicHistory.TryGetValue(strPath, out objStats))
                {
                    intOutSuccess = objStats.intNumSuccess;
                    intOutFail = objStats.intNumFail;
                    intInSuccess = objStats.intNumIncoming;
                    dttLastOutgoingSuccess = objStats.GetLastOutgoingSuccess();
                    dttLastIncomingSuccess = objStats.GetLastIncomingSuccess();
                    dttLastFail = objStats.GetLastFail();
                    // Computed while the lock is held, from the same snapshot as the counters
                    // above.
                    intOutgoingFailureScore = GetDirectedFailurePenalty(objStats, dttNow);
                }
            }

            // GetStationFailurePenalty takes lockHistory itself and may raise
            // StationHealthChanged, which has to happen outside the lock, so it is called only
            // after the block above has ended.
            int intStationFailurePenalty = blnFirstHop ? 0 : GetStationFailurePenalty(strFrom, dttNow);
            // The order of these checks sets precedence: any severe result wins over intermediate
            // ones, and the station-wide check is consulted before the path's own record.
            if (intStationFailurePenalty == intSevereFailureBias)
            {
                return intSevereFailureBias;
            }
            if (intOutgoingFailureScore == intSevereFailureBias)
            {
                return intSevereFailureBias;
            }
            if (intStationFailurePenalty == intIntermediateFailureBias)
            {
                return intIntermediateFailureBias;
            }
            // A destination that several stations currently fail to reach is penalised even when
            // this path's own record is clean.
            if (IsStationReceiveHoldActive(strTo, dttNow))
            {
                return intIntermediateFailureBias;
            }
            if (intOutgoingFailureScore == intIntermediateFailureBias)
            {
                return intIntermediateFailureBias;
            }
            // A missing or empty record is neutral. A record with only incoming successes still
            // has intOutSuccess above zero and continues.
            if (intOutSuccess == 0 && intOutFail == 0)
            {
                return 0;
            }
            intOutSuccess = Math.Max(0, intOutSuccess);
            // Incoming successes are clamped into 0..total successes, so the outgoing share below
            // can't go negative.
            intInSuccess = Math.Min(Math.Max(0, intInSuccess), intOutSuccess);
            int intOutgoingSuccess = intOutSuccess - intInSuccess;
            double dblOutgoingSuccess = DecayedHistoryCount(intOutgoingSuccess, dttLastOutgoingSuccess, dttNow);
            double dblIncomingSuccess = DecayedHistoryCount(intInSuccess, dttLastIncomingSuccess, dttNow);
            // An incoming success, where the other station reached this one, counts half as much
            // as an outgoing success.
            double dblSuccessScore = dblOutgoingSuccess + (dblIncomingSuccess * 0.5F);
            double dblFailScore = DecayedHistoryCount(Math.Max(0, intOutFail), dttLastFail, dttNow);
            double dblBias = 0;
            // With at least five weighted events on each side, the bias is the success-to-failure
            // ratio in decibels, so large counts don't swamp it: 40 successes to 10 failures give
            // 10 × log10(4) ≈ 6. Below that it is the plain difference: 3 successes and 1 failure
            // give 2.
            if (dblSuccessScore >= 5 && dblFailScore >= 5)
            {
                dblBias = 10 * Math.Log10(dblSuccessScore / dblFailScore);
            }
            else
            {
                dblBias = dblSuccessScore - dblFailScore;
            }
            int intBias = (int)Math.Round(dblBias);
            // A path known only from incoming successes can gain at most +1, since no outgoing
            // call along it has ever succeeded.
            if (intOutgoingSuccess == 0 && intBias > 1)
            {
                intBias = 1;
            }
            return LimitBias(intBias);
        }
        /// <summary>
        /// Weights a count by the age of its latest event only, so all events of that kind are
        /// treated as if they happened then. A non-positive count or a missing date contributes
        /// nothing.
        /// </summary>
        private double DecayedHistoryCount(int intCount, DateTime dttLastEvent, DateTime dttNow)
        {
            if (intCount <= 0 || dttLastEvent == DateTime.MinValue)
            {
                return 0;
            }

            double dblDays = (dttNow - dttLastEvent).TotalDays;
            if (dblDays < 0)
            {
                // A future-dated event is treated as age zero, so its weight never exceeds 1.
                dblDays = 0;
            }

            // Recent evidence is what matters most. After 30 days, one old event
            // contributes half strength; after 60 days, a quarter strength.
            double dblWeight = Math.Pow(0.5, dblDays / dblHistoryHalfLifeDays);
            // For example, 10 events whose latest was 45 days ago give 10 × 0.5^1.5 ≈ 3.5.
            return intCount * dblWeight;
        }
        /// <summary>
        /// Classifies one directed record as severe (-25), intermediate (-10) or none (0). Only
        /// outgoing attempts count: outgoing successes (total minus incoming) plus failures. A
        /// penalty applies only while the latest failure is no more than 48 hours old and no
        /// outgoing success has come after it.
        /// </summary>
        private int GetDirectedFailurePenalty(ChannelStats objChannel, DateTime dttNow)
        {
            if (objChannel == null)
            {
                return 0;
            }
            int outgoingSuccesses = Math.Max(0, objChannel.intNumSuccess);
            int incomingSuccesses = Math.Min(
                Math.Max(0, objChannel.intNumIncoming),
                outgoingSuccesses);
            int outgoingSuccess = outgoingSuccesses - incomingSuccesses;
            int failedAttempts = Math.Max(0, objChannel.intNumFail);
            // The sum is taken as long so that two large int counters can't overflow when added.
            long attempts = (long)outgoingSuccess + (long)failedAttempts;
            if (failedAttempts == 0 || attempts == 0)
            {
                return 0;
            }

            DateTime dttLastFail = objChannel.GetLastFail();
            double dblHoursSinceLastFailure = (dttNow - dttLastFail).TotalHours;
            // A failure dated more than 15 minutes in the future is not acted on, and one older
            // than 48 hours has expired. Either way there is no penalty.
            if (dblHoursSinceLastFailure < -dblAllowedHistoryClockSkewHours ||
                dblHoursSinceLastFailure > dblFailureHoldHours)
            {
                return 0;
            }

            DateTime dttLastOutgoingSuccess =
                objChannel.GetLastOutgoingSuccess();
            // A future-dated outgoing success also cancels the penalty rather than being compared.
            if ((dttNow - dttLastOutgoingSuccess).TotalHours <
                -dblAllowedHistoryClockSkewHours)
            {
                return 0;
            }

            // Any outgoing success after the last failure clears the penalty, whatever the counts.
            if (dttLastOutgoingSuccess > dttLastFail)
            {
                return 0;
            }

            // For example, 9 failures and 1 outgoing success give 10 attempts at a rate of 0.9.
            // That is below the severe 0.95 and short of the 15 attempts the intermediate rule
            // needs, so there is no penalty unless 8 of those failures were consecutive.
            double dblFailureRate = (double)failedAttempts / attempts;
            // The consecutive count is clamped into 0..total failures so an inconsistent record
            // can't inflate it.
            int intOutgoingFailures = Math.Min(
                Math.Max(0, objChannel.intConsecutiveOutgoingFail),
                failedAttempts);
            // Eight consecutive failures are severe even on a path with few attempts.
            if ((attempts >= intSevereMinimumAttempts &&
                 dblFailureRate >= dblSevereFailureRate)
                || intOutgoingFailures >= intSevereConsecutiveFailures)
            {
                return intSevereFailureBias;
            }
            if (attempts >= intIntermediateMinimumAttempts &&
                dblFailureRate >= dblIntermediateFailureRate)
            {
                return intIntermediateFailureBias;
            }
            return 0;
        }
        /// <summary>
        /// Normal route-calculation entry point; it uses a current cached evaluation when one
        /// exists.
        /// </summary>
        private int GetStationFailurePenalty(string strReportingCallsign, DateTime dttNow)
        {
            return GetStationFailurePenalty(strReportingCallsign, dttNow, false);
        }
        /// <summary>
        /// Forces a fresh evaluation that bypasses the cache and may raise StationHealthChanged.
        /// The callsign is trimmed and upper-cased first. Cached evaluations are keyed by the exact
        /// string passed in, while the history scans themselves ignore case.
        /// </summary>
        public int EvaluateStationHealth(string strReportingCallsign)
        {
            strReportingCallsign = NormalizeHistoryCallsign(strReportingCallsign);
            return GetStationFailurePenalty(strReportingCallsign, DateTime.UtcNow, true);
        }
        /// <summary>
        /// Returns the station-wide penalty for strReportingCallsign, either from a current cached
        /// evaluation or by recalculating and caching one. It returns 0 for an empty callsign, and
        /// also when the calculation is abandoned because of future-dated history. In that case
        /// nothing is cached, so the next call tries again.
        /// </summary>
        private int GetStationFailurePenalty(
            string strReportingCallsign,
            DateTime dttNow,
            bool blnForceEvaluation)
        {
            // Raise callbacks only after the history evaluation lock has
            // been released. Listeners can then perform normal database,
            // diagnostic, and user-interface work without depending on
            // or blocking the route calculation code.
            StationHealthChangedEventArgs stationHealthChangedEventArgs = null;
            if (string.IsNullOrEmpty(strReportingCallsign))
            {
                return 0;
            }

            StationHealthEvaluation objEvaluation;
            lock (lockHistory)
            {
                // A cached entry is used only when evaluation is not forced and the entry is still
                // within its state's hold window.
                if (!blnForceEvaluation &&
                    dicStationHealthEvaluation.TryGetValue(
                        strReportingCallsign, out objEvaluation) &&
                        IsStationHealthEvaluationCurrent(objEvaluation, dttNow))
                {
                    return objEvaluation.Penalty;
                }

                if (!TryCalculateStationHealthEvaluationLocked(
                    strReportingCallsign,
                    dttNow,
                    out objEvaluation))
                {
                    return 0;
                }

                dicStationHealthEvaluation[strReportingCallsign] =
                    objEvaluation;
                // Announcement state is tracked only while someone listens. Evaluations made with
                // no handler attached don't update dicLastAnnouncedStationHealth, so a listener
                // added later sees the first non-Normal state as an initial evaluation.
                if (StationHealthChanged != null)
                {
                    StationHealthState enmPreviousState;
                    bool blnInitialEvaluation =
                        !dicLastAnnouncedStationHealth.TryGetValue(
                            strReportingCallsign, out enmPreviousState);
                    // First announcement for a station: its state is recorded, and an event is
                    // built only if that state isn't Normal, with Normal given as the previous
                    // state.
                    if (blnInitialEvaluation)
                    {
                        enmPreviousState = StationHealthState.Normal;
                        dicLastAnnouncedStationHealth[strReportingCallsign] =
                            objEvaluation.State;
                        if (objEvaluation.State != StationHealthState.Normal)
                        {
                            stationHealthChangedEventArgs =
                                MakeStationHealthChangedEventArgs(
                                    strReportingCallsign,
                                    enmPreviousState,
                                    objEvaluation,
                                    true);
                        }
                    }
                    else if (enmPreviousState != objEvaluation.State)
                    {
                        // Any later change, including a return to Normal, is recorded and
                        // announced.
                        dicLastAnnouncedStationHealth[
                            strReportingCallsign] = objEvaluation.State;
                        stationHealthChangedEventArgs =
                            MakeStationHealthChangedEventArgs(
                                strReportingCallsign,
                                enmPreviousState,
                                objEvaluation,
                                false);
                    }
                }
            }
            if (stationHealthChangedEventArgs != null)
            {
                OnStationHealthChanged(stationHealthChangedEventArgs);
            }
            // objEvaluation is set here, because the calculation either succeeded or the method
            // already returned.
            return objEvaluation.Penalty;
        }
        /// <summary>
        /// A Normal evaluation is treated as current regardless of age. Severe and Early stay
        /// current for 48 hours after their latest failure, and Degraded for 168 hours. A failure
        /// time more than 15 minutes in the future makes the entry stale, so it is recalculated.
        /// </summary>
        private bool IsStationHealthEvaluationCurrent(
            StationHealthEvaluation objEvaluation, DateTime dttNow)
        {
            if (objEvaluation == null)
            {
                return false;
            }
            if (objEvaluation.State == StationHealthState.Normal)
            {
                return true;
            }
            double dblHoursSinceFailure =
                (dttNow - objEvaluation.LastFailureUtc).TotalHours;
            if (dblHoursSinceFailure < -dblAllowedHistoryClockSkewHours)
            {
                return false;
            }
            if (objEvaluation.State == StationHealthState.Severe ||
                objEvaluation.State == StationHealthState.Early)
            {
                return dblHoursSinceFailure <= dblFailureHoldHours;
            }
            return dblHoursSinceFailure <= dblDegradedFailureHoldHours;
        }
        /// <summary>
        /// The previous penalty is derived from the previous state, because only states are kept
        /// for announced stations.
        /// </summary>
        private StationHealthChangedEventArgs MakeStationHealthChangedEventArgs(
            string strReportingCallsign,
            StationHealthState enmPreviousState,
            StationHealthEvaluation objEvaluation,
            bool blnInitialEvaluation)
        {
            return new StationHealthChangedEventArgs(
                strReportingCallsign,
                enmPreviousState,
                objEvaluation.State,
                GetPenaltyForStationHealthState(enmPreviousState),
                objEvaluation.Penalty,
                objEvaluation.FailingDestinationPaths,
                objEvaluation.ConsecutiveFailures,
                objEvaluation.OutgoingFailures,
                objEvaluation.LastOutgoingSuccessUtc,
                objEvaluation.LastFailureUtc,
                objEvaluation.EvaluationTimeUtc,
                blnInitialEvaluation);
        }
        /// <summary>
        /// Maps a state back to its penalty: Severe gives -25, Early and Degraded give -10, and
        /// Normal gives 0.
        /// </summary>
        private int GetPenaltyForStationHealthState(StationHealthState enmState)
        {
            if (enmState == StationHealthState.Severe)
            {
                return intSevereFailureBias;
            }
            if (enmState == StationHealthState.Early ||
                enmState == StationHealthState.Degraded)
            {
                return intIntermediateFailureBias;
            }
            return 0;
        }
        /// <summary>
        /// Must be called with lockHistory held. It scans the history twice: first for the
        /// station's latest proof of sending, then for its outgoing records with failures. Failures
        /// newer than that proof count towards Early and Severe within 48 hours and towards
        /// Degraded within 168 hours. A separate history-risk tally counts recent failures
        /// regardless of later activity. Returns false, with no evaluation, when a relevant date
        /// lies more than 15 minutes in the future.
        /// </summary>
        private bool TryCalculateStationHealthEvaluationLocked(
            string strReportingCallsign, DateTime dttNow,
            out StationHealthEvaluation objEvaluation)
        {
            int intEarlyFailingDestinationPaths = 0;
            int intDegradedFailingDestinationPaths = 0;
            long lngEarlyConsecutiveFailures = 0;
            long lngDegradedConsecutiveFailures = 0;
            long lngEarlyOutgoingFailures = 0;
            long lngDegradedOutgoingFailures = 0;
            int intEarlyHistoryRiskFailingDestinationPaths = 0;
            int intDegradedHistoryRiskFailingDestinationPaths = 0;
            long lngEarlyHistoryRiskConsecutiveFailures = 0;
            long lngDegradedHistoryRiskConsecutiveFailures = 0;
            long lngEarlyHistoryRiskOutgoingFailures = 0;
            long lngDegradedHistoryRiskOutgoingFailures = 0;
            DateTime dttLatestFailure = DateTime.MinValue;
            DateTime dttLatestEarlyFailure = DateTime.MinValue;
            DateTime dttLatestDegradedFailure = DateTime.MinValue;
            DateTime dttEarlyHistoryRiskFailure = DateTime.MinValue;
            DateTime dttDegradedHistoryRiskFailure = DateTime.MinValue;
            DateTime dttLatestOutgoingActivity = DateTime.MinValue;
            objEvaluation = null;
            // First pass. Latest activity is the newest of the station's own outgoing successes
            // and the incoming-success dates in records other stations keep about it.
            foreach (KeyValuePair<string, ChannelStats> objPath in dicHistory)
            {
                ChannelStats objChannel = objPath.Value;
                if (objChannel == null)
                {
                    continue;
                }

                if (string.Equals(
                    objChannel.strOtherCallsign,
                    strReportingCallsign,
                    StringComparison.OrdinalIgnoreCase))
                {
                    DateTime dttLatestIncomingActivity =
                        objChannel.GetLastIncomingSuccess();
                    if (dttLatestIncomingActivity >
                        dttLatestOutgoingActivity)
                    {
                        dttLatestOutgoingActivity =
                            dttLatestIncomingActivity;
                    }
                }

                if (string.Equals(
                    objChannel.strReportingCallsign,
                    strReportingCallsign,
                    StringComparison.OrdinalIgnoreCase))
                {
                    // Outgoing successes are total minus incoming. A record with only incoming
                    // successes adds no activity date.
                    int intOutgoingSuccesses = Math.Max(
                        0, objChannel.intNumSuccess - objChannel.intNumIncoming);
                    if (intOutgoingSuccesses > 0)
                    {
                        DateTime dttOutgoingActivity =
                            objChannel.GetLastOutgoingSuccess();
                        if (dttOutgoingActivity >
                            dttLatestOutgoingActivity)
                        {
                            dttLatestOutgoingActivity =
                                dttOutgoingActivity;
                        }
                    }
                }
            }

            double dblHoursSinceOutgoingActivity =
                (dttNow - dttLatestOutgoingActivity).TotalHours;
            // Future-dated activity makes the whole evaluation unusable.
            if (dblHoursSinceOutgoingActivity <
                -dblAllowedHistoryClockSkewHours)
            {
                return false;
            }

            // Second pass, over the station's own records that have at least one failure.
            foreach (KeyValuePair<string, ChannelStats> objPath in dicHistory)
            {
                ChannelStats objChannel = objPath.Value;
                if (objChannel == null ||
                    !string.Equals(
                        objChannel.strReportingCallsign,
                        strReportingCallsign,
                        StringComparison.OrdinalIgnoreCase))
                {
                    continue;
                }

                int intFailures = Math.Max(0, objChannel.intNumFail);
                if (intFailures == 0)
                {
                    continue;
                }

                DateTime dttThisFailure = objChannel.GetLastFail();
                if (dttThisFailure > dttLatestFailure)
                {
                    dttLatestFailure = dttThisFailure;
                }
                double dblHoursSinceThisFailure =
                    (dttNow - dttThisFailure).TotalHours;
                if (dblHoursSinceThisFailure <
                    -dblAllowedHistoryClockSkewHours)
                {
                    // Returns false even if earlier records were already tallied. The partial
                    // tallies are discarded.
                    return false;
                }
                int intConsecutiveFailures = Math.Min(
                    Math.Max(0, objChannel.intConsecutiveOutgoingFail),
                    intFailures);
                // History-risk tallies include every failure in the window, even one followed by
                // later activity. A failure 30 hours old counts in both the 168-hour and the
                // 48-hour tallies.
                if (dblHoursSinceThisFailure <= dblDegradedFailureHoldHours)
                {
                    intDegradedHistoryRiskFailingDestinationPaths++;
                    lngDegradedHistoryRiskOutgoingFailures += intFailures;
                    lngDegradedHistoryRiskConsecutiveFailures +=
                        intConsecutiveFailures;
                    if (dttThisFailure >
                        dttDegradedHistoryRiskFailure)
                    {
                        dttDegradedHistoryRiskFailure = dttThisFailure;
                    }
                    if (dblHoursSinceThisFailure <= dblFailureHoldHours)
                    {
                        intEarlyHistoryRiskFailingDestinationPaths++;
                        lngEarlyHistoryRiskOutgoingFailures += intFailures;
                        lngEarlyHistoryRiskConsecutiveFailures +=
                            intConsecutiveFailures;
                        if (dttThisFailure >
                            dttEarlyHistoryRiskFailure)
                        {
                            dttEarlyHistoryRiskFailure = dttThisFailure;
                        }
                    }
                }
                // Only failures after the station's latest proven activity, and within 168 hours,
                // reach the main Degraded, Early and Severe tallies.
                if (dttThisFailure <= dttLatestOutgoingActivity ||
                    dblHoursSinceThisFailure >
                        dblDegradedFailureHoldHours)
                {
                    continue;
                }

                intDegradedFailingDestinationPaths++;
                lngDegradedOutgoingFailures += intFailures;
                lngDegradedConsecutiveFailures +=
                    intConsecutiveFailures;
                if (dttThisFailure > dttLatestDegradedFailure)
                {
                    dttLatestDegradedFailure = dttThisFailure;
                }
                if (dblHoursSinceThisFailure <=
                    dblFailureHoldHours)
                {
                    intEarlyFailingDestinationPaths++;
                    lngEarlyOutgoingFailures += intFailures;
                    lngEarlyConsecutiveFailures +=
                        intConsecutiveFailures;
                    if (dttThisFailure >
                        dttLatestEarlyFailure)
                    {
                        dttLatestEarlyFailure = dttThisFailure;
                    }
                }
            }

            DateTime dttHistoryRiskFailureUtc = DateTime.MinValue;
            int intHistoryRiskFailingPaths = 0;
            long lngHistoryRiskConsecutiveFailures = 0;
            long lngHistoryRiskOutgoingFailures = 0;
            // The 48-hour history risk takes precedence over the 168-hour one. Both need five
            // failing destinations and at least twenty failures between them.
            bool blnUseEarlyHistoryRisk =
                intEarlyHistoryRiskFailingDestinationPaths >= 5 &&
                lngEarlyHistoryRiskOutgoingFailures >= 20L;
            bool blnUseDegradedHistoryRisk =
                intDegradedHistoryRiskFailingDestinationPaths >= 5 &&
                lngDegradedHistoryRiskOutgoingFailures >= 20L;
            if (blnUseEarlyHistoryRisk)
            {
                dttHistoryRiskFailureUtc =
                    dttEarlyHistoryRiskFailure;
                intHistoryRiskFailingPaths =
                    intEarlyHistoryRiskFailingDestinationPaths;
                lngHistoryRiskConsecutiveFailures =
                    lngEarlyHistoryRiskConsecutiveFailures;
                lngHistoryRiskOutgoingFailures =
                    lngEarlyHistoryRiskOutgoingFailures;
            }
            else if (blnUseDegradedHistoryRisk)
            {
                dttHistoryRiskFailureUtc =
                    dttDegradedHistoryRiskFailure;
                intHistoryRiskFailingPaths =
                    intDegradedHistoryRiskFailingDestinationPaths;
                lngHistoryRiskConsecutiveFailures =
                    lngDegradedHistoryRiskConsecutiveFailures;
                lngHistoryRiskOutgoingFailures =
                    lngDegradedHistoryRiskOutgoingFailures;
            }
            // History risk alone yields Degraded when the station has been active since the risk
            // failure, but with fewer than two distinct partners. For example, six paths with 24
            // failures in the last 48 hours followed by one success to a single station still
            // gives Degraded. With no activity afterwards, the main tallies already hold those
            // failures.
            bool blnRequiresOutgoingSuccessCredit =
                dttLatestOutgoingActivity > dttHistoryRiskFailureUtc &&
                dttHistoryRiskFailureUtc != DateTime.MinValue &&
                CountDistinctOutgoingSuccessDestinationsAfterLocked(
                    strReportingCallsign, dttHistoryRiskFailureUtc) <
                        2;
            // Severe: at least five destinations failing within 48 hours with at least twenty
            // failures between them.
            bool blnSevere =
                intEarlyFailingDestinationPaths >= 5 &&
                lngEarlyOutgoingFailures >= 20L &&
                dttLatestEarlyFailure != DateTime.MinValue;
            // Early: at least three destinations failing within 48 hours with at least eight
            // consecutive failures summed across them.
            bool blnEarly =
                intEarlyFailingDestinationPaths >= 3 &&
                lngEarlyConsecutiveFailures >= 8L &&
                dttLatestEarlyFailure != DateTime.MinValue;
            // Degraded: the Severe thresholds applied over the 168-hour window.
            bool blnDegraded =
                intDegradedFailingDestinationPaths >= 5 &&
                lngDegradedOutgoingFailures >= 20L &&
                dttLatestDegradedFailure != DateTime.MinValue;
            // Precedence: Severe, history-risk Degraded, Early, Degraded, Normal. Early and
            // Degraded share the -10 penalty but differ in how long the cached result stays
            // current.
            if (blnSevere)
            {
                objEvaluation = new StationHealthEvaluation(
                    StationHealthState.Severe,
                    intSevereFailureBias,
                    intEarlyFailingDestinationPaths,
                    lngEarlyConsecutiveFailures,
                    lngEarlyOutgoingFailures,
                    dttLatestOutgoingActivity,
                    dttLatestEarlyFailure,
                    dttNow);
            }
            else if (blnRequiresOutgoingSuccessCredit)
            {
                objEvaluation = new StationHealthEvaluation(
                    StationHealthState.Degraded,
                    intIntermediateFailureBias,
                    intHistoryRiskFailingPaths,
                    lngHistoryRiskConsecutiveFailures,
                    lngHistoryRiskOutgoingFailures,
                    dttLatestOutgoingActivity,
                    dttHistoryRiskFailureUtc,
                    dttNow);
            }
            else if (blnEarly)
            {
                objEvaluation = new StationHealthEvaluation(
                    StationHealthState.Early,
                    intIntermediateFailureBias,
                    intEarlyFailingDestinationPaths,
                    lngEarlyConsecutiveFailures,
                    lngEarlyOutgoingFailures,
                    dttLatestOutgoingActivity,
                    dttLatestEarlyFailure,
                    dttNow);
            }
            else if (blnDegraded)
            {
                objEvaluation = new StationHealthEvaluation(
                    StationHealthState.Degraded,
                    intIntermediateFailureBias,
                    intDegradedFailingDestinationPaths,
                    lngDegradedConsecutiveFailures,
                    lngDegradedOutgoingFailures,
                    dttLatestOutgoingActivity,
                    dttLatestDegradedFailure,
                    dttNow);
            }
            else
            {
                // Normal carries the latest failure of any age, so the announced arguments still
                // show when the station last failed.
                objEvaluation = new StationHealthEvaluation(
                    StationHealthState.Normal,
                    0,
                    0,
                    0L,
                    0L,
                    dttLatestOutgoingActivity,
                    dttLatestFailure,
                    dttNow);
            }
            return true;
        }
        /// <summary>
        /// Counts distinct partners the station has worked since dttFailureUtc in either direction,
        /// ignoring records whose partner is itself. It stops as soon as it reaches two, so callers
        /// can only rely on whether the result is below two.
        /// </summary>
        private int CountDistinctOutgoingSuccessDestinationsAfterLocked(
            string strReportingCallsign, DateTime dttFailureUtc)
        {
            HashSet<string> lstDestinations =
                new HashSet<string>(
                    StringComparer.OrdinalIgnoreCase);
            foreach (KeyValuePair<string, ChannelStats> objPath in
                dicHistory)
            {
                ChannelStats objChannel = objPath.Value;
                if (objChannel == null)
                {
                    continue;
                }

                if (string.Equals(
                    objChannel.strReportingCallsign,
                    strReportingCallsign,
                    StringComparison.OrdinalIgnoreCase))
                {
                    int intOutgoingSuccesses =
                        Math.Max(0,
                            objChannel.intNumSuccess -
                            objChannel.intNumIncoming);
                    if (intOutgoingSuccesses > 0 &&
                        objChannel.GetLastOutgoingSuccess() >
                            dttFailureUtc &&
                        !string.Equals(
                            objChannel.strOtherCallsign,
                            strReportingCallsign,
                            StringComparison.OrdinalIgnoreCase))
                    {
                        lstDestinations.Add(
                            objChannel.strOtherCallsign);
                    }
                }

                // A record another station keeps about this one, with an incoming success after
                // the failure, means this station reached that reporter.
                if (string.Equals(
                    objChannel.strOtherCallsign,
                    strReportingCallsign,
                    StringComparison.OrdinalIgnoreCase) &&
                    objChannel.intNumIncoming > 0 &&
                    objChannel.GetLastIncomingSuccess() >
                        dttFailureUtc &&
                    !string.Equals(
                        objChannel.strReportingCallsign,
                        strReportingCallsign,
                        StringComparison.OrdinalIgnoreCase))
                {
                    lstDestinations.Add(
                        objChannel.strReportingCallsign);
                }

                // Two distinct outgoing destinations are enough to prove
                // the station is not an unrecoverable total isolation.
                if (lstDestinations.Count >= 2)
                {
                    return lstDestinations.Count;
                }
            }
            return lstDestinations.Count;
        }
        /// <summary>
        /// Decides whether strDestinationCallsign should be avoided because several stations'
        /// recent calls to it failed. Its latest proof of receiving is the newest outgoing success
        /// any station logged to it, or incoming success it logged itself, and only failures after
        /// that count. A hold needs three such paths with a directed penalty and a credit of at
        /// least four, the newest failure no more than 48 hours old. Results are cached per exact
        /// callsign.
        /// </summary>
        private bool IsStationReceiveHoldActive(
            string strDestinationCallsign, DateTime dttNow)
        {
            int intHistoryRiskInboundPaths = 0;
            int intHistoryRiskCredit = 0;
            DateTime dttLatestInboundFailure = DateTime.MinValue;
            DateTime dttLatestIncomingSuccess = DateTime.MinValue;
            if (string.IsNullOrEmpty(strDestinationCallsign))
            {
                return false;
            }

            lock (lockHistory)
            {
                bool blnCachedHold;
                if (dicStationReceiveHold.TryGetValue(
                    strDestinationCallsign, out blnCachedHold) &&
                    !blnCachedHold)
                {
                    // A cached false is returned until LoadCallHistory clears the cache. A cached
                    // hold is evaluated again, so it lapses once its window has passed.
                    return blnCachedHold;
                }

                foreach (KeyValuePair<string, ChannelStats> objPath in
                    dicHistory)
                {
                    ChannelStats objChannel = objPath.Value;
                    if (objChannel == null)
                    {
                        continue;
                    }

                    if (string.Equals(
                        objChannel.strOtherCallsign,
                        strDestinationCallsign,
                        StringComparison.OrdinalIgnoreCase))
                    {
                        DateTime dttOutgoingSuccess =
                            objChannel.GetLastOutgoingSuccess();
                        if (dttOutgoingSuccess >
                            dttLatestIncomingSuccess)
                        {
                            dttLatestIncomingSuccess =
                                dttOutgoingSuccess;
                        }
                    }
                    if (string.Equals(
                        objChannel.strReportingCallsign,
                        strDestinationCallsign,
                        StringComparison.OrdinalIgnoreCase))
                    {
                        DateTime dttInboundSuccess =
                            objChannel.GetLastIncomingSuccess();
                        if (dttInboundSuccess >
                            dttLatestIncomingSuccess)
                        {
                            dttLatestIncomingSuccess =
                                dttInboundSuccess;
                        }
                    }
                }
                double dblHoursSinceRecentSuccess =
                    (dttNow - dttLatestIncomingSuccess).TotalHours;
                // A future-dated success abandons the check without caching, so it is evaluated
                // again on the next call.
                if (dblHoursSinceRecentSuccess <
                    -dblAllowedHistoryClockSkewHours)
                {
                    return false;
                }

                foreach (KeyValuePair<string, ChannelStats> objPath in
                    dicHistory)
                {
                    ChannelStats objChannel = objPath.Value;
                    if (objChannel == null)
                    {
                        continue;
                    }
                    if (!string.Equals(
                        objChannel.strOtherCallsign,
                        strDestinationCallsign,
                        StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }

                    DateTime dttLastFail = objChannel.GetLastFail();
                    // A failure that predates the destination's latest proven success is ignored.
                    if (dttLastFail <= dttLatestIncomingSuccess)
                    {
                        continue;
                    }
                    int intReceiveFailurePenalty =
                        GetDirectedFailurePenalty(objChannel, dttNow);
                    if (intReceiveFailurePenalty ==
                        intSevereFailureBias ||
                        intReceiveFailurePenalty ==
                            intIntermediateFailureBias)
                    {
                        intHistoryRiskInboundPaths++;
                        // A severe path counts 2 and an intermediate path 1. Two severe paths and
                        // one intermediate give three paths with credit 5, which is enough; three
                        // intermediate paths give credit 3, which is not.
                        intHistoryRiskCredit +=
                            intReceiveFailurePenalty ==
                                intSevereFailureBias ? 2 : 1;
                        if (dttLastFail >
                            dttLatestInboundFailure)
                        {
                            dttLatestInboundFailure = dttLastFail;
                        }
                    }
                }

                bool blnHold = false;
                if (intHistoryRiskInboundPaths >= 3 &&
                    intHistoryRiskCredit >= 4)
                {
                    double dblHoursSinceFailure =
                        (dttNow - dttLatestInboundFailure).TotalHours;
                    if (dblHoursSinceFailure <
                        -dblAllowedHistoryClockSkewHours)
                    {
                        // A future-dated failure is not cached either, so it is rechecked on the
                        // next call.
                        return false;
                    }
                    blnHold = dblHoursSinceFailure <=
                        dblFailureHoldHours;
                }

                // Both outcomes are cached, including false.
                dicStationReceiveHold[strDestinationCallsign] = blnHold;
                return blnHold;
            }
        }
        /// <summary>
        /// Clamps a bias into -m_intMaxCallHistoryBias..m_intMaxCallHistoryBias. With the default
        /// of 15, a bias of 22 becomes 15 and -30 becomes -15.
        /// </summary>
        private int LimitBias(int Bias)
        {
            int bias = Bias;
            if (bias < -m_intMaxCallHistoryBias)
            {
                bias = -m_intMaxCallHistoryBias;
            }
            else if (bias > m_intMaxCallHistoryBias)
            {
                bias = m_intMaxCallHistoryBias;
            }
            return (bias);
        }
        /// <summary>
        /// The key is direction-sensitive and case-sensitive: A|B and B|A are separate records. The
        /// separator keeps "AB" + "C" distinct from "A" + "BC".
        /// </summary>
        public string CallHistoryPath(string ReportingCallsign, string OtherCallsign)
        {
            return (ReportingCallsign + '|' + OtherCallsign);
        }
        /// <summary>
        /// Null or empty gives the empty string, which GetStationFailurePenalty treats as no
        /// station and scores 0.
        /// </summary>
        private string NormalizeHistoryCallsign(string Callsign)
        {
            if (string.IsNullOrEmpty(Callsign))
            {
                return "";
            }
            return Callsign.Trim().ToUpperInvariant();
        }
        /// <summary>
        /// Fills the outgoing and incoming success dates, when they are absent or equal to the
        /// DateTime.MinValue stamp, from the total-success date. Dates already present are left as
        /// they are, so a second call changes nothing. For example, 5 successes with 5 incoming
        /// leave the outgoing date at DateTime.MinValue and set the incoming date to the last
        /// success.
        /// </summary>
        private void InitializeCompatibleHistoryFields(ChannelStats objChannel)
        {
            if (objChannel == null)
            {
                return;
            }
            int intOutgoingSuccesses = Math.Max(0, objChannel.intNumSuccess);
            // Incoming is clamped into 0..total successes, matching how ConnectionBias splits the
            // counts.
            int intIncomingSuccesses = Math.Min(
                Math.Max(0, objChannel.intNumIncoming), intOutgoingSuccesses);

            // Records written before the incoming/outgoing split have no
            // direction-specific success date. Fall back to the total-success
            // date only when successes in that direction were counted.
            if (
                string.IsNullOrEmpty(
                    objChannel.strLastOutgoingSuccess) ||
                objChannel.strLastOutgoingSuccess == "00010101000000")
            {
                objChannel.SetLastOutgoingSuccess(
                    intOutgoingSuccesses > intIncomingSuccesses
                        ? objChannel.GetLastSuccess()
                        : DateTime.MinValue);
            }
            if (
                string.IsNullOrEmpty(
                    objChannel.strLastIncomingSuccess) ||
                objChannel.strLastIncomingSuccess == "00010101000000")
            {
                objChannel.SetLastIncomingSuccess(intIncomingSuccesses > 0
                    ? objChannel.GetLastSuccess()
                    : DateTime.MinValue);
            }
        }
    }
}
