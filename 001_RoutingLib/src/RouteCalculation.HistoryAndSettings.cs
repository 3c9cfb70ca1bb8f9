/*
 * Tracks link outcomes between relay stations in two layers. The first is a call-history cache of
 * per-pair success and failure counts, mirrored to a SQL store as JSON. The second is an in-memory
 * per-band failure state that turns four consecutive failures into a hold of about 30 minutes.
 * NoteGoodConnection and NoteFailedConnection copy the cached record, change it and pass it to
 * StoreChannelStats, which keeps the newest record and invalidates per-station caches. The band
 * methods share dicBandFailureState under lockBandFailureState and raise hold start and release
 * events only after leaving the lock. The rest is a name-keyed settings store plus helpers that
 * publish and read relay versions, frequency lists and excluded stations through either a local
 * database or the network service.
 */
using MD5lib;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using RMSDatabaseLib;
using WinlinkInterop;
using WinlinkServiceClasses;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        /// <summary>
        /// Returns a detached copy of the cached record for the pair, or null when none is cached,
        /// so callers can change counts and timestamps without touching the cached object.
        /// StoreChannelStats then compares the cached record against the changed copy, which only
        /// works because the two are different objects. It reads dicHistory without locking; both
        /// callers here hold lockHistory around the call.
        /// </summary>
        ChannelStats GetChannelStatsCopy(string ReportingCallsign, string OtherCallsign)
        {
            string strPath = CallHistoryPath(ReportingCallsign, OtherCallsign);

            ChannelStats cached;
            if (!dicHistory.TryGetValue(strPath, out cached))
            {
                return null;
            }

            // Every field is copied one by one; a field added to ChannelStats must be added here
            // too, or updates made through NoteGoodConnection and NoteFailedConnection would drop
            // its value.
            ChannelStats copy = new ChannelStats();
            copy.strReportingCallsign = cached.strReportingCallsign;
            copy.strOtherCallsign = cached.strOtherCallsign;
            copy.strLastCall = cached.strLastCall;
            copy.strLastSuccess = cached.strLastSuccess;
            copy.strLastOutgoingSuccess = cached.strLastOutgoingSuccess;
            copy.strLastIncomingSuccess = cached.strLastIncomingSuccess;
            copy.strLastFail = cached.strLastFail;
            copy.intNumSuccess = cached.intNumSuccess;
            copy.intNumIncoming = cached.intNumIncoming;
            copy.intNumFail = cached.intNumFail;
            copy.intConsecutiveOutgoingFail = cached.intConsecutiveOutgoingFail;
            return copy;
        }

        /// <summary>
        /// Counts a failed link on one band between two stations and returns true only when this
        /// failure starts a hold. Four consecutive counted failures start a hold of 30 minutes plus
        /// the jitter, clamped to 0..intMaximumBandHoldJitterSeconds; a jitter of 45 within the cap
        /// gives a hold ending 30 min 45 s from now. Empty callsigns or a frequency that maps to
        /// band 0 return false with no state change.
        /// </summary>
        public bool NoteBandLinkFailure(string ReportingCallsign, string OtherCallsign,
            double dblFrequencyKHz, int intRetryJitterSeconds = 0)
        {
            ReportingCallsign = NormalizeHistoryCallsign(ReportingCallsign);
            OtherCallsign = NormalizeHistoryCallsign(OtherCallsign);
            // RoutingBand turns kHz into whole MHz, so 14105 kHz and 14109.5 kHz fall in band 14
            // and share one failure counter.
            int intBand = RoutingBand(dblFrequencyKHz);
            if (String.IsNullOrEmpty(ReportingCallsign) || String.IsNullOrEmpty(OtherCallsign) || intBand == 0)
            {
                return false;
            }

            string strPath = BandFailurePath(ReportingCallsign, OtherCallsign, intBand);
            DateTime dttNow = DateTime.UtcNow;
            BandHoldChangedEventArgs objExpired = null;
            BandHoldChangedEventArgs objStarted = null;
            bool isCreateHold = false;

            // All band state is read and written under lockBandFailureState; events are only built
            // here and raised after the lock is released, so handlers never run while it is held.
            lock (lockBandFailureState)
            {
                BandFailureState objState;
                if (!dicBandFailureState.TryGetValue(strPath, out objState))
                {
                    objState = new BandFailureState();
                    dicBandFailureState[strPath] = objState;
                }
                else
                {
                    // The older hold must retire before a new failure creates another hold.
                    if (objState.HoldUntilUtc > dttNow)
                    {
                        // Returns before incrementing, so failures during a running hold neither
                        // count toward the next hold nor extend the current one.
                        return false;
                    }

                    // A hold whose end time has passed but was never cleared is retired here. The
                    // event is built before the fields are reset because
                    // MakeBandHoldChangedEventArgs reads HoldStartedUtc and HoldUntilUtc to report
                    // the hold length, and the MinValue check keeps a state that never held from
                    // reporting a release.
                    if (objState.HoldUntilUtc != DateTime.MinValue)
                    {
                        objExpired = MakeBandHoldChangedEventArgs(objState, objState.LastFailureFrequencyKHz,
                            dttNow, BandHoldChangeType.Released, BandHoldReleaseReason.Expired);
                        objState.HoldStartedUtc = DateTime.MinValue;
                        objState.HoldUntilUtc = DateTime.MinValue;
                    }
                    // Give the other RMS an opportunity to explicitly notify us we are in a HOLD state by
                    // expiring our in-memory state if it has been awhile since we had a communication failure
                    if ((dttNow - objState.LastFailureUtc).TotalHours > 2)
                    {
                        // With more than two hours since the last failure, counting starts over on
                        // a new state. Failures at 0, 10 and 20 minutes followed by one at three
                        // hours therefore do not reach four. Any Expired event built above is
                        // still raised.
                        objState = new BandFailureState();
                        dicBandFailureState[strPath] = objState;
                    }
                }

                // Identity fields are written on every failure so that a state just created or
                // replaced above carries the callsigns and band that the events report.
                objState.ReportingCallsign = ReportingCallsign;
                objState.DestinationCallsign = OtherCallsign;
                objState.BandMHz = intBand;
                objState.ConsecutiveFailures++;
                objState.LastFailureUtc = dttNow;
                // LastFailureFrequencyKHz is what later Expired events report, since an expiry has
                // no triggering frequency of its own.
                objState.LastFailureFrequencyKHz = dblFrequencyKHz;

                // The threshold 4 is also passed as a literal in MakeBandHoldChangedEventArgs, so
                // the two must change together. The counter returns to zero when a hold starts,
                // and failures during the hold are not counted, so after it lapses four more
                // failures are needed for the next hold.
                if (objState.ConsecutiveFailures >= 4)
                {
                    objState.ConsecutiveFailures = 0;
                    objState.HoldStartedUtc = dttNow;
                    // Negative jitter becomes 0, and values above intMaximumBandHoldJitterSeconds
                    // are cut down to it.
                    int intCappedRetryJitterSeconds = Math.Min(intMaximumBandHoldJitterSeconds, Math.Max(0, intRetryJitterSeconds));
                    objState.HoldUntilUtc = dttNow.AddMinutes(30d).AddSeconds(intCappedRetryJitterSeconds);
                    objStarted = MakeBandHoldChangedEventArgs(objState, dblFrequencyKHz, dttNow,
                        BandHoldChangeType.Started, BandHoldReleaseReason.None);
                    isCreateHold = true;
                }
            }

            // The release is raised before the start so listeners see the old hold end before a
            // new one begins; either argument is null when that transition did not happen.
            OnBandHoldChanged(objExpired);
            OnBandHoldChanged(objStarted);
            return isCreateHold;
        }

        /// <summary>
        /// A successful link drops the pair's band state, which resets the failure count. An active
        /// hold is reported as released by LinkSuccess with the success frequency. A lapsed hold
        /// that was never cleared is reported as Expired with the last failure frequency. With no
        /// state for the key, nothing is raised.
        /// </summary>
        public void NoteBandLinkSuccess(string ReportingCallsign, string OtherCallsign, double dblFrequencyKHz)
        {
            ReportingCallsign = NormalizeHistoryCallsign(ReportingCallsign);
            OtherCallsign = NormalizeHistoryCallsign(OtherCallsign);
            int intBand = RoutingBand(dblFrequencyKHz);
            if (String.IsNullOrEmpty(ReportingCallsign) || String.IsNullOrEmpty(OtherCallsign) || intBand == 0)
            {
                return;
            }

            string strPath = BandFailurePath(ReportingCallsign, OtherCallsign, intBand);
            BandHoldChangedEventArgs objReleased = null;
            DateTime dttNow = DateTime.UtcNow;

            lock (lockBandFailureState)
            {
                BandFailureState objState;
                if (dicBandFailureState.TryGetValue(strPath, out objState))
                {
                    if (objState.HoldUntilUtc > dttNow)
                    {
                        objReleased = MakeBandHoldChangedEventArgs(objState, dblFrequencyKHz, dttNow,
                            BandHoldChangeType.Released, BandHoldReleaseReason.LinkSuccess);
                    }
                    else if (objState.HoldUntilUtc != DateTime.MinValue)
                    {
                        objReleased = MakeBandHoldChangedEventArgs(objState, objState.LastFailureFrequencyKHz,
                            dttNow, BandHoldChangeType.Released, BandHoldReleaseReason.Expired);
                    }
                    // Removing the entry rather than zeroing it means the next failure starts from
                    // a new BandFailureState.
                    dicBandFailureState.Remove(strPath);
                }
            }

            OnBandHoldChanged(objReleased);
        }

        /// <summary>
        /// Sweeps every band state of one reporting station and retires holds whose end time has
        /// passed, raising one Expired event per hold after the lock is released. Entries stay in
        /// the dictionary with their failure counts; only the hold fields are cleared. The callsign
        /// match is case-insensitive.
        /// </summary>
        public void EvaluateBandHolds(string ReportingCallsign)
        {
            ReportingCallsign = NormalizeHistoryCallsign(ReportingCallsign);
            if (String.IsNullOrEmpty(ReportingCallsign))
            {
                return;
            }

            DateTime dttNow = DateTime.UtcNow;
            List<BandHoldChangedEventArgs> lstExpired = new List<BandHoldChangedEventArgs>();

            lock (lockBandFailureState)
            {
                foreach (BandFailureState objState in dicBandFailureState.Values)
                {
                    // Both tests on HoldUntilUtc are needed: MinValue marks no hold, and since it
                    // is also <= now it would otherwise produce a release for a hold that never
                    // existed.
                    if (String.Equals(objState.ReportingCallsign, ReportingCallsign, StringComparison.OrdinalIgnoreCase)
                        && objState.HoldUntilUtc != DateTime.MinValue && objState.HoldUntilUtc <= dttNow)
                    {
                        lstExpired.Add(MakeBandHoldChangedEventArgs(objState, objState.LastFailureFrequencyKHz,
                            dttNow, BandHoldChangeType.Released, BandHoldReleaseReason.Expired));
                        // Changing fields inside the foreach is allowed because only the state
                        // objects change, not the dictionary, so the enumeration stays valid.
                        objState.HoldStartedUtc = DateTime.MinValue;
                        objState.HoldUntilUtc = DateTime.MinValue;
                    }
                }
            }

            foreach (BandHoldChangedEventArgs objEvent in lstExpired)
            {
                OnBandHoldChanged(objEvent);
            }
        }

        /// <summary>
        /// Returns the minutes left on an active hold for the pair's band, so a hold ending 12 min
        /// 30 s from now returns 12.5. It returns 0 when there is no hold, no state or band 0. As
        /// side effects it retires a lapsed hold with an Expired event and prunes the entry when no
        /// hold is running and the last failure is over two hours old.
        /// </summary>
        private double BandHoldDelayMinutes(string ReportingCallsign, string OtherCallsign, double dblFrequencyKHz)
        {
            int intBand = RoutingBand(dblFrequencyKHz);
            if (intBand == 0)
            {
                return 0;
            }

            string strPath = BandFailurePath(NormalizeHistoryCallsign(ReportingCallsign),
                NormalizeHistoryCallsign(OtherCallsign), intBand);
            DateTime dttNow = DateTime.UtcNow;
            BandHoldChangedEventArgs objExpired = null;
            double dblRemainingMinutes = 0;

            lock (lockBandFailureState)
            {
                BandFailureState objState;
                if (!dicBandFailureState.TryGetValue(strPath, out objState))
                {
                    return 0;
                }
                if (objState.HoldUntilUtc > dttNow)
                {
                    dblRemainingMinutes = (objState.HoldUntilUtc - dttNow).TotalMinutes;
                }
                else if (objState.HoldUntilUtc != DateTime.MinValue)
                {
                    objExpired = MakeBandHoldChangedEventArgs(objState, objState.LastFailureFrequencyKHz,
                        dttNow, BandHoldChangeType.Released, BandHoldReleaseReason.Expired);
                    objState.HoldStartedUtc = DateTime.MinValue;
                    objState.HoldUntilUtc = DateTime.MinValue;
                }

                // Prune stale clean states over hours; hold-based throttling remains up to HoldUntilUtc.
                if (dblRemainingMinutes == 0)
                {
                    // Only a state with no running hold is pruned, so an entry is never dropped
                    // while it still throttles. After a two-hour gap NoteBandLinkFailure would
                    // discard the counts anyway, so removing the entry here changes no later
                    // outcome.
                    if ((dttNow - objState.LastFailureUtc).TotalHours > 2)
                    {
                        dicBandFailureState.Remove(strPath);
                    }
                }
            }

            OnBandHoldChanged(objExpired);
            return dblRemainingMinutes;
        }

        /// <summary>
        /// Builds the event payload from the state's current fields, so callers must call it before
        /// resetting the hold times. The hold length is HoldUntilUtc minus HoldStartedUtc in
        /// minutes, floored at zero: a new hold with 45 s of jitter reports 30.75, and a state with
        /// both fields at MinValue reports 0. The literal 4 is the failure threshold from
        /// NoteBandLinkFailure.
        /// </summary>
        private BandHoldChangedEventArgs MakeBandHoldChangedEventArgs(BandFailureState objState,
            double dblTriggerFrequencyKHz, DateTime dttTransitionTimeUtc,
            BandHoldChangeType enmChangeType, BandHoldReleaseReason enmReleaseReason)
        {
            return new BandHoldChangedEventArgs(
                objState.ReportingCallsign,
                objState.DestinationCallsign,
                objState.BandMHz,
                dblTriggerFrequencyKHz,
                4,
                Math.Max(0, (objState.HoldUntilUtc - objState.HoldStartedUtc).TotalMinutes),
                objState.HoldStartedUtc,
                objState.HoldUntilUtc,
                dttTransitionTimeUtc,
                enmChangeType,
                enmReleaseReason);
        }

        /// <summary>
        /// Maps kHz to a whole-MHz band and returns 0 for anything that cannot name a band: NaN,
        /// infinities, zero or negative input, values under 1000 kHz (500 kHz floors to 0) and
        /// results too large for an int. Each caller here treats 0 as no band.
        /// </summary>
        private int RoutingBand(double dblFrequencyKHz)
        {
            if (double.IsNaN(dblFrequencyKHz) || double.IsInfinity(dblFrequencyKHz) || dblFrequencyKHz <= 0)
            {
                return 0;
            }

            double dblBandMHz = Math.Floor(dblFrequencyKHz / 1000.0);
            if (dblBandMHz < 1 || dblBandMHz > int.MaxValue)
            {
                return 0;
            }

            return (int)dblBandMHz;
        }

        /// <summary>
        /// Key for band state, joining the callsigns and band with '|', so callsigns A and B on
        /// band 7 give "A|B|7". The invariant culture keeps the band digits the same under every
        /// locale.
        /// </summary>
        private string BandFailurePath(string ReportingCallsign, string OtherCallsign, int intBand)
        {
            return ReportingCallsign + "|" + OtherCallsign + "|" + intBand.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Records one successful connection, starting from a copy of the cached record or from a
        /// new one with one success. Incoming calls also raise the incoming count. For outgoing
        /// calls it stamps the last outgoing success and zeroes the consecutive outgoing failure
        /// count; incoming successes leave that count alone. StoreChannelStats takes lockHistory
        /// again, which Monitor allows on the same thread.
        /// </summary>
        public void NoteGoodConnection(string ReportingCallsign, string OtherCallsign, bool Incoming = false)
        {
            ReportingCallsign = NormalizeHistoryCallsign(ReportingCallsign);
            OtherCallsign = NormalizeHistoryCallsign(OtherCallsign);
            lock (lockHistory)
            {
                ChannelStats objChannelStats = GetChannelStatsCopy(ReportingCallsign, OtherCallsign);
                if (objChannelStats != null)
                {
                    objChannelStats.intNumSuccess++;
                }
                else
                {
                    objChannelStats = new ChannelStats();
                    objChannelStats.strReportingCallsign = ReportingCallsign;
                    objChannelStats.strOtherCallsign = OtherCallsign;
                    objChannelStats.intNumSuccess = 1;
                }
                if (Incoming)
                {
                    objChannelStats.intNumIncoming++;
                }

                // One timestamp feeds every Set call, so last call and last success match exactly.
                // If the cached last call compares equal, the raised count still lets
                // HasMonotonicCountIncrease accept the update.
                DateTime dttNow = DateTime.UtcNow;
                objChannelStats.SetLastSuccess(dttNow);
                if (Incoming)
                {
                    objChannelStats.SetLastIncomingSuccess(dttNow);
                }
                else
                {
                    objChannelStats.SetLastOutgoingSuccess(dttNow);
                    objChannelStats.intConsecutiveOutgoingFail = 0;
                }

                objChannelStats.SetLastCall(dttNow);
                StoreChannelStats(objChannelStats);
            }
        }
        /// <summary>
        /// Records one failed connection by raising both the total and the consecutive outgoing
        /// failure counts, or by creating a record with both at one. This keeps
        /// intConsecutiveOutgoingFail no higher than intNumFail, which StoreChannelStats requires.
        /// </summary>
        public void NoteFailedConnection(string ReportingCallsign, string OtherCallsign)
        {
            ReportingCallsign = NormalizeHistoryCallsign(ReportingCallsign);
            OtherCallsign = NormalizeHistoryCallsign(OtherCallsign);
            lock (lockHistory)
            {
                ChannelStats objChannelStats = GetChannelStatsCopy(ReportingCallsign, OtherCallsign);
                if (objChannelStats != null)
                {
                    objChannelStats.intNumFail++;
                    objChannelStats.intConsecutiveOutgoingFail++;
                }
                else
                {
                    objChannelStats = new ChannelStats();
                    objChannelStats.strReportingCallsign = ReportingCallsign;
                    objChannelStats.strOtherCallsign = OtherCallsign;
                    objChannelStats.intNumFail = 1;
                    objChannelStats.intConsecutiveOutgoingFail = 1;
                }

                DateTime dttNow = DateTime.UtcNow;
                objChannelStats.SetLastFail(dttNow);
                objChannelStats.SetLastCall(dttNow);
                StoreChannelStats(objChannelStats);
            }
        }
        /// <summary>
        /// Purges database records older than intExpirationDays, then rebuilds dicHistory from only
        /// the cached records whose last call is younger than that. With 30 days, a record last
        /// called 31 days ago is dropped and one called 29.5 days ago is kept. The station health
        /// and receive-hold caches are cleared with it, and the database call's result is returned.
        /// </summary>
        public bool ExpireCallHistory()
        {
            bool blnDelete = m_objSQLdatabase.CallHistoryExpire(intExpirationDays);
            List<ChannelStats> lstChannels = new List<ChannelStats>();
            DateTime dttNow = DateTime.UtcNow;

            // Update local dictionaries accordingly
            lock (lockHistory)
            {
                foreach (KeyValuePair<string, ChannelStats> kvp in dicHistory)
                {
                    if ((dttNow - kvp.Value.GetLastCall()).TotalDays < intExpirationDays)
                    {
                        lstChannels.Add(kvp.Value);
                    }
                }

                // Clean-up old call histories here
                dicHistory.Clear();
                foreach (ChannelStats objChannel in lstChannels)
                {
                    // Keys are rebuilt with CallHistoryPath from each record's own callsigns, the
                    // same way StoreChannelStats builds them on insert.
                    string strPath = CallHistoryPath(objChannel.strReportingCallsign, objChannel.strOtherCallsign);
                    dicHistory.Add(strPath, objChannel);
                }

                dicStationHealthEvaluation.Clear();
                dicStationReceiveHold.Clear();
            }

            return blnDelete;
        }
        /// <summary>
        /// Round-trip check of the storage path. It stores a synthetic record with one failure and
        /// three successes for two test callsigns, reads it back from the database through
        /// GetChannelStats and stores the read-back copy again. It returns that copy's success
        /// count, which is 3 when the record survived the round trip, or -1 when the database had
        /// no record or unparseable JSON. The record also enters dicHistory like any other.
        /// </summary>
        public int TestCallHistory()
        {
            ChannelStats objChannelStats = new ChannelStats();
            objChannelStats.strReportingCallsign = "XX0TST";
            objChannelStats.strOtherCallsign = "XX1TST";
            objChannelStats.intNumFail = 1;
            objChannelStats.intNumSuccess = 3;

            // Use NOW as the last call for test
            DateTime dttNow = DateTime.UtcNow;
            objChannelStats.SetLastCall(dttNow);
            objChannelStats.SetLastFail(dttNow);
            objChannelStats.SetLastSuccess(dttNow);
            objChannelStats.SetLastOutgoingSuccess(dttNow);

            bool blnStatus = StoreChannelStats(objChannelStats);
            phs(blnStatus.ToString());

            ChannelStats objChannelCheck = GetChannelStats("XX0TST", "XX1TST");
            if (objChannelCheck == null)
            {
                return -1;
            }
            else
            {
                // The read-back copy has the same last call as the record just cached.
                // StoreChannelStats therefore returns true without a database write, both when the
                // fields match and when no count rose.
                blnStatus = StoreChannelStats(objChannelCheck);
                phs(blnStatus.ToString());
                return objChannelCheck.intNumSuccess;
            }
        }
        /// <summary>
        /// Get latest version of channel stats from central database authority
        /// Pack it into the channel stat object and return it
        /// </summary>
        private ChannelStats GetChannelStats(string ReportingCallsign, string OtherCallsign)
        {
            // Reads straight from the database, bypassing dicHistory, and turns both an absent
            // record and a deserialization failure into null. Callsigns are used as given, without
            // NormalizeHistoryCallsign.
            string strPath = CallHistoryPath(ReportingCallsign, OtherCallsign);
            string strJson = m_objSQLdatabase.CallHistoryFind(strPath);
            if (strJson == null || strJson == "")
            {
                return null;
            }

            try
            {
                return JsonSerializer<ChannelStats>.DeSerialize(strJson);
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Returns the stored JSON for the pair, or an empty string (never null) when there is
        /// none; callsigns are used as given rather than normalized.
        /// </summary>
        public string GetChannelStatsJson(string ReportingCallsign, string OtherCallsign)
        {
            string strJSon = m_objSQLdatabase.CallHistoryFind(CallHistoryPath(ReportingCallsign, OtherCallsign));
            if (strJSon == null || strJSon == "")
            {
                return "";
            }
            else
            {
                return strJSon;
            }
        }
        /// <summary>
        /// Central write path for call history. It normalizes the callsigns and rejects empty ones,
        /// or a consecutive failure count outside 0..intNumFail. It then merges by last-call time:
        /// an older record is ignored, a newer one replaces the cached record, and one with the
        /// same time is accepted only if it differs and HasMonotonicCountIncrease holds. Ignored
        /// records return true without a database write; false means invalid input, empty JSON or a
        /// failed database store.
        /// </summary>
        public bool StoreChannelStats(ChannelStats objChannel)
        {
            if (objChannel == null)
            {
                return false;
            }
            objChannel.strReportingCallsign = NormalizeHistoryCallsign(objChannel.strReportingCallsign);
            objChannel.strOtherCallsign = NormalizeHistoryCallsign(objChannel.strOtherCallsign);
            if (objChannel.strReportingCallsign == "" || objChannel.strOtherCallsign == "")
            {
                return false;
            }
            // InitializeCompatibleHistoryFields runs before the range check, so the check sees
            // whatever values it sets.
            InitializeCompatibleHistoryFields(objChannel);
            if (objChannel.intConsecutiveOutgoingFail < 0 || objChannel.intConsecutiveOutgoingFail > objChannel.intNumFail)
            {
                return false;
            }

            string strPath = CallHistoryPath(objChannel.strReportingCallsign, objChannel.strOtherCallsign);

            lock (lockHistory)
            {
                ChannelStats objCurrent;
                // In the same-time case, take cached counts of success 3, incoming 0 and fail 1. A
                // record with success 4 replaces it, while one with success 4 and fail 0 is
                // ignored because a count went down.
                if (dicHistory.TryGetValue(strPath, out objCurrent))
                {
                    DateTime dttCurrentLastCall = objCurrent.GetLastCall();
                    DateTime dttNewLastCall = objChannel.GetLastCall();
                    if (dttCurrentLastCall > dttNewLastCall)
                    {
                        return true;
                    }
                    if (dttCurrentLastCall == dttNewLastCall)
                    {
                        if (AreChannelStatsEqual(objCurrent, objChannel))
                        {
                            return true;
                        }
                        if (!HasMonotonicCountIncrease(objCurrent, objChannel))
                        {
                            return true;
                        }
                    }
                    // The caller's object becomes the cached record, so later changes to it show
                    // up in the cache; the Note methods hand over a fresh copy each time.
                    dicHistory[strPath] = objChannel;
                }
                else
                {
                    dicHistory.Add(strPath, objChannel);
                }
                // Every accepted change removes the per-station entries for both callsigns, so
                // stale health and receive-hold results are not reused.
                dicStationHealthEvaluation.Remove(objChannel.strReportingCallsign);
                dicStationHealthEvaluation.Remove(objChannel.strOtherCallsign);
                dicStationReceiveHold.Remove(objChannel.strReportingCallsign);
                dicStationReceiveHold.Remove(objChannel.strOtherCallsign);
            }

            // Serialization and the database write run after lockHistory is released, so the lock
            // covers only the cache update.
            string strJson = JsonSerializer<ChannelStats>.Serialize(objChannel);
            if (strJson != null && strJson != "")
            {
                return m_objSQLdatabase.CallHistoryStore(strPath, strJson, objChannel.strLastCall);
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Field-by-field comparison used only when both records share a last call; the string
        /// fields compare by value with ==.
        /// </summary>
        private bool AreChannelStatsEqual(ChannelStats objCurrent, ChannelStats objNew)
        {
            return objCurrent.strReportingCallsign == objNew.strReportingCallsign
                && objCurrent.strOtherCallsign == objNew.strOtherCallsign
                && objCurrent.strLastCall == objNew.strLastCall
                && objCurrent.strLastSuccess == objNew.strLastSuccess
                && objCurrent.strLastOutgoingSuccess == objNew.strLastOutgoingSuccess
                && objCurrent.strLastIncomingSuccess == objNew.strLastIncomingSuccess
                && objCurrent.strLastFail == objNew.strLastFail
                && objCurrent.intNumSuccess == objNew.intNumSuccess
                && objCurrent.intNumIncoming == objNew.intNumIncoming
                && objCurrent.intNumFail == objNew.intNumFail
                && objCurrent.intConsecutiveOutgoingFail == objNew.intConsecutiveOutgoingFail;
        }

        /// <summary>
        /// Returns true when no count went down and at least one went up. For (success, incoming,
        /// fail), going from (3,0,1) to (3,1,1) is true, to (3,0,1) is false and to (4,0,0) is
        /// false. intConsecutiveOutgoingFail is not compared, so a same-time record that changes
        /// only that count is ignored.
        /// </summary>
        private bool HasMonotonicCountIncrease(ChannelStats objCurrent, ChannelStats objNew)
        {
            if (objNew.intNumSuccess < objCurrent.intNumSuccess
                || objNew.intNumIncoming < objCurrent.intNumIncoming
                || objNew.intNumFail < objCurrent.intNumFail)
            {
                return false;
            }

            return objNew.intNumSuccess > objCurrent.intNumSuccess
                || objNew.intNumIncoming > objCurrent.intNumIncoming
                || objNew.intNumFail > objCurrent.intNumFail;
        }

        /// <summary>
        /// Keeps the key and, when the interop object exists, passes it on at once.
        /// </summary>
        public void SetWebServiceKey(string strKey)
        {
            strWebServiceKey = strKey;
            if (m_objWL2KInterop != null)
            {
                m_objWL2KInterop.SetWebServiceKey(strKey);
            }
        }
        public void SetUseOldVoacap(bool blnUseOld)
        {
        }
        public void ForceRmsRouting(string strRMS)
        {
            strForceRmsRouting = strRMS;
        }
        public void SetOverridePropagation(bool blnOverride)
        {
            blnOverridePropagation = blnOverride;
        }
        public void SetDebugMode(bool blnDebug)
        {
            blnDebugMode = blnDebug;
        }
        /// <summary>
        /// Sets a numeric routing setting by case-insensitive name and returns false for an unknown
        /// name; a null name throws on ToUpper. "SFI" is stored in a double field.
        /// "MAX_TRANSIT_HOURS" alone uses underscores, so callers must spell it that way.
        /// </summary>
        public bool SetIntParameter(string strParameter, int intValue)
        {
            switch (strParameter.ToUpper())
            {
                case "SFI":
                    m_dblSFI = intValue;
                    break;
                case "RF POWER":
                    m_intRFpower = intValue;
                    break;
                case "REQUIRED SNR":
                    m_intRequiredSNR = intValue;
                    break;
                case "MAX DELAY HOURS":
                    m_intMaxDelayHours = intValue;
                    break;
                case "MIN AUTO PATH QUALITY":
                    m_intMinAutoPathQuality = intValue;
                    break;
                case "MIN AUTO PATH RELIABILITY":
                    m_intMinAutoPathReliability = intValue;
                    break;
                case "MAX HOPS":
                    m_intMaxHops = intValue;
                    break;
                case "MAX_TRANSIT_HOURS":
                    m_dblMaxTransitHours = intValue;
                    break;
                case "MIN PACTOR MODE":
                    m_intMinPactorMode = intValue;
                    break;
                case "MAX PACTOR MODE":
                    m_intMaxPactorMode = intValue;
                    break;
                case "MAX MPS":
                    m_intMaxMPS = intValue;
                    break;
                case "PROPAGATION SLEEP":
                    m_intPropagationSleep = intValue;
                    break;
                case "MAX CALL HISTORY BIAS":
                    m_intMaxCallHistoryBias = intValue;
                    break;
                default:
                    return false;
            }
            return true;
        }
        /// <summary>
        /// Double counterpart of SetIntParameter with the same lookup rules; "SFI" is shared with
        /// it, so whichever setter runs last decides the value.
        /// </summary>
        public bool SetDoubleParameter(string strParameter, double dblValue)
        {
            switch (strParameter.ToUpper())
            {
                case "SFI":
                    m_dblSFI = dblValue;
                    break;
                case "SFI PROPORTION":
                    m_dblSFIproportion = dblValue;
                    break;
                case "MULTIPATH TOLERANCE":
                    m_dblMultipathTolerance = dblValue;
                    break;
                case "MULTIPATH DELAY":
                    m_dblMultipathDelay = dblValue;
                    break;
                case "HOP DELAY AUTO":
                    m_dblHopDelayAuto = dblValue;
                    break;
                case "HOP DELAY MANUAL":
                    m_dblHopDelayManual = dblValue;
                    break;
                case "HOP DELAY COLOCATED":
                    m_dblHopDelayCoLocated = dblValue;
                    break;
                case "HOP DELAY PREVIOUS PATH":
                    m_dblHopDelayPreviousPath = dblValue;
                    break;
                case "HOP DELAY EXTRA":
                    dblHopDelayExtra = dblValue;
                    break;
                case "ALT PATH DELAY":
                    m_dblAltPathDelay = dblValue;
                    break;
                case "VARA SPEED FACTOR":
                    m_dblVaraSpeedFactor = dblValue;
                    break;
                default:
                    return false;
            }
            return true;
        }
        public bool SetBoolParameter(string strParameter, bool blnValue)
        {
            switch (strParameter.ToUpper())
            {
                case "AUTOMATIC PATH ADJUSTMENT":
                    m_blnAutomaticPathAdjustment = blnValue;
                    break;
                case "USE SUPPLEMENTAL MPS":
                    m_blnUseSupplementalMPS = blnValue;
                    break;
                case "USE OLD VOACAP":
                    break;
                default:
                    return false;
            }
            return true;
        }
        /// <summary>
        /// Sets a string setting by case-insensitive name. "COLOCATED RMS" also rebuilds the site's
        /// entry in m_dicCoLocatedRMS, but only when m_strSiteCallsign is already non-empty and the
        /// dictionary exists. "SITE CALLSIGN" therefore has to be set first; otherwise only the raw
        /// string is kept.
        /// </summary>
        public bool SetStringParameter(string strParameter, string strValue)
        {
            string strValueUpper = strParameter.ToUpper();
            switch (strValueUpper)
            {
                case "SITE CALLSIGN":
                    m_strSiteCallsign = strValue;
                    break;
                case "PROGRAM FOLDER":
                    m_strProgramDirectory = strValue;
                    break;
                case "DATA FOLDER":
                    m_strDataDirectory = strValue;
                    break;
                case "LOGS FOLDER":
                    m_strLogsDirectory = strValue;
                    break;
                case "ITSHFBC FOLDER":
                    m_strITSHFBCDirectory = strValue;
                    break;
                case "RADIO FORWARDING HOURS":
                    m_strRadioForwardingHours = strValue;
                    break;
                case "COLOCATED RMS":
                    m_strCoLocatedRMS = strValue;
                    // We need a dictionary add here
                    if (m_strSiteCallsign != "" && m_dicCoLocatedRMS != null)
                    {
                        // The old entry goes first so the Add below cannot throw on a duplicate
                        // key, and so an empty value leaves the site with no entry.
                        if (m_dicCoLocatedRMS.ContainsKey(m_strSiteCallsign))
                        {
                            m_dicCoLocatedRMS.Remove(m_strSiteCallsign);
                        }
                        if (strValue != "")
                        {
                            // Split array of colocated callsigns first
                            List<string> lstRMS = new List<string>();
                            // Splits on ';' and drops empty pieces without trimming: "A;B;;C"
                            // gives A, B and C, while "A; B" keeps " B" with its space. If every
                            // piece is empty, no entry is added.
                            foreach (string strRMScallsign in strValue.Split(';'))
                            {
                                if (strRMScallsign != "")
                                {
                                    lstRMS.Add(strRMScallsign);
                                }
                            }
                            if (lstRMS.Count > 0)
                            {
                                m_dicCoLocatedRMS.Add(m_strSiteCallsign, lstRMS);
                            }
                        }
                    }
                    break;
                default:
                    return false;
            }
            return true;
        }
        /// <summary>
        /// Reads an integer setting by case-insensitive name and returns -1 for names it does not
        /// list, including "PROPAGATION SLEEP" and "MAX CALL HISTORY BIAS"; a stored -1 looks the
        /// same. SFI is truncated, so 120.7 gives 120. MAX_TRANSIT_HOURS goes through
        /// Convert.ToInt32, which rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
        /// </summary>
        public int GetIntParameter(string strParameter)
        {
            int intValue;
            switch (strParameter.ToUpper())
            {
                case "SFI":
                    intValue = (int)m_dblSFI;
                    break;
                case "RF POWER":
                    intValue = m_intRFpower;
                    break;
                case "REQUIRED SNR":
                    intValue = m_intRequiredSNR;
                    break;
                case "MAX DELAY HOURS":
                    intValue = m_intMaxDelayHours;
                    break;
                case "MIN AUTO PATH QUALITY":
                    intValue = m_intMinAutoPathQuality;
                    break;
                case "MIN AUTO PATH RELIABILITY":
                    intValue = m_intMinAutoPathReliability;
                    break;
                case "MAX HOPS":
                    intValue = m_intMaxHops;
                    break;
                case "MAX_TRANSIT_HOURS":
                    intValue = System.Convert.ToInt32(m_dblMaxTransitHours);
                    break;
                case "MIN PACTOR MODE":
                    intValue = m_intMinPactorMode;
                    break;
                case "MAX PACTOR MODE":
                    intValue = m_intMaxPactorMode;
                    break;
                case "MAX MPS":
                    intValue = m_intMaxMPS;
                    break;
                default:
                    intValue = -1;
                    break;
            }
            return intValue;
        }
        /// <summary>
        /// Double counterpart that returns -1 for unknown names; the names match
        /// SetDoubleParameter.
        /// </summary>
        public double GetDoubleParameter(string strParameter)
        {
            double dblValue;
            switch (strParameter.ToUpper())
            {
                case "SFI":
                    dblValue = System.Convert.ToDouble(m_dblSFI);
                    break;
                case "SFI PROPORTION":
                    dblValue = m_dblSFIproportion;
                    break;
                case "MULTIPATH TOLERANCE":
                    dblValue = m_dblMultipathTolerance;
                    break;
                case "MULTIPATH DELAY":
                    dblValue = m_dblMultipathDelay;
                    break;
                case "HOP DELAY AUTO":
                    dblValue = m_dblHopDelayAuto;
                    break;
                case "HOP DELAY MANUAL":
                    dblValue = m_dblHopDelayManual;
                    break;
                case "HOP DELAY COLOCATED":
                    dblValue = m_dblHopDelayCoLocated;
                    break;
                case "HOP DELAY PREVIOUS PATH":
                    dblValue = m_dblHopDelayPreviousPath;
                    break;
                case "HOP DELAY EXTRA":
                    dblValue = dblHopDelayExtra;
                    break;
                case "ALT PATH DELAY":
                    dblValue = m_dblAltPathDelay;
                    break;
                case "VARA SPEED FACTOR":
                    dblValue = m_dblVaraSpeedFactor;
                    break;
                default:
                    dblValue = -1;
                    break;
            }
            return dblValue;
        }
        /// <summary>
        /// Unknown names read as false, indistinguishable from a stored false.
        /// </summary>
        public bool GetBoolParameter(string strParameter)
        {
            bool blnValue;
            switch (strParameter.ToUpper())
            {
                case "AUTOMATIC PATH ADJUSTMENT":
                    blnValue = m_blnAutomaticPathAdjustment;
                    break;
                case "USE SUPPLEMENTAL MPS":
                    blnValue = m_blnUseSupplementalMPS;
                    break;
                case "USE OLD VOACAP":
                    blnValue = false;
                    break;
                default:
                    blnValue = false;
                    break;
            }
            return blnValue;
        }
        /// <summary>
        /// Only the four folder settings are readable here; any other name returns an empty string.
        /// </summary>
        public string GetStringParameter(string strParameter)
        {
            string strValue;
            switch (strParameter.ToUpper())
            {
                case "PROGRAM FOLDER":
                    strValue = m_strProgramDirectory;
                    break;
                case "DATA FOLDER":
                    strValue = m_strDataDirectory;
                    break;
                case "LOGS FOLDER":
                    strValue = m_strLogsDirectory;
                    break;
                case "ITSHFBC FOLDER":
                    strValue = m_strITSHFBCDirectory;
                    break;
                default:
                    strValue = "";
                    break;
            }
            return strValue;
        }
        public void SetProgramFolder(string strProgramFolder)
        {
            m_strProgramDirectory = strProgramFolder;
        }
        /// <summary>
        /// Creates the folder when it does not exist, including absent parent folders.
        /// Directory.CreateDirectory throws on an invalid or inaccessible path, by which point the
        /// field has already been updated.
        /// </summary>
        public void SetDataFolder(string strDataFolder)
        {
            m_strDataDirectory = strDataFolder;
            if (!Directory.Exists(m_strDataDirectory))
            {
                Directory.CreateDirectory(m_strDataDirectory);
            }
        }
        /// <summary>
        /// Same behaviour as SetDataFolder, for the logs folder.
        /// </summary>
        public void SetLogsFolder(string strLogsFolder)
        {
            m_strLogsDirectory = strLogsFolder;
            if (!Directory.Exists(m_strLogsDirectory))
            {
                Directory.CreateDirectory(m_strLogsDirectory);
            }
        }
        public void SetCMS(string strCMS)
        {
            strForceCMS = strCMS;
        }
        public string LastCMS()
        {
            return strLastCMS;
        }
        /// <summary>
        /// Formats as year-month-day-hour:minute:second on a 24-hour clock. In a .NET custom format
        /// ':' stands for the current culture's time separator, which is '.' in some cultures, so
        /// the Replace turns those back into colons.
        /// </summary>
        public string FormatStandardDate(DateTime dttDate)
        {
            // Format YYYY-MM-DD-HH:MM:SS
            string strDate = dttDate.ToString("yyyy-MM-dd-HH:mm:ss");

            // Next we need to replace the '.' with ':' for windows xml compatability
            strDate = strDate.Replace('.', ':');
            return strDate;
        }
        /// <summary>
        /// Publishes this relay's details as the RMSRelayVersion network parameter. Callsign,
        /// version, options and service codes must be non-empty, while password and grid square may
        /// be empty. Returns "" on success or an error text.
        /// </summary>
        public string RegisterRMSRelay(string strCallsign, string strPassword, string strVersion, string strOptions,
            string strServiceCodes, string strGridSquare)
        {
            if (strCallsign == "" || strVersion == "" || strOptions == "" || strServiceCodes == "")
            {
                return "Error: Some parameter values are missing";
            }

            // Removes every ROUTINGTEST occurrence; Trim only affects the ends, so "A ROUTINGTEST
            // B" becomes "A  B" with two spaces.
            strServiceCodes = strServiceCodes.Replace("ROUTINGTEST", "").Trim();
            // The value is date|version|options|codes|grid; GetRMSRelayVersions reads fields 1 to
            // 3 by position, so this order must be kept.
            string strParamValue = FormatStandardDate(DateTime.UtcNow) + "|" + strVersion + "|" + strOptions + "|" + strServiceCodes + "|" + strGridSquare;
            string s1 = SetNetworkParameter(strCallsign, strPassword, "RMSRelayVersion", strParamValue);
            return s1;
        }
        /// <summary>
        /// Forwards the list unchanged as AllowFreq; the ExFreq, P3Freq and ExRMS methods below
        /// work the same way and return SetNetworkParameter's "" or error text.
        /// </summary>
        public string RegisterAllowedFrequencies(string strCallsign, string strPassword, string strFrequencies)
        {
            string s1 = "";
            s1 = SetNetworkParameter(strCallsign, strPassword, "AllowFreq", strFrequencies);
            return s1;
        }
        public string RegisterExcludedFrequencies(string strCallsign, string strPassword, string strFrequencies)
        {
            string s1 = "";
            s1 = SetNetworkParameter(strCallsign, strPassword, "ExFreq", strFrequencies);
            return s1;
        }
        public string RegisterP3Frequencies(string strCallsign, string strPassword, string strFrequencies)
        {
            string s1 = "";
            s1 = SetNetworkParameter(strCallsign, strPassword, "P3Freq", strFrequencies);
            return s1;
        }
        public string RegisterExcludedRMS(string strCallsign, string strPassword, string strRMS)
        {
            string s1 = "";
            s1 = SetNetworkParameter(strCallsign, strPassword, "ExRMS", strRMS);
            return s1;
        }
        /// <summary>
        /// Writes one named parameter either to the local SQL database or, when
        /// m_blnUseLocalDatabase is false, through the interop object to the network service; the
        /// two branches never both run. The local path does not use the password and always returns
        /// "". The remote path returns an error text when the interop object is null or reports
        /// failure.
        /// </summary>
        public string SetNetworkParameter(string strCallsign, string strPassword, string strParam, string strValue)
        {
            if (m_blnUseLocalDatabase)
            {
                // Store locally first
                m_objSQLdatabase.SetNetworkParameter(strCallsign, strParam, strValue);
            }
            if (!m_blnUseLocalDatabase)
            {
                if (m_objWL2KInterop == null)
                {
                    return "Error: WL2K interop not initialized";
                }
                if (!m_objWL2KInterop.SetNetworkParameter(strCallsign, strPassword, strParam, strValue))
                {
                    return "Error setting network parameter";
                }
            }
            return "";
        }
        /// <summary>
        /// Reads all network parameters from the same source SetNetworkParameter writes to and
        /// builds a callsign-sorted map of relay versions; null means the source returned null or
        /// the interop object is not initialized.
        /// Only RMSRelayVersion records with at least four '|' fields count, so "d|v|o|c" is used
        /// and "d|v|o" skipped. The first record per callsign wins, and the record's own Timestamp
        /// is used rather than its date field.
        /// </summary>
        public SortedDictionary<string, clsRMSRelayVersion> GetRMSRelayVersions(string strSiteCallsign)
        {
            string strCallsign;
            String[] strTok;

            List<ParamRecord> lstRecords;
            if (m_blnUseLocalDatabase)
            {
                lstRecords = m_objSQLdatabase.GetAllNetworkParameters();
            }
            else
            {
                lstRecords = m_objWL2KInterop == null ? null : m_objWL2KInterop.GetAllNetworkParameters();
            }
            // If a problem occurred, return null
            if (lstRecords == null)
            {
                return null;
            }

            clsRMSRelayVersion objVersion;
            SortedDictionary<string, clsRMSRelayVersion> sdVersions = new SortedDictionary<string, clsRMSRelayVersion>();

            // Fill SortedDictionary with relay versions
            foreach (ParamRecord objRecord in lstRecords)
            {
                if (objRecord.Param == "RMSRelayVersion")
                {
                    strCallsign = objRecord.Callsign;
                    strTok = objRecord.Value.Split('|');
                    if (strTok.Count() >= 4 && !sdVersions.ContainsKey(strCallsign))
                    {
                        objVersion = new clsRMSRelayVersion();
                        objVersion.m_strCallsign = strCallsign;
                        objVersion.m_dttLastTime = objRecord.Timestamp;
                        objVersion.m_strVersion = strTok[1];
                        objVersion.m_strOptions = strTok[2];
                        objVersion.m_strServiceCodes = strTok[3];
                        sdVersions.Add(strCallsign, objVersion);
                    }
                }
            }
            return sdVersions;
        }
    }
}
