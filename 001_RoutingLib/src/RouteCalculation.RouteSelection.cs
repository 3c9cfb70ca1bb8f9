/*
 * Chooses a relay route and its first hop for a message going to a named station, to the master or
 * hybrid service names, or to the CMS name. BestFirstHop calls ComputeRoute, which runs
 * ComputeRouteTry and, for auto-forward-only requests, retries with any forwarding method before
 * filling in per-hop diagnostics. ComputeRouteTry sends service destinations to
 * ComputeMasterRoute, ComputeHybridRoute or ComputeNormalServiceRoute, and sends named stations to
 * repeated ComputeRoutePath searches that lower the path-quality bar step by step. A route is a
 * list of nodes starting with the source, so fewer than two nodes means no route. Shared fields
 * such as m_intMinPactorMode can be clamped along the way.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.AccessControl;
using System.Text;
using RMSDatabaseLib;
using WinlinkServiceClasses;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        /// <summary>
        /// Returns the second node of the computed route, which is the first station to send to,
        /// with its route path, start time and frequency text filled in. Any failure returns a node
        /// with an empty callsign and leaves dblRouteTime at -1, so callers can test either value.
        /// dblRouteTime gets the cumulative delay of the last node in the route.
        /// </summary>
        public RMSnode BestFirstHop(string strSource, string strDestination, bool blnOnlyAutoForward, ref double dblRouteTime,
            int intMessageSize = 200, int intHourOfDay = -1, List<BlockClass> lstPreviousPath = null, List<BlockClass> lstExcludeFirst = null, List<BlockClass> lstBusyFreq = null, List<string> lstSelectedRMS = null, int intMaxStartingDelay = -1)
        {
            int c;
            // Starts as the "no route" answer: an empty callsign and default fields. It is
            // replaced only when a usable route passes the checks below.
            RMSnode objFirstHop = new RMSnode();

            objFirstHop.m_strCallsign = "";

            // Set before the early returns, so -1 reaches the caller whenever no route is chosen.
            dblRouteTime = -1;

            // A message already at its destination has no first hop, so the empty node is
            // returned.
            if (strSource == strDestination)
            {
                return (objFirstHop);
            }

            #region "DEALING WITH TIME OF DAY"
            if (intHourOfDay < 0)
            {
                // Defaults to the UTC hour five minutes from now. For example, at 13:57 UTC this
                // gives 14:02, so the hour is 14. At 13:50 it gives 13:55, so the hour is 13.
                intHourOfDay = DateTime.UtcNow.AddMinutes(5).Hour;
            }
            #endregion

            // Clamps the shared minimum mode to the maximum. The change stays on the object and
            // affects every later call, not just this one.
            if (m_intMinPactorMode > m_intMaxPactorMode)
            {
                m_intMinPactorMode = m_intMaxPactorMode;
            }

            List<RMSnode> lstComputedRoute = ComputeRoute(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst, lstBusyFreq, lstSelectedRMS, intMaxStartingDelay);

            if (lstComputedRoute != null)
            {
                // A null result is counted as zero nodes, so it takes the same "no route" path as
                // an empty list.
                c = lstComputedRoute.Count;
            }
            else
            {
                c = 0;
            }

            // The c >= 2 test runs first and short-circuits. This matters because CheckHotPotato
            // reads lstComputedRoute[1] without checking the count.
            if ((c >= 2) && (CheckHotPotato(lstComputedRoute, strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst, lstBusyFreq) == true))
            {
                // Index 0 is the source itself, so index 1 is the station the message is actually
                // sent to.
                objFirstHop = lstComputedRoute[1];
                objFirstHop.m_strSelectedRoutePath = FormatSelectedRoutePath(lstComputedRoute);
                // The start delay is in minutes added to the current UTC time. A start delay of
                // 12.5 gives a start time 12.5 minutes from now.
                objFirstHop.m_dttStartTime = DateTime.UtcNow.AddMinutes(objFirstHop.m_dblStartDelay);
                objFirstHop.m_strFrequency = FormatDouble(lstComputedRoute[1].m_dblFreq, 7, 2, true);
                // Node delays are cumulative along the route, so the last node holds the total
                // time for the whole route.
                dblRouteTime = lstComputedRoute[c - 1].m_dblDelay;
            }
            return (objFirstHop);
        }

        /// <summary>
        /// Joins the route's callsigns with "|" and skips null nodes and blank callsigns, so no
        /// empty segments appear. For nodes "K1", "" and "W2" the result is "K1|W2". A null list
        /// gives an empty string.
        /// </summary>
        private string FormatSelectedRoutePath(List<RMSnode> lstRoute)
        {
            StringBuilder objBuilder = new StringBuilder();

            if (lstRoute == null)
            {
                return "";
            }

            foreach (RMSnode objNode in lstRoute)
            {
                if (objNode == null || string.IsNullOrWhiteSpace(objNode.m_strCallsign))
                {
                    continue;
                }

                // The separator is added only once something is already in the builder, so there
                // is no leading or trailing "|".
                if (objBuilder.Length > 0)
                {
                    objBuilder.Append("|");
                }

                objBuilder.Append(objNode.m_strCallsign);
            }

            return objBuilder.ToString();
        }

        /// <summary>
        /// Returns false only for the two limits checked first: too many previous hops, or too long
        /// since the message entered the network. Every other path through the method returns true.
        /// </summary>
        private bool CheckHotPotato(List<RMSnode> lstBestRoute, string strSource, string strDestination, bool blnOnlyAutoForward, int intMessageSize = 200, int intHourOfDay = -1, List<BlockClass> lstPreviousPath = null, List<BlockClass> lstExcludeFirst = null, List<BlockClass> lstBusyFreq = null)
        {
            #region "CHECK FOR HOPS & TIMING CONSTRAINTS"
            // The limits are applied only when a previous path is given. A null or empty path
            // skips straight to the destination tests.
            if (lstPreviousPath != null && lstPreviousPath.Count > 0)
            {
                // The hop limit compares the number of stations already in the path against
                // m_intMaxHops. With a limit of 5, a path of 6 entries is refused and a path of
                // exactly 5 is allowed.
                if (lstPreviousPath.Count > m_intMaxHops)
                {
                    return false;
                }

                double dblTotalTransitHours;

                // Transit time is measured from the first entry's time, so the first entry must be
                // the oldest. For example, if the first entry is 30 hours old and the limit is 24
                // hours, the route is refused.
                dblTotalTransitHours = (DateTime.UtcNow - lstPreviousPath[0].m_dttTime).TotalHours;

                if (dblTotalTransitHours > m_dblMaxTransitHours)
                {
                    return false;
                }
            }
            #endregion

            // SHOULD NEVER HAVE A ONE STEP LIST
            // SHOULD HAVE AT LEAST TWO ELEMENTS
            // lstBestRoute.Count should be > 1
            if (lstBestRoute[1].m_strCallsign == strDestination)
            {
                return true;
            }

            if (strDestination == strMasterRMS)
            {
                return true;
            }

            if (strDestination == strHybridRMS)
            {
                return true;
            }

            if (BlockedRMS(strDestination, lstExcludeFirst, BlockReason.Excluded) != null)
            {
                return true;
            }

            List<RMSnode> lstNextHopComputedRoute = ComputeRoute(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath);

            if (lstNextHopComputedRoute == null || lstNextHopComputedRoute.Count < 2)
            {
                return true;
            }

            return true;
        }
        /// <summary>
        /// Wraps ComputeRouteTry. When only automatic forwarding is requested and no route of at
        /// least two nodes is found, it searches again allowing any forwarding method. The relaxed
        /// search is tried only after the strict one fails, so an automatic route is always
        /// preferred.
        /// </summary>
        public List<RMSnode> ComputeRoute(string strSource,
                                          string strDestination,
                                          bool blnOnlyAutoForward,
                                          int intMessageSize,
                                          int intHourOfDay,
                                          List<BlockClass> lstPreviousPath = null,
                                          List<BlockClass> lstExcludeFirstHops = null,
                                          List<BlockClass> lstBusyFreq = null,
                                          List<string> lstSelectedRMS = null,
                                          int intMaxStartDelay = -1)
        {
            List<RMSnode> lstAnswer = null;

            lstAnswer = ComputeRouteTry(strSource, strDestination, blnOnlyAutoForward,
                                 intMessageSize, intHourOfDay,
                                 lstPreviousPath, lstExcludeFirstHops, lstBusyFreq,
                                 lstSelectedRMS, intMaxStartDelay);

            if (blnOnlyAutoForward)
            {
                if (lstAnswer == null || lstAnswer.Count < 2)
                {
                    // TRY AGAIN WITH ANY FORWARDING METHOD
                    lstAnswer = ComputeRouteTry(strSource, strDestination, false,
                                         intMessageSize, intHourOfDay,
                                         lstPreviousPath, lstExcludeFirstHops,
                                         lstBusyFreq, lstSelectedRMS, intMaxStartDelay);
                }
            }

            // Runs on whichever list was finally chosen, including a null or empty one, which the
            // diagnostics method ignores.
            PopulateReturnedRouteDiagnostics(lstAnswer);

            return (lstAnswer);
        }

        /// <summary>
        /// Turns the cumulative values stored on each node into per-hop values and fills in grid
        /// squares, adjusted quality and selection scores. The source node at index 0 gets all
        /// per-hop fields zeroed, because it is the starting point and not a hop.
        /// </summary>
        private void PopulateReturnedRouteDiagnostics(List<RMSnode> lstRoute)
        {
            if (lstRoute == null || lstRoute.Count == 0)
            {
                return;
            }

            RMSnode objSource = lstRoute[0];
            objSource.m_strGridSquare = RMSGridSquare(objSource.m_strCallsign);
            objSource.m_intHistoryBias = 0;
            objSource.m_intAdjustedPathQuality = 0;
            objSource.m_intHopReliabilityRisk = 0;
            objSource.m_dblHopElapsedTime = 0;
            objSource.m_dblPropagationWait = 0;
            objSource.m_dblHoldWait = 0;
            objSource.m_dblConnectionOverhead = 0;
            objSource.m_dblAutomaticForwardingDelay = 0;
            objSource.m_dblManualForwardingDelay = 0;
            objSource.m_dblAdditionalForwardingDelay = 0;
            objSource.m_dblCoLocatedTransferDelay = 0;
            objSource.m_dblSelectionScore = 0;

            // Both running values start at zero rather than at the source node's figures. As a
            // result, the first hop's per-hop values equal its cumulative values.
            double dblPreviousDelay = 0;
            int intPreviousReliabilityRisk = 0;

            for (int i = 1; i < lstRoute.Count; i++)
            {
                RMSnode objHop = lstRoute[i];
                objHop.m_strGridSquare = RMSGridSquare(objHop.m_strCallsign);
                objHop.m_intAdjustedPathQuality = HistoryAdjustedPathQuality(objHop.m_intPathQuality, objHop.m_intHistoryBias);
                // Delays are cumulative, so each hop's own time is the difference from the
                // previous node. With delays of 0, 1.5 and 4.0, the hops get 1.5 and 2.5.
                objHop.m_dblHopElapsedTime = objHop.m_dblDelay - dblPreviousDelay;
                // int.MaxValue marks an unbounded risk. It is carried forward unchanged instead of
                // subtracted, so the hop never gets a meaningless difference. With risks of 3 and
                // then 7, the hop risk is 4. If either value is int.MaxValue, the hop risk is
                // int.MaxValue.
                if (objHop.m_intReliabilityRisk == int.MaxValue || intPreviousReliabilityRisk == int.MaxValue)
                {
                    objHop.m_intHopReliabilityRisk = int.MaxValue;
                }
                else
                {
                    objHop.m_intHopReliabilityRisk = objHop.m_intReliabilityRisk - intPreviousReliabilityRisk;
                }
                // The score uses the cumulative route cost and cumulative risk, not the per-hop
                // differences worked out above.
                objHop.m_dblSelectionScore = RouteSelectionScore(objHop.m_dblRouteCost, objHop.m_intReliabilityRisk);

                // The running values are updated only after this hop's differences are taken, so
                // each hop is compared with the node just before it.
                dblPreviousDelay = objHop.m_dblDelay;
                intPreviousReliabilityRisk = objHop.m_intReliabilityRisk;
            }
        }

        /// <summary>
        /// Fills in the same diagnostics for a single summarised hop. With no earlier node to
        /// subtract, the per-hop risk and elapsed time are simply its totals.
        /// </summary>
        private void PopulateReturnedHopDiagnostics(RouteHop objHop)
        {
            if (objHop == null)
            {
                return;
            }

            objHop.m_strGridSquare = RMSGridSquare(objHop.m_strDest);
            objHop.m_intAdjustedPathQuality = HistoryAdjustedPathQuality(objHop.m_intPathQuality, objHop.m_intHistoryBias);
            objHop.m_intHopReliabilityRisk = objHop.m_intReliabilityRisk;
            objHop.m_dblHopElapsedTime = objHop.m_dblDelay;
            objHop.m_dblSelectionScore = RouteSelectionScore(objHop.m_dblRouteCost, objHop.m_intReliabilityRisk);
        }

        /// <summary>
        /// Returns an empty string when the callsign is null, the grid-square table is not loaded,
        /// or the callsign is not in the table. Callers therefore never receive null.
        /// </summary>
        public string RMSGridSquare(string strRMSCallsign)
        {
            string strGridSquare;

            if (strRMSCallsign != null && m_dicGridSquares != null && m_dicGridSquares.TryGetValue(strRMSCallsign, out strGridSquare))
            {
                return strGridSquare;
            }

            return "";
        }

        /// <summary>
        /// Always returns a list and never null. The order of the checks matters: same source and
        /// destination first, then a running propagation computation, then the master, hybrid and
        /// CMS names, and only then the named station searches.
        /// </summary>
        public List<RMSnode> ComputeRouteTry(string strSource,
                                     string strDestination,
                                     bool blnOnlyAutoForward,
                                     int intMessageSize,
                                     int intHourOfDay,
                                     List<BlockClass> lstPreviousPath = null,
                                     List<BlockClass> lstExcludeFirstHops = null,
                                     List<BlockClass> lstBusyFreq = null,
                                     List<string> lstSelectedRMS = null,
                                     int intMaxStartDelay = -1)
        {
            int intPathQualityFloor;
            int intPathQualityStepDownMax;
            List<RMSnode> lstComputedRoute = new List<RMSnode>();

            if (strSource == strDestination)
            {
                return lstComputedRoute;
            }

            // While propagation computations are running, every request gets an empty route
            // instead of a search.
            if (m_blnMakingPropagationMatrix == true)
            {
                return lstComputedRoute;    // RETURN IF MODE PROPAGATION COMPUTATIONS ARE RUNNING
            }

            if (strDestination == strMasterRMS)
            {
                lstComputedRoute = ComputeMasterRoute(strSource, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirstHops, lstBusyFreq);

                return lstComputedRoute;
            }

            // The hybrid search falls back to the master search when it finds fewer than two
            // nodes. A hybrid request can therefore end on a master station.
            if (strDestination == strHybridRMS)
            {
                lstComputedRoute = ComputeHybridRoute(strSource, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirstHops, lstBusyFreq, intMaxStartDelay);

                if (lstComputedRoute == null || lstComputedRoute.Count < 2)
                {
                    lstComputedRoute = ComputeMasterRoute(strSource, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirstHops, lstBusyFreq);
                }

                return lstComputedRoute;
            }

            if (strDestination == strCmsRMS)
            {
                // The CMS search uses a fixed message size of 1000 instead of intMessageSize. If
                // this finds a route of two or more nodes, it is returned without trying the
                // direct CMS hop below.
                lstComputedRoute = ComputeNormalServiceRoute(strSource, strCmsRMS, RouteDestinationType.Cms, blnOnlyAutoForward, 1000, intHourOfDay, lstPreviousPath, lstExcludeFirstHops, lstBusyFreq, lstSelectedRMS, intMaxStartDelay);
                if (lstComputedRoute.Count >= 2)
                {
                    return lstComputedRoute;
                }

                // The fallback is a two-node route: a fresh source node followed by a node built
                // from the single best hop to the CMS. If that hop is missing or has an empty
                // destination, the empty list is returned.
                RouteHop objCMSRoute = BestRMStoCMS(strSource, intHourOfDay, lstSelectedRMS, lstPreviousPath, lstExcludeFirstHops, lstBusyFreq, -1);

                if (objCMSRoute != null && objCMSRoute.m_strDest != "")
                {
                    RMSnode objSourceNode = new RMSnode();
                    objSourceNode.m_strCallsign = strSource;
                    lstComputedRoute.Add(objSourceNode);
                    lstComputedRoute.Add(new RMSnode(objCMSRoute));
                }
                return lstComputedRoute;
            }

            // A destination that is not one of the special names and is not in m_dicRMS cannot be
            // routed, so the result is empty.
            if (!m_dicRMS.ContainsKey(strDestination))
            {
                return lstComputedRoute;
            }

            if (m_intMinPactorMode > m_intMaxPactorMode)
            {
                m_intMinPactorMode = m_intMaxPactorMode;
            }

            // One vector is reused by every attempt below, so it is reset before each
            // ComputeRoutePath call. Otherwise state from an earlier attempt would carry into the
            // next one.
            RMSnode[] RMSvector = SetupRMSVector(strSource);

            #region AUTOMATIC PATH ADJUSTMENT ATTEMPTS
            if (m_blnAutomaticPathAdjustment)
            {
                // The starting floor is the normal floor raised to the highest minimum path
                // quality any station requires, then capped at intLimitMaxPathQuality.
                intPathQualityFloor = intNormalPathQualityFloor;

                foreach (KeyValuePair<string, PathQualityClass> objPath in m_dicMinReqPath)
                {
                    if (objPath.Value.m_intMinPathQuality > intPathQualityFloor)
                    {
                        intPathQualityFloor = objPath.Value.m_intMinPathQuality;
                    }
                }

                if (intPathQualityFloor > intLimitMaxPathQuality)
                {
                    intPathQualityFloor = intLimitMaxPathQuality;
                }

                // This gives the number of single-step reductions needed to come back down to the
                // normal floor. For example, if the normal floor were 50 and the highest
                // requirement 58, the loop below would try reductions 0 through 8.
                intPathQualityStepDownMax = intPathQualityFloor - intNormalPathQualityFloor;

                // Attempts run from the strictest setting down, and the first route of two or more
                // nodes ends the loop. The least-relaxed route that works is therefore the one
                // kept.
                for (int intPathAdjustment = 0; intPathAdjustment <= intPathQualityStepDownMax; intPathAdjustment++)
                {
                    ResetRMSVector(strSource, RMSvector);
                    lstComputedRoute = ComputeRoutePath(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirstHops, lstBusyFreq, intPathAdjustment, m_intMinPactorMode, RMSvector, intNormalPathQualityFloor);

                    if (lstComputedRoute != null && lstComputedRoute.Count >= 2)
                    {
                        break;
                    }
                }

                if (lstComputedRoute == null || lstComputedRoute.Count < 2)
                {
                    // Emergency attempts go below the normal floor, one quality step at a time,
                    // down to m_intMinAutoPathQuality. Unlike the loop above, every level is tried
                    // and the best route found at any level is kept. If m_intMinAutoPathQuality is
                    // not below the normal floor, no level runs and the result stays empty.
                    List<RMSnode> lstBestEmergencyRoute = new List<RMSnode>();

                    for (int intEmergencyPathQuality = intNormalPathQualityFloor - 1; intEmergencyPathQuality >= m_intMinAutoPathQuality; intEmergencyPathQuality--)
                    {
                        // The reduction is measured from the raised floor. For example, a floor of
                        // 58 and an emergency quality of 49 give a reduction of 9.
                        int intEmergencyPathAdjustment = intPathQualityFloor - intEmergencyPathQuality;

                        ResetRMSVector(strSource, RMSvector);
                        lstComputedRoute = ComputeRoutePath(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirstHops, lstBusyFreq, intEmergencyPathAdjustment, m_intMinPactorMode, RMSvector, intEmergencyPathQuality);

                        if (BetterEmergencyRoute(lstComputedRoute, lstBestEmergencyRoute))
                        {
                            // The kept route is copied node by node, so it is held in its own node
                            // objects while the following attempts run.
                            lstBestEmergencyRoute = CopyRoute(lstComputedRoute);
                        }
                    }

                    lstComputedRoute = lstBestEmergencyRoute;
                }

                // The last resort lowers the minimum mode to 2 at the lowest automatic path
                // quality. It is tried only when the configured minimum is above 2, since
                // otherwise it would repeat a search already done.
                if ((lstComputedRoute == null || lstComputedRoute.Count < 2) && m_intMinPactorMode > 2)
                {
                    ResetRMSVector(strSource, RMSvector);
                    lstComputedRoute = ComputeRoutePath(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirstHops, lstBusyFreq, intPathQualityFloor - m_intMinAutoPathQuality, 2, RMSvector, m_intMinAutoPathQuality);
                }
            }
            else    // NO PATH ADJUSTMENT
            {
                lstComputedRoute = ComputeRoutePath(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirstHops, lstBusyFreq, 0, m_intMinPactorMode, RMSvector, intNormalPathQualityFloor);
            }
            #endregion

            if (lstComputedRoute == null)
            {
                lstComputedRoute = new List<RMSnode>();
            }

            return (lstComputedRoute);
        }

        /// <summary>
        /// Compares the final nodes of two routes. A candidate with fewer than two nodes never
        /// wins, and any real candidate beats an empty current route. Otherwise the candidate must
        /// have no higher risk and must have either a shorter delay, or an equal delay with
        /// strictly lower risk. For example, against risk 3 and delay 5, a candidate with risk 3
        /// and delay 4 wins, but one with risk 2 and delay 6 loses.
        /// </summary>
        private bool BetterEmergencyRoute(List<RMSnode> lstCandidateRoute, List<RMSnode> lstCurrentRoute)
        {
            if (lstCandidateRoute == null || lstCandidateRoute.Count < 2)
            {
                return false;
            }

            if (lstCurrentRoute == null || lstCurrentRoute.Count < 2)
            {
                return true;
            }

            RMSnode objCandidateDestination = lstCandidateRoute[lstCandidateRoute.Count - 1];
            RMSnode objCurrentDestination = lstCurrentRoute[lstCurrentRoute.Count - 1];

            if (objCandidateDestination.m_intReliabilityRisk > objCurrentDestination.m_intReliabilityRisk)
            {
                return false;
            }

            if (objCandidateDestination.m_dblDelay < objCurrentDestination.m_dblDelay)
            {
                return true;
            }

            return objCandidateDestination.m_dblDelay == objCurrentDestination.m_dblDelay
                && objCandidateDestination.m_intReliabilityRisk < objCurrentDestination.m_intReliabilityRisk;
        }

        /// <summary>
        /// Builds a new list with a new node for each node in the source list. A null source gives
        /// an empty list instead of null.
        /// </summary>
        private List<RMSnode> CopyRoute(List<RMSnode> lstSourceRoute)
        {
            List<RMSnode> lstCopiedRoute = new List<RMSnode>();

            if (lstSourceRoute == null)
            {
                return lstCopiedRoute;
            }

            foreach (RMSnode objNode in lstSourceRoute)
            {
                lstCopiedRoute.Add(new RMSnode(objNode));
            }

            return lstCopiedRoute;
        }

        /// <summary>
        /// Collects every station that can serve as the end of a service route, leaving out any
        /// station blocked by the previous path. The Specific type, or any other type, matches
        /// nothing and gives an empty set.
        /// </summary>
        private HashSet<string> ServiceDestinationRMS(string strSource, RouteDestinationType enmDestinationType, List<BlockClass> lstPreviousPath)
        {
            HashSet<string> setDestinations = new HashSet<string>();

            foreach (string strRMS in m_dicRMS.Keys)
            {
                if (BlockedRMS(strRMS, lstPreviousPath, BlockReason.Any) != null)
                {
                    continue;
                }

                if (enmDestinationType == RouteDestinationType.Hybrid)
                {
                    // Hybrid ends must be some station other than the source, have internet, allow
                    // CMS forwarding and not be radio-only endpoints.
                    if (strRMS != strSource && HybridWithInternet(strRMS) && !NoCMSForwarding(strRMS) && !RadioOnlyEndpoint(strRMS))
                    {
                        setDestinations.Add(strRMS);
                    }
                    continue;
                }

                if (enmDestinationType == RouteDestinationType.Master)
                {
                    if (strRMS != strSource && IsMasterRMS(strRMS) && !RadioOnlyEndpoint(strRMS))
                    {
                        setDestinations.Add(strRMS);
                    }
                    continue;
                }

                // CMS ends are the stations that have CMS targets. The source itself is accepted
                // even if it is a radio-only endpoint, so a source that can reach the CMS directly
                // counts as an end.
                if (enmDestinationType == RouteDestinationType.Cms && m_dicCMSTargetsBySource.ContainsKey(strRMS))
                {
                    if (strRMS == strSource || !RadioOnlyEndpoint(strRMS))
                    {
                        setDestinations.Add(strRMS);
                    }
                }
            }

            return setDestinations;
        }

        /// <summary>
        /// Searches toward a whole set of end stations at once, using the same raised floor and
        /// step-down loop as ComputeRouteTry. It returns an empty list when no end station
        /// qualifies or when no attempt produces two or more nodes.
        /// </summary>
        private List<RMSnode> ComputeNormalServiceRoute(
            string strSource,
            string strDestination,
            RouteDestinationType enmDestinationType,
            bool blnOnlyAutoForward,
            int intMessageSize,
            int intHourOfDay,
            List<BlockClass> lstPreviousPath,
            List<BlockClass> lstExcludeFirstHops,
            List<BlockClass> lstBusyFreq,
            List<string> lstSelectedRMS,
            int intMaxStartDelay)
        {
            List<RMSnode> lstBestRoute = new List<RMSnode>();
            HashSet<string> setDestinations = ServiceDestinationRMS(strSource, enmDestinationType, lstPreviousPath);

            // With no eligible end stations there is nothing to search for, so the floor
            // calculation and vector setup are skipped.
            if (setDestinations.Count == 0)
            {
                return lstBestRoute;
            }

            int intPathQualityFloor = intNormalPathQualityFloor;
            foreach (KeyValuePair<string, PathQualityClass> objPath in m_dicMinReqPath)
            {
                if (objPath.Value.m_intMinPathQuality > intPathQualityFloor)
                {
                    intPathQualityFloor = objPath.Value.m_intMinPathQuality;
                }
            }

            if (intPathQualityFloor > intLimitMaxPathQuality)
            {
                intPathQualityFloor = intLimitMaxPathQuality;
            }

            int intPathQualityStepDownMax = intPathQualityFloor - intNormalPathQualityFloor;
            RMSnode[] RMSvector = SetupRMSVector(strSource);

            for (int intPathAdjustment = 0; intPathAdjustment <= intPathQualityStepDownMax; intPathAdjustment++)
            {
                ResetRMSVector(strSource, RMSvector);
                lstBestRoute = ComputeRoutePath(
                    strSource,
                    strDestination,
                    blnOnlyAutoForward,
                    intMessageSize,
                    intHourOfDay,
                    lstPreviousPath,
                    lstExcludeFirstHops,
                    lstBusyFreq,
                    intPathAdjustment,
                    m_intMinPactorMode,
                    RMSvector,
                    intNormalPathQualityFloor,
                    setDestinations,
                    enmDestinationType,
                    lstSelectedRMS,
                    intMaxStartDelay);

                if (lstBestRoute != null && lstBestRoute.Count >= 2)
                {
                    break;
                }
            }

            return lstBestRoute ?? new List<RMSnode>();
        }

        /// <summary>
        /// First tries the combined search over all master stations. If that fails, it routes to
        /// each master station one at a time and keeps the best summarised result. Always returns a
        /// list, which is empty when nothing is found.
        /// </summary>
        public List<RMSnode> ComputeMasterRoute(string strSource, bool blnOnlyAutoForward, int intMessageSize, int intHourOfDay, List<BlockClass> lstPreviousPath, List<BlockClass> lstExcludeFirstHops, List<BlockClass> lstBusyFreq)
        {
            List<RMSnode> lstBestRoute = new List<RMSnode>();
            List<RMSnode> lstComputedRoute = null;

            if (m_blnMakingPropagationMatrix == true)
            {
                return lstBestRoute;
            }

            lstBestRoute = ComputeNormalServiceRoute(
                strSource,
                strMasterRMS,
                RouteDestinationType.Master,
                blnOnlyAutoForward,
                intMessageSize,
                intHourOfDay,
                lstPreviousPath,
                lstExcludeFirstHops,
                lstBusyFreq,
                null,
                -1);

            if (lstBestRoute.Count >= 2)
            {
                return lstBestRoute;
            }

            RMSnode[] RMSvector = SetupRMSVector(strSource);
            RMSnode objRMSDestination;
            int i, intCount;

            RouteHop objBestHop = null;

            // Set to null so that "nothing found yet" is separate from a found route. It becomes
            // an empty list only at the end.
            lstBestRoute = null;

            for (intCount = RMSvector.Count(), i = 0; i < intCount; i++)
            {
                objRMSDestination = RMSvector[i];

                string strDest = objRMSDestination.m_strCallsign;

                if (strDest != strSource)
                {
                    if (IsMasterRMS(strDest) && !RadioOnlyEndpoint(strDest) && BlockedRMS(strDest, lstPreviousPath, BlockReason.Any) == null)
                    {
                        // Each per-station search goes back through ComputeRoute. That means it
                        // gets the automatic-forwarding retry and diagnostics, and the delays
                        // added below are applied to the list it returns.
                        lstComputedRoute = ComputeRoute(
                             strSource,
                             strDest,
                             blnOnlyAutoForward,
                             intMessageSize,
                             intHourOfDay,
                             lstPreviousPath,
                             lstExcludeFirstHops,
                             lstBusyFreq);
                        if (lstComputedRoute != null)
                        {
                            int intLastNodeIndex = lstComputedRoute.Count - 1;

                            // A master station that cannot forward automatically adds the manual
                            // hop delay to the last node's delay, cost and manual-delay field.
                            // This makes slower hand-forwarded ends score worse. The index check
                            // skips empty routes.
                            if (CanAutoForward(strDest) == false && intLastNodeIndex >= 0)
                            {
                                lstComputedRoute[intLastNodeIndex].m_dblDelay += m_dblHopDelayManual;
                                lstComputedRoute[intLastNodeIndex].m_dblRouteCost += m_dblHopDelayManual;
                                lstComputedRoute[intLastNodeIndex].m_dblManualForwardingDelay += m_dblHopDelayManual;
                            }

                            if (intLastNodeIndex >= 0)
                            {
                                // Each end station's own forwarding delay is also added to the
                                // last node. Comparisons therefore include time spent at the end
                                // station, not just the time needed to reach it.
                                double dblRMSHopDelay = RMSHopElapsedDelay(strDest);
                                lstComputedRoute[intLastNodeIndex].m_dblDelay += dblRMSHopDelay;
                                lstComputedRoute[intLastNodeIndex].m_dblRouteCost += dblRMSHopDelay;
                                lstComputedRoute[intLastNodeIndex].m_dblAdditionalForwardingDelay += dblRMSHopDelay;
                            }

                            RouteHop objSummarizedPath = SummarizePath(lstComputedRoute);

                            if (objSummarizedPath != null)
                            {
                                // The first summarised route is always accepted. After that,
                                // CompareHops decides whether a newer candidate replaces the
                                // current best. The route is kept as fresh node copies.
                                if (objBestHop == null || CompareHops(objSummarizedPath, objBestHop))
                                {
                                    objBestHop = new RouteHop(objSummarizedPath);

                                    lstBestRoute = new List<RMSnode>();

                                    foreach (RMSnode objNode in lstComputedRoute)
                                    {
                                        lstBestRoute.Add(new RMSnode(objNode));
                                    }
                                }
                            }
                        }
                    }
                }
            }

            if (lstBestRoute == null)
            {
                lstBestRoute = new List<RMSnode>();
            }

            return (lstBestRoute);
        }

        /// <summary>
        /// Works like ComputeMasterRoute but for internet-linked hybrid stations. It adds a
        /// start-delay rule: when intMaxStartDelay is zero or more, the first station in vector
        /// order whose first hop starts within that many minutes is taken at once, and the scan
        /// stops.
        /// </summary>
        public List<RMSnode> ComputeHybridRoute(string strSource, bool blnOnlyAutoForward, int intMessageSize, int intHourOfDay, List<BlockClass> lstPreviousPath, List<BlockClass> lstExcludeFirstHops, List<BlockClass> lstBusyFreq, int intMaxStartDelay)
        {
            int i, intCount;
            List<RMSnode> lstBestRoute = new List<RMSnode>();
            List<RMSnode> lstComputedRoute = null;
            RouteHop objBestHop = null;

            if (m_blnMakingPropagationMatrix == true)
            {
                return lstBestRoute;
            }

            lstBestRoute = ComputeNormalServiceRoute(
                strSource,
                strHybridRMS,
                RouteDestinationType.Hybrid,
                blnOnlyAutoForward,
                intMessageSize,
                intHourOfDay,
                lstPreviousPath,
                lstExcludeFirstHops,
                lstBusyFreq,
                null,
                intMaxStartDelay);

            if (lstBestRoute.Count >= 2)
            {
                return lstBestRoute;
            }

            RMSnode[] RMSvector = SetupRMSVector(strSource);
            RMSnode objRMSDestination;

            lstBestRoute = null;

            for (intCount = RMSvector.Count(), i = 0; i < intCount; i++)
            {
                objRMSDestination = RMSvector[i];

                string strDest = objRMSDestination.m_strCallsign;

                if (strDest != strSource)
                {
                    // Candidates must pass the same hybrid checks used in ServiceDestinationRMS,
                    // and must not be blocked by the previous path.
                    if (HybridWithInternet(strDest) && !NoCMSForwarding(strDest) && !RadioOnlyEndpoint(strDest) && BlockedRMS(strDest, lstPreviousPath, BlockReason.Any) == null)
                    {
                        lstComputedRoute = ComputeRoute(
                             strSource,
                             strDest,
                             blnOnlyAutoForward,
                             intMessageSize,
                             intHourOfDay,
                             lstPreviousPath,
                             lstExcludeFirstHops,
                             lstBusyFreq);

                        if (lstComputedRoute != null)
                        {
                            int intLastNodeIndex = lstComputedRoute.Count - 1;

                            if (intLastNodeIndex >= 0)
                            {
                                if (CanAutoForward(strDest) == false)
                                {
                                    lstComputedRoute[intLastNodeIndex].m_dblDelay += m_dblHopDelayManual;
                                    lstComputedRoute[intLastNodeIndex].m_dblRouteCost += m_dblHopDelayManual;
                                    lstComputedRoute[intLastNodeIndex].m_dblManualForwardingDelay += m_dblHopDelayManual;
                                }

                                double dblRMSHopDelay = RMSHopElapsedDelay(strDest);
                                lstComputedRoute[intLastNodeIndex].m_dblDelay += dblRMSHopDelay;
                                lstComputedRoute[intLastNodeIndex].m_dblRouteCost += dblRMSHopDelay;
                                lstComputedRoute[intLastNodeIndex].m_dblAdditionalForwardingDelay += dblRMSHopDelay;
                            }

                            RouteHop objSummarizedPath = SummarizePath(lstComputedRoute);

                            // The early accept happens only for a valid summary with at least two
                            // nodes and a non-empty first-hop callsign. For example, with a limit
                            // of 30, a first hop starting in 20 minutes is accepted immediately.
                            if (objSummarizedPath != null && intMaxStartDelay >= 0 && lstComputedRoute.Count >= 2)
                            {
                                RMSnode objFirstHopCandidate = lstComputedRoute[1];

                                if (objFirstHopCandidate.m_strCallsign != "" && objFirstHopCandidate.m_dblStartDelay <= intMaxStartDelay)
                                {
                                    lstBestRoute = CopyRoute(lstComputedRoute);
                                    break;
                                }
                            }

                            // Routes that miss the start-delay limit still compete through
                            // CompareHops. If no route meets the limit, the best-compared route is
                            // returned anyway.
                            if (objSummarizedPath != null)
                            {
                                if (objBestHop == null || CompareHops(objSummarizedPath, objBestHop))
                                {
                                    objBestHop = new RouteHop(objSummarizedPath);

                                    lstBestRoute = CopyRoute(lstComputedRoute);
                                }
                            }
                        }
                    }
                }
            }

            if (lstBestRoute == null)
            {
                lstBestRoute = new List<RMSnode>();
            }

            return (lstBestRoute);
        }

        /// <summary>
        /// Convenience overload for a single named destination. It passes no destination set, the
        /// Specific type, no selected-station list, and -1 for the start delay, which is the value
        /// callers elsewhere pass when they set no start-delay limit.
        /// </summary>
        public List<RMSnode> ComputeRoutePath(
            string strSource,
            string strDestination,
            bool blnOnlyAutoForward,
            int intMessageSize,
            int intHourOfDay,
            List<BlockClass> lstExcludeStations,
            List<BlockClass> lstExcludeFirstHops,
            List<BlockClass> lstBusyFreq,
            int intPathQualityReduction,
            int intMinPactorMode,
            RMSnode[] RMSvector,
            int intPathQualityFloor = intNormalPathQualityFloor)
        {
            return ComputeRoutePath(
                strSource,
                strDestination,
                blnOnlyAutoForward,
                intMessageSize,
                intHourOfDay,
                lstExcludeStations,
                lstExcludeFirstHops,
                lstBusyFreq,
                intPathQualityReduction,
                intMinPactorMode,
                RMSvector,
                intPathQualityFloor,
                null,
                RouteDestinationType.Specific,
                null,
                -1);
        }
    }
}
