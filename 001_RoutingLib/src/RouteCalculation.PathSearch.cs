/*
 * Plans relay routes with a Dijkstra-style search over one RMSnode per station. SetupRMSVector or
 * ResetRMSVector prepares the nodes. ComputeRoutePath then repeatedly settles the best unsettled
 * node and relaxes its neighbours, and BestHop prices each link by scanning forecast frequencies
 * and start hours. Hops and routes are ranked by the same score, route cost plus five minutes per
 * unit of reliability risk, so CompareHops and BetterRouteState agree. Each node's
 * m_intPreviousNode is an index into the same array, so the array order must stay fixed during a
 * search. RMSAccessibility runs one route search per station offering the wanted services and
 * records reachability, hop count and delay.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        // ------------------------------------------------------------------------------------------
        // This routine implements Dijkstra's shortest path to find the best RMS for the entire route
        // ------------------------------------------------------------------------------------------

        private List<RMSnode> ComputeRoutePath(string strSource, string strDestination, bool blnOnlyAutoForward, int intMessageSize,
                                               int intHourOfDay, List<BlockClass> lstExcludeStations, List<BlockClass> lstExcludeFirstHops,
                                               List<BlockClass> lstBusyFreq, int intPathQualityReduction, int intMinPactorMode, RMSnode[] RMSvector,
                                               int intPathQualityFloor, HashSet<string> setDestinationRMS, RouteDestinationType enmDestinationType,
                                               List<string> lstSelectedRMS, int intMaxStartDelay)
        {
            int intNumRMS;
            int intR1;
            int intR2;
            int intReliabilityRisk;
            int intRadioHops;
            int intBestDestination;
            RMSnode objBestCMSGateway;
            double dblDelay;
            double dblCost;
            double dblTargetDelay = dblInfCost;
            List<RMSnode> lstPath = new List<RMSnode>();
            RouteHop objHop;
            RouteHop objBestRoute;

            // The array length is the node count; indices 0 to intNumRMS-1 are the node ids stored
            // in m_intPreviousNode.
            intNumRMS = RMSvector.Count();
            // Nothing has been found yet; if intBestDestination is still -1 when the search ends,
            // no target was reached and the returned path is empty.
            objBestRoute = null;
            intBestDestination = -1;
            objBestCMSGateway = null;

            // Each pass settles at most one node, so 2*(n+1) passes is more than enough to settle
            // them all; the loop normally ends earlier through one of the breaks.
            for (int k = 0; k < 2 * (intNumRMS + 1); k++)
            {
                int intLowest;

                // Find RMS node that has never been visited (we have not assigned a path to it yet) that has the minimum estimated delay

                intLowest = -1;

                // A linear scan takes the place of a priority queue. A node qualifies only if it
                // is unsettled and already reached, meaning finite delay and a risk other than
                // int.MaxValue. Among these, BetterRouteState keeps the best: for example, cost 40
                // with risk 2 scores 50 and beats cost 30 with risk 5, which scores 55.
                for (intR1 = 0; intR1 < intNumRMS; intR1++)
                {
                    if (RMSvector[intR1].m_Visited == false)
                    {
                        if ((RMSvector[intR1].m_dblDelay < dblInfCost) && (RMSvector[intR1].m_intReliabilityRisk != int.MaxValue))
                        {
                            if ((intLowest < 0) || BetterRouteState(RMSvector[intR1].m_intReliabilityRisk,
                                                                     RMSvector[intR1].m_dblRouteCost,
                                                                     RMSvector[intR1].m_dblDelay,
                                                                     RMSvector[intLowest]))
                            {
                                intLowest = intR1;
                            }
                        }
                    }
                }

                // No other nodes left that have been assigned a delay, we can't forward any further

                if (intLowest < 0)
                    break;

                // Settling fixes this node's totals and predecessor because later passes skip
                // visited nodes; this is what keeps the predecessor links a tree rooted at the
                // source.
                intR1 = intLowest;
                RMSvector[intR1].m_Visited = true;

                // We have reached a node that is in the target set of RMS(e.g. CMS Host)

                if ((setDestinationRMS != null) && setDestinationRMS.Contains(RMSvector[intR1].m_strCallsign))
                {
                    // The candidate starts as a copy, so forwarding charges added below change
                    // only the candidate; the settled node keeps the totals its neighbours are
                    // relaxed from.
                    RMSnode objCandidateGateway = new RMSnode(RMSvector[intR1]);
                    RouteHop objCandidateDeliveryHop = null;

                    if (enmDestinationType == RouteDestinationType.Cms)
                    {
                        // Marks the case where the source station itself is one of the targets;
                        // BestCMSExitHop receives this flag along with the first-hop exclusions
                        // and busy frequencies.
                        bool blnCmsSourceStart = RMSvector[intR1].m_strCallsign == strSource;

                        // CMS destinations are not normally available from the normal RMS adjacency table. Use the
                        // CMS-to-RMS delivery table only after the router reaches a node that can deliver to CMS.
                        objCandidateDeliveryHop = BestCMSExitHop(RMSvector[intR1].m_strCallsign,
                                                                 RMSvector[intR1].m_dblDelay, intMessageSize, intHourOfDay,
                                                                 lstSelectedRMS, lstExcludeStations, lstExcludeFirstHops,
                                                                 lstBusyFreq, blnCmsSourceStart);

                        // A missing hop, an empty destination callsign or an infinite delay means
                        // this node cannot deliver, so it is dropped as a candidate and the search
                        // continues.
                        if (objCandidateDeliveryHop == null || objCandidateDeliveryHop.m_strDest == "" || objCandidateDeliveryHop.m_dblDelay >= dblInfCost)
                        {
                            objCandidateGateway = null;
                        }
                        else
                        {
                            // The candidate becomes a node built from the delivery hop, with
                            // delay, cost, risk and radio hop count summed over the route to this
                            // RMS plus that hop; for example, 45 minutes to the RMS plus a
                            // 12-minute delivery hop gives 57.
                            objCandidateGateway = new RMSnode(objCandidateDeliveryHop);
                            objCandidateGateway.m_dblDelay = RMSvector[intR1].m_dblDelay + objCandidateDeliveryHop.m_dblDelay;
                            objCandidateGateway.m_dblRouteCost = RMSvector[intR1].m_dblRouteCost + objCandidateDeliveryHop.m_dblRouteCost;
                            objCandidateGateway.m_intReliabilityRisk = RMSvector[intR1].m_intReliabilityRisk + objCandidateDeliveryHop.m_intReliabilityRisk;
                            objCandidateGateway.m_intRadioHopCount = RMSvector[intR1].m_intRadioHopCount + objCandidateDeliveryHop.m_intRadioHopCount;
                        }
                    }
                    else
                    {
                        // Non-CMS targets have no delivery hop, so the target's own forwarding is
                        // charged instead: a station that cannot auto forward adds the manual
                        // delay to elapsed time, to cost and to the manual breakdown.
                        if (CanAutoForward(RMSvector[intR1].m_strCallsign) == false)
                        {
                            objCandidateGateway.m_dblDelay += m_dblHopDelayManual;
                            objCandidateGateway.m_dblRouteCost += m_dblHopDelayManual;
                            objCandidateGateway.m_dblManualForwardingDelay += m_dblHopDelayManual;
                        }

                        // The station's extra elapsed forwarding delay is charged to every non-CMS
                        // target candidate, whatever its forwarding mode.
                        double dblAdditionalHopDelay = RMSHopElapsedDelay(RMSvector[intR1].m_strCallsign);
                        objCandidateGateway.m_dblDelay += dblAdditionalHopDelay;
                        objCandidateGateway.m_dblRouteCost += dblAdditionalHopDelay;
                        objCandidateGateway.m_dblAdditionalForwardingDelay += dblAdditionalHopDelay;
                    }

                    if (objCandidateGateway != null)
                    {
                        // The first candidate is taken because no gateway is stored yet; a later
                        // one replaces it only when BetterRouteState finds it strictly better.
                        if ((objBestCMSGateway == null) ||
                            BetterRouteState(objCandidateGateway.m_intReliabilityRisk,
                                             objCandidateGateway.m_dblRouteCost,
                                             objCandidateGateway.m_dblDelay,
                                             objBestCMSGateway))
                        {
                            // intBestDestination remembers the settled RMS whose predecessor chain
                            // becomes the path. objBestRoute stays null for non-CMS targets, and
                            // that later decides whether the gateway is appended or replaces the
                            // last node.
                            intBestDestination = intR1;
                            objBestCMSGateway = new RMSnode(objCandidateGateway);
                            objBestRoute = objCandidateDeliveryHop == null ? null : new RouteHop(objCandidateDeliveryHop);

                            // With a start-delay limit, the first accepted gateway ends the whole
                            // search, because this break leaves the outer loop. Without a limit,
                            // settling continues, so a target settled later can still win once its
                            // exit charges are added.
                            if (intMaxStartDelay >= 0)
                                break;
                        }
                    }
                }

                // If this is our target destination get out - we have the shortest path to the destination
                if ((setDestinationRMS == null) && (RMSvector[intR1].m_strCallsign == strDestination))
                {
                    // In single-destination mode nodes are settled in score order, so when the
                    // destination is settled its chain is final and the search can stop.
                    intBestDestination = intR1;
                    break;
                }

                // The elapsed minutes at which the settled node holds the message
                // (RMSvector[intR1].m_dblDelay) are BestHop's offset into the hourly forecast, so
                // a link is priced at the hour it would actually run.

                // Look at each non visited node to see if this node offers a shorter overall delay

                for (intR2 = 0; intR2 < intNumRMS; intR2++)
                {
                    if (RMSvector[intR2].m_Visited == false)
                    {
                        string strCallSign2=RMSvector[intR2].m_strCallsign;
                        // A station in lstExcludeStations, for any reason, is never entered, not
                        // even when it is the destination.
                        if ((lstExcludeStations == null) || (BlockedRMS(strCallSign2, lstExcludeStations, BlockReason.Any) == null))
                        {
                            // Targets are exempt from the radio-only and auto-forward filters
                            // below, since the message ends there and does not need to be passed
                            // on.
                            bool blnRoutingTarget = (strCallSign2 == strDestination) ||
                                                    ((setDestinationRMS != null) && setDestinationRMS.Contains(strCallSign2));

                            // A station for which RadioOnlyEndpoint holds may end a route but
                            // never relay it.
                            if (blnRoutingTarget || !RadioOnlyEndpoint(strCallSign2))
                            {
                        
                                // With blnOnlyAutoForward set, only stations that CanAutoForward
                                // may act as relays.
                                if ((blnOnlyAutoForward == false) || blnRoutingTarget || CanAutoForward(strCallSign2))
                                {
                                    // The first-hop exclusion list applies only to links leaving
                                    // the source. An entry with an infinite delay removes that
                                    // neighbour, while a finite delay reaches BestHop as a wait
                                    // before the link can start.
                                    if ((lstExcludeFirstHops == null) || (!(RMSvector[intR1].m_strCallsign == strSource)) || (CheckExcludeItem(RMSvector[intR2].m_strCallsign, lstExcludeFirstHops) < dblInfCost))
                                    {
                                        // When strForceRmsRouting is set, the only first hop
                                        // allowed is that station; later hops are not restricted.
                                        if ((strForceRmsRouting == "") || !(RMSvector[intR1].m_strCallsign == strSource) || (RMSvector[intR2].m_strCallsign == strForceRmsRouting))
                                        {
                                            // Targets use the caller's floor. Intermediate
                                            // stations must meet at least
                                            // intIntermediatePathQualityFloor, so a route is not
                                            // built through a poor link into a relay.
                                            int intPathQualityNeeded = intPathQualityFloor;

                                            // For intermediate RMS do not accept really poor History.
                                            // This avoids things like ending a hop at a station that just recently has been reported as unavailable

                                            if (!blnRoutingTarget && intPathQualityNeeded < intIntermediatePathQualityFloor)
                                                intPathQualityNeeded = intIntermediatePathQualityFloor;

                                            // Only the first hop gets the first-hop exclusions and
                                            // busy frequencies, because they describe the source's
                                            // own channels. Later hops still get
                                            // lstExcludeStations, which BestHop reads as the
                                            // previous path for backtracking.
                                            if (RMSvector[intR1].m_strCallsign == strSource)        // 1st hop
                                            {
                                                objHop = BestHop(RMSvector[intR1].m_strCallsign, RMSvector[intR2].m_strCallsign, RMSvector[intR1].m_dblDelay,
                                                                 intMessageSize, intHourOfDay, intPathQualityReduction
                                                                 , intMinPactorMode, true, lstExcludeStations,
                                                                 lstExcludeFirstHops, lstBusyFreq, intPathQualityNeeded);
                                            }
                                            else
                                            {
                                                objHop = BestHop(RMSvector[intR1].m_strCallsign, RMSvector[intR2].m_strCallsign, RMSvector[intR1].m_dblDelay,
                                                          intMessageSize, intHourOfDay, intPathQualityReduction
                                                          , intMinPactorMode, false, lstExcludeStations,
                                                          null, null, intPathQualityNeeded);
                                            }
                                            // An infinite hop delay means no usable frequency and
                                            // hour were found, so the neighbour is not relaxed
                                            // through this node.
                                            if (objHop.m_dblDelay < dblInfCost)
                                            {
                                                // The start-delay limit constrains only links
                                                // leaving the source: a first hop that cannot start
                                                // within intMaxStartDelay minutes is discarded.
                                                if ((intMaxStartDelay < 0) || (!(RMSvector[intR1].m_strCallsign == strSource)) ||
                                                    (objHop.m_dblStartDelay <= intMaxStartDelay))
                                                {
                                                    // Totals are cumulative from the source: a node
                                                    // reached at 30 minutes plus a 25-minute hop gives
                                                    // 55 minutes, and risks 2 and 4 sum to 6.
                                                    dblDelay = RMSvector[intR1].m_dblDelay + objHop.m_dblDelay;
                                                    dblCost = RMSvector[intR1].m_dblRouteCost + objHop.m_dblRouteCost;
                                                    intReliabilityRisk = RMSvector[intR1].m_intReliabilityRisk + objHop.m_intReliabilityRisk;
                                                    intRadioHops = RMSvector[intR1].m_intRadioHopCount + objHop.m_intRadioHopCount;

                                                    // Relaxation happens only on a strictly better
                                                    // score, risk or elapsed time, so among equal routes
                                                    // the first one found is kept.
                                                    if (BetterRouteState(intReliabilityRisk, dblCost, dblDelay, RMSvector[intR2]))
                                                    {
                                                        RMSvector[intR2].m_dblDelay = dblDelay;
                                                        RMSvector[intR2].m_dblRouteCost = dblCost;
                                                        RMSvector[intR2].m_intReliabilityRisk = intReliabilityRisk;
                                                        RMSvector[intR2].m_intRadioHopCount = intRadioHops;
                                                        // Unlike the totals above, these breakdown fields
                                                        // hold only the last hop's components, not sums
                                                        // along the path.
                                                        RMSvector[intR2].m_dblTransmissionDelay = objHop.m_dblTransmissionDelay;
                                                        RMSvector[intR2].m_dblPropagationWait = objHop.m_dblPropagationWait;
                                                        RMSvector[intR2].m_dblHoldWait = objHop.m_dblHoldWait;
                                                        RMSvector[intR2].m_dblConnectionOverhead = objHop.m_dblConnectionOverhead;
                                                        RMSvector[intR2].m_dblAutomaticForwardingDelay = objHop.m_dblAutomaticForwardingDelay;
                                                        RMSvector[intR2].m_dblManualForwardingDelay = objHop.m_dblManualForwardingDelay;
                                                        RMSvector[intR2].m_dblAdditionalForwardingDelay = objHop.m_dblAdditionalForwardingDelay;
                                                        RMSvector[intR2].m_dblCoLocatedTransferDelay = objHop.m_dblCoLocatedTransferDelay;
                                                        // The path reconstruction walks this predecessor
                                                        // index back from the chosen target.
                                                        RMSvector[intR2].m_intPreviousNode = intR1;
                                                        RMSvector[intR2].m_dblStartDelay = objHop.m_dblStartDelay;

                                                        // History:We use these for logging which decisions this algorithm took.
                                                        RMSvector[intR2].m_dblFreq = objHop.m_dblFreq;
                                                        RMSvector[intR2].m_intPactorMode = objHop.m_intPactorMode;
                                                        RMSvector[intR2].m_intPathQuality = objHop.m_intPathQuality;
                                                        RMSvector[intR2].m_intPathReliability = objHop.m_intPathReliability;
                                                        RMSvector[intR2].m_intHistoryBias = objHop.m_intHistoryBias;
                                                        RMSvector[intR2].m_intBestHop = 0;
                                                    }
                                                }
                                            }
                                        }       // Required RMS
                                    }       // Not an exclude item
                                }           // Not a client only
                            }           // Not Radio only
                        }       // We are not supposed to block any stations OR station is not in the list
                    }        // Station not already visited
                }       // End of possible neighbours
            }        // End of outer loop

            dblTargetDelay = dblInfCost;

            if (intBestDestination >= 0)         // Found at least one possible path
            {
                dblTargetDelay = RMSvector[intBestDestination].m_dblDelay;

                int intR;
                // The walk goes from the chosen target back to the source, whose predecessor is
                // -1. The list is built target-first and then reversed, so element 0 is the source
                // and the last element is the target.
                for (intR = intBestDestination; intR >= 0; intR = RMSvector[intR].m_intPreviousNode)
                {
                    lstPath.Add(RMSvector[intR]);
                }
                lstPath.Reverse();

                // A stored gateway carries the delivery or forwarding charges added during the
                // search, so it takes precedence over the plain settled node.
                if (objBestCMSGateway != null)
                {
                    if (enmDestinationType == RouteDestinationType.Cms && objBestRoute != null)
                    {
                        // CMS can be delivered from a non-CMS RMS. Do not
                        // overwrite the actual radio-gateway node; append CMS as the delivery endpoint
                        // and keep the RMS/channel hops as executable session targets.
                        lstPath.Add(new RMSnode(objBestCMSGateway));
                    }
                    else
                    {
                        // For a non-CMS target the gateway copy replaces the settled node, so the
                        // last element reports the target with its forwarding delays included; the
                        // path length does not change.
                        lstPath[lstPath.Count - 1] = new RMSnode(objBestCMSGateway);
                    }
                }
            }

            if (lstPath == null)
                lstPath = new List<RMSnode>();

            // An empty list means no route. A single element means the chosen target was the
            // source itself.
            return lstPath;
        }

        // -----------------------------------------
        // Setup Dijkstra's algorithm work structures
        // -----------------------------------------

        private RMSnode[] SetupRMSVector(string strSource)
        {
            int intRMS;

            // There is one node per key of m_dicRMS; the index given by the key enumeration order
            // becomes the node id that m_intPreviousNode refers to.
            int numElts = m_dicRMS.Count;

            RMSnode[] Vector = new RMSnode[numElts];

            intRMS = 0;
            // All nodes are created first and then filled in key order, so index intRMS always
            // matches the intRMS-th callsign.
            for (intRMS = 0; intRMS < numElts; intRMS++)
            {
                Vector[intRMS] = new RMSnode();
            }

            intRMS = 0;
            foreach (string strCallsign in m_dicRMS.Keys)
            {
                Vector[intRMS].m_strCallsign = strCallsign;
                // -1 means no predecessor; after a search only the source keeps it, and that is
                // where path reconstruction stops.
                Vector[intRMS].m_intPreviousNode = -1;
                Vector[intRMS].m_intBestHop = -1;
                Vector[intRMS].m_Visited = false;
                Vector[intRMS].m_dblStartDelay = 0;
                Vector[intRMS].m_dblPropagationWait = 0;
                Vector[intRMS].m_dblHoldWait = 0;
                Vector[intRMS].m_dblConnectionOverhead = 0;
                Vector[intRMS].m_dblAutomaticForwardingDelay = 0;
                Vector[intRMS].m_dblManualForwardingDelay = 0;
                Vector[intRMS].m_dblAdditionalForwardingDelay = 0;
                Vector[intRMS].m_dblCoLocatedTransferDelay = 0;

                // Only the source starts reached, with zero delay, cost and risk. Every other node
                // starts at dblInfCost and int.MaxValue, which ComputeRoutePath treats as
                // unreached. If strSource is not a key, nothing is reached and every search finds
                // no route.
                if (strCallsign == strSource)
                {
                    Vector[intRMS].m_dblDelay = 0;
                    Vector[intRMS].m_dblRouteCost = 0;
                    Vector[intRMS].m_intReliabilityRisk = 0;
                    Vector[intRMS].m_intRadioHopCount = 0;
                    Vector[intRMS].m_dblTransmissionDelay = 0;
                }
                else
                {
                    Vector[intRMS].m_dblDelay = dblInfCost;
                    Vector[intRMS].m_dblRouteCost = dblInfCost;
                    Vector[intRMS].m_intReliabilityRisk = int.MaxValue;
                    Vector[intRMS].m_intRadioHopCount = int.MaxValue;
                    Vector[intRMS].m_dblTransmissionDelay = dblInfCost;
                }

                intRMS++;
            }
            return Vector;
        }

        /// <summary>
        /// Returns one entry per station from FullRMSList, sorted by callsign, with blnAccessible,
        /// intNumHops and dblDelayMinutes filled in from a route computed from strSourceRMS to that
        /// station.
        /// </summary>
        public SortedDictionary<string, RMSAccess> RMSAccessibility(String strSourceRMS, string strServiceCodes)
        {
            double dblDelayMinutes;
            SortedDictionary<string, RMSAccess> dicAccess;
            List<RMSnode> lstPath;
            int intHourOfDay;
            int intNumHops;
            RMSnode objNode;
            int intNumBad = 0;
            int intGood = 0;

            // Get a full list of all RMS and indicate which ones are both network accessible ands RF accessible.
            // By accessiblie that do we they are supporting a desired service and are networked running a modern
            // version of RMS Relay (which supports network forwarding)

            dicAccess = FullRMSList(strSourceRMS, strServiceCodes);

            // Every route uses the current UTC hour as its forecast start hour.
            intHourOfDay = DateTime.UtcNow.Hour;

            foreach (KeyValuePair<string, RMSAccess> kvp in dicAccess)
            {
                string strRMS = kvp.Key;
                RMSAccess objRMSAccess = kvp.Value;

                // Each station gets its own full route search, with false, 500, null exclusion
                // lists and -1 as the remaining arguments; the total work grows with the number of
                // stations times the cost of one search.
                lstPath = ComputeRoute(strSourceRMS, strRMS, false, 500, intHourOfDay, null, null, null, null, -1);

                // A route holds the source plus at least one more node, so fewer than two elements
                // means the station is unreachable.
                if (lstPath.Count < 2)
                {
                    objRMSAccess.blnAccessible = false; // Not accessible
                    intNumBad++;

                    // An unreachable station that has channels, a running relay and the hybrid
                    // flag is unexpected, and its callsign goes to strBad, which keeps only the
                    // last one. Unreachable stations lacking any of those flags are counted in
                    // intGood.
                    if (objRMSAccess.blnHaveChannels && objRMSAccess.blnRMSRelayRunning && objRMSAccess.blnIsHybridStation)
                    {
                        strBad = strRMS;
                    }
                    else
                        intGood++;
                }
                else
                {
                    objRMSAccess.blnAccessible = true;
                    // The hop count leaves out the source node, so a three-node path is two hops;
                    // the delay is the cumulative elapsed minutes of the last node.
                    intNumHops = lstPath.Count - 1;
                    objRMSAccess.intNumHops = intNumHops;
                    objNode = lstPath[intNumHops];
                    dblDelayMinutes = objNode.m_dblDelay;
                    objRMSAccess.dblDelayMinutes = dblDelayMinutes;

                    // A reachable station that lacks channels, a running relay or the hybrid flag
                    // is unexpected; its callsign goes to strStrange, which keeps only the last
                    // one.
                    if (!objRMSAccess.blnRMSRelayRunning || !objRMSAccess.blnHaveChannels || !objRMSAccess.blnIsHybridStation)
                    {
                        strStrange = strRMS;
                    }
                    
                }
            }

            return dicAccess;
        }

        /// <summary>
        /// Builds the candidate station set from two sources, the channel records in lstAllChannels
        /// and the version records from LoadOldProgramVersions; the source station is always left
        /// out.
        /// </summary>
        private SortedDictionary<String, RMSAccess> FullRMSList(String strSourceRMS, string strServiceCodes)
        {
            String[] lstServiceCodes;
            RMSAccess objAccess;
            string[] aryParts;
            String strRMS;
            Double dblDaysOld;

            SortedDictionary<String, RMSAccess> dic = new SortedDictionary<string, RMSAccess>();

            // Blank service codes can match no station, and before any channels are loaded there
            // are no records, so an empty set is returned without reading any.
            if (strServiceCodes.Trim() == "" || lstAllChannels == null)
                return dic;

            // Wanted codes are separated by single spaces and compared exactly.
            lstServiceCodes = strServiceCodes.Split(' ');

            foreach (String strL in lstAllChannels)
            {
                // Channel records are separated by '|' and need at least seven fields: field 0 is
                // the callsign, field 5 the service codes and field 6 the time read by
                // ParseNetworkTime. Shorter records are skipped.
                aryParts = strL.Split('|');
                if (aryParts.Length < 7)
                    continue;

                strRMS = aryParts[0];

                if (strRMS == strSourceRMS)
                    continue;

                // Does the service code match one of the ones that we plan to use

                if (!MatchServiceCodes(aryParts[5], lstServiceCodes))
                    continue;

                // A station can have many channel records; only the first matching record creates
                // its entry.
                if (dic.ContainsKey(strRMS))
                    continue;

                // Gives the record's age in days; for example, a record 3.5 days old counts as
                // current when intRMSExpirationDays is 4.
                dblDaysOld = DateTime.UtcNow.Subtract(ParseNetworkTime(aryParts[6])).TotalDays;

                objAccess = new RMSAccess();
                objAccess.strSource = strSourceRMS;
                objAccess.strDestination = strRMS;

                // Stations with only stale records still get an entry, but blnHaveChannels is not
                // set for them.
                if (dblDaysOld < intRMSExpirationDays)
                {
                    objAccess.blnHaveChannels = true;
                }
                dic.Add(strRMS, objAccess);
            }

            // for each station that is running an old version of RMS Relay there is a file that indicates what the older version is
                            
            Dictionary<String, clsRMSRelayVersion> dicOld;

            // Version records add relay and hybrid flags to known stations and can add stations
            // that have no channel record.
            dicOld = LoadOldProgramVersions(strSourceRMS, "", strServiceCodes) ?? new Dictionary<String, clsRMSRelayVersion>();

            foreach (KeyValuePair< String, clsRMSRelayVersion> kpl in dicOld)
            {
                strRMS = kpl.Key;

                if (strRMS == strSourceRMS)
                    continue;

                clsRMSRelayVersion objVersion = kpl.Value;

                if (!MatchServiceCodes(objVersion.m_strServiceCodes, lstServiceCodes))
                    continue;

                Boolean blnUpToDate = true;

                dblDaysOld = DateTime.UtcNow.Subtract(objVersion.m_dttLastTime).TotalDays;

                // A null option string, or one shorter than two characters, leaves the station
                // untouched.
                if (objVersion.m_strOptions != null)
                {
                    if ((objVersion.m_strOptions.Length >= 2))
                    {
                        // A first option character of 'C', or a record older than
                        // intRMSExpirationDays, marks the relay as not up to date.
                        if ((objVersion.m_strOptions[0]=='C') || (dblDaysOld > intRMSExpirationDays))
                        {
                            blnUpToDate = false;        // This RMS is not connected to the Internet or has been off the Internet for N days
                        }

                        // An existing entry only gains flags here. blnRMSRelayRunning is set when
                        // the relay is up to date but is never cleared, and a second option
                        // character of 'A' or 'M' marks a hybrid station with automatic or manual
                        // forwarding.
                        if (dic.ContainsKey(strRMS))
                        {
                            objAccess = dic[strRMS];
                            if (blnUpToDate)
                                objAccess.blnRMSRelayRunning = true;

                            if (objVersion.m_strOptions[1] == 'A')
                            {
                                objAccess.blnIsHybridStation = true;
                                objAccess.blnManualForwarding = false;
                            }
                            else if (objVersion.m_strOptions[1] == 'M')
                            {
                                objAccess.blnIsHybridStation = true;
                                objAccess.blnManualForwarding = true;
                            }
                        }
                        else
                        {
                            // A station known only from version data gets a new entry; its hybrid
                            // flag comes from the first option character being 'H', and
                            // blnHaveChannels is not set here.
                            objAccess = new RMSAccess();
                            objAccess.strSource = strSourceRMS;
                            objAccess.strDestination = strRMS;
                            objAccess.blnRMSRelayRunning = blnUpToDate;
                            objAccess.blnIsHybridStation = objVersion.m_strOptions[0] == 'H';
                            dic.Add(strRMS, objAccess);
                        }
                    }
                }
            }
            return dic;
        }

        /// <summary>
        /// Returns true as soon as any space-separated code of the station appears exactly,
        /// case-sensitive, in the wanted list; for example, station codes "A B" match wanted codes
        /// "B C".
        /// </summary>
        private bool MatchServiceCodes(String strServiceCodes, String[]lstServiceCodes)
        {

            string[] lstMServiceCodes = strServiceCodes.Split(' ');

            foreach (string strService in lstMServiceCodes)
            {
                if (lstServiceCodes.Contains(strService))
                {
                    return true;
                }
            }

            return false;
        }
        // ----------------------------------------------
        // Reset the data structures for the next iteration
        // ----------------------------------------------

        private void ResetRMSVector(string strSource, RMSnode[] RMSvector)
        {
            {
                // Re-initializes an existing vector in place for another search. Callsigns and
                // their order stay the same, predecessors are cleared to -1, and strSource, which
                // may differ from the last search, becomes the only reached node.
                int intRMS;
                int numElts = RMSvector.Count();

                for (intRMS = 0; intRMS < numElts; intRMS++)
                {
                    RMSvector[intRMS].m_intPreviousNode = -1;
                    RMSvector[intRMS].m_intBestHop = -1;
                    RMSvector[intRMS].m_Visited = false;
                    RMSvector[intRMS].m_dblStartDelay = 0;
                    RMSvector[intRMS].m_dblPropagationWait = 0;
                    RMSvector[intRMS].m_dblHoldWait = 0;
                    RMSvector[intRMS].m_dblConnectionOverhead = 0;
                    RMSvector[intRMS].m_dblAutomaticForwardingDelay = 0;
                    RMSvector[intRMS].m_dblManualForwardingDelay = 0;
                    RMSvector[intRMS].m_dblAdditionalForwardingDelay = 0;
                    RMSvector[intRMS].m_dblCoLocatedTransferDelay = 0;

                    if (RMSvector[intRMS].m_strCallsign == strSource)
                    {
                        RMSvector[intRMS].m_dblDelay = 0;
                        RMSvector[intRMS].m_dblRouteCost = 0;
                        RMSvector[intRMS].m_intReliabilityRisk = 0;
                        RMSvector[intRMS].m_intRadioHopCount = 0;
                    }
                    else
                    {
                        RMSvector[intRMS].m_dblDelay = dblInfCost;
                        RMSvector[intRMS].m_dblRouteCost = dblInfCost;
                        RMSvector[intRMS].m_intReliabilityRisk = int.MaxValue;
                        RMSvector[intRMS].m_intRadioHopCount = int.MaxValue;
                    }
                }
            }
        }

        /// <summary>
        /// Prices one direct link from strSource to strDest that starts dblMinutesOffset minutes
        /// from now. It tries every forecast frequency and allowed start hour and keeps the best by
        /// CompareHops. When nothing qualifies, the returned hop has dblInfCost delay and
        /// int.MaxValue risk.
        /// </summary>
        private RouteHop BestHop(string strSource, string strDest, double dblMinutesOffset, int intMessageSize, int intBaseHourOfDay,
            int intPathQualityReduction, int intMinPactorMode, bool blnFirstHop, List<BlockClass> lstPreviousPath = null,
            List<BlockClass> lstExcludeFirstHops = null, List<BlockClass> lstBusyFreq = null, int intPathQualityFloor = intNormalPathQualityFloor)
        {
            // objHop holds the best result so far, and objProposedHop is reused as scratch for
            // each frequency and hour tried.
            RouteHop objHop = new RouteHop("");
            RouteHop objProposedHop = new RouteHop("");

            objProposedHop.m_strSource = strSource;
            objProposedHop.m_strDest = strDest;
            // Stations that IsCoLocatedRMS pairs are handed over without radio, at a fixed delay
            // with zero risk and zero radio hops. This return comes before any forecast,
            // exclusion, busy-frequency or history check.
            if (IsCoLocatedRMS(strSource, strDest))
            {
                objProposedHop.m_dblDelay = m_dblHopDelayCoLocated;
                objProposedHop.m_dblRouteCost = objProposedHop.m_dblDelay;
                objProposedHop.m_dblTransmissionDelay = 0.1; // One-tenth minute of work for co-located handoff.
                objProposedHop.m_dblStartDelay = 0;
                // The part of the fixed delay not spent on the 0.1-minute handoff is booked as
                // co-located transfer; for example, a fixed delay of 2 minutes gives 1.9.
                objProposedHop.m_dblCoLocatedTransferDelay = Math.Max(0, objProposedHop.m_dblDelay - objProposedHop.m_dblTransmissionDelay);
                objProposedHop.m_dblFreq = 1d; // Virtual/logical handoff, not an RF frequency path.
                objProposedHop.m_intPathQuality = 100; // Neutral propagation placeholder; not used when no frequency/band exists.
                objProposedHop.m_intPathReliability = 100;
                objProposedHop.m_intReliabilityRisk = 0;
                objProposedHop.m_intRadioHopCount = 0; // Co-located handoff is not another RF wait/slot.
                objProposedHop.m_intPactorMode = 0;
                return objProposedHop;
            }

            string strKey;
            string strFreqPlus;
            string[] aryFreqProp;
            string[] aryFreqParts;
            string[] aryHourProp;
            string[] aryProp;
            double dblFreq;
            double dblTransmissionDelay;
            double dblDelay;
            double dblCost;
            double dblPropagationWait;
            double dblHoldWait;
            int intPactorMode;
            int intPathQuality;
            int intPathReliability;
            int intMinReqQuality;
            int intHourDelta;
            int intRunningHour;
            int intAdjustedPathQuality;
            int intHistoryBias;
            double dblExcludeTimeout;
            double dblPreviousPathDelay;
            double dblAdditionalHopDelay;
            double dblDeltaMin;

            // A negative hour means the current UTC hour, taken 5 minutes ahead, so a call made
            // just before the hour turns over uses the next hour.
            if (intBaseHourOfDay < 0)
            {
                intBaseHourOfDay = DateTime.UtcNow.AddMinutes(5).Hour;
            }

            objHop.m_strSource = strSource;
            objHop.m_strDest = strDest;
            objHop.m_dblFreq = 0;
            objHop.m_dblStartDelay = 0;
            // The result starts as "no hop", with infinite delay and cost and maximum risk, and is
            // returned unchanged whenever no trial succeeds.
            objHop.m_dblDelay = dblInfCost;
            objHop.m_dblRouteCost = dblInfCost;
            objHop.m_intReliabilityRisk = int.MaxValue;
            objHop.m_intRadioHopCount = int.MaxValue;
            objHop.m_dblTransmissionDelay = dblInfCost;
            objHop.m_intPactorMode = 0;

            DateTime objNow = DateTime.UtcNow;
            // The forecast position is the minutes past the current hour plus the offset. For
            // example, at minute 40 with a 75-minute offset, dblDeltaMin is 115, so the search
            // starts AddHour(base, 1) at minute 55.
            dblDeltaMin = (objNow.Minute + dblMinutesOffset);
            intRunningHour = AddHour(intBaseHourOfDay, (int)(dblDeltaMin / 60));

            int intStartMinute = (int)(dblDeltaMin % 60);

            // This is the delay from the first-hop exclusion list for this destination, or 0 when
            // it is not listed.
            dblExcludeTimeout = CheckExcludeItem(strDest, lstExcludeFirstHops);

            strKey = strSource + "/" + strDest;

            // No forecast for this ordered pair means no link; the key depends on direction, so
            // A/B and B/A are separate entries.
            if (!m_dicPropagation.ContainsKey(strKey))
                return objHop;

            string strProp = m_dicPropagation[strKey];

            // The required quality comes from the per-link table or the default, lowered by
            // intPathQualityReduction but never below the floor, and the floor is never below
            // m_intMinAutoPathQuality. For example, table 45 with reduction 10 gives 35, and a
            // floor of 40 raises it back to 40.
            if (m_dicMinReqPath.ContainsKey(strKey))
            {
                PathQualityClass objMin = m_dicMinReqPath[strKey];
                intMinReqQuality = objMin.m_intMinPathQuality;
            }
            else
                intMinReqQuality = intDefMinPathQuality;

            intMinReqQuality -= intPathQualityReduction;

            if (intPathQualityFloor < m_intMinAutoPathQuality)
            {
                intPathQualityFloor = m_intMinAutoPathQuality;
            }

            if (intMinReqQuality < intPathQualityFloor)
            {
                intMinReqQuality = intPathQualityFloor;
            }

            // The history bias is computed once per link and applied to every hour's quality.
            intHistoryBias = ConnectionBias(strSource, strDest, blnFirstHop);
            // A destination on the previous path with no backtrack allowed returns dblInfCost, so
            // there is no link; an allowed backtrack only raises the reliability risk further
            // down.
            dblPreviousPathDelay = PreviousRMSDelay(strDest, lstPreviousPath);
            if (dblPreviousPathDelay >= dblInfCost)
                return objHop;

            // Each forecast entry, separated by '@', has the form frequency#mode= followed by hour
            // fields separated by '|', and each hour field is quality;reliability.
            aryFreqProp = strProp.Split('@');

            for (int intFP= 0; intFP< aryFreqProp.Length; intFP++)
            {
                // The exclusion delay is reset for each frequency, because the busy-frequency and
                // band-hold adjustments below raise it for the frequency being tried only.
                dblExcludeTimeout = CheckExcludeItem(strDest, lstExcludeFirstHops);
                // Check for zero length entry

                if (aryFreqProp[intFP].Length <= 1)
                    continue;

                string strFreqMode;
               
                strFreqMode = aryFreqProp[intFP];
                aryFreqParts = strFreqMode.Split('=');
                strFreqPlus = aryFreqParts[0];

                string[] aryFreqMode;
                aryFreqMode = strFreqPlus.Split('#');
                // Entries missing the '#' mode or the '=' hour part are skipped.
                if (aryFreqMode.Length < 2 || aryFreqParts.Length < 2)
                    continue;
                // The stored frequency value is divided by 1000, and the busy-frequency, band-hold
                // and mode lookups all use the scaled value.
                dblFreq = ConvertStringToDouble(aryFreqMode[0]) / 1000;
                intPactorMode = Convert.ToInt32(aryFreqMode[1]);

                // Mode 9 has its own rule: the frequency must allow it, and it is neither compared
                // with intMinPactorMode nor capped.
                if (intPactorMode == 9)
                {
                    if (!FreqAllowMode(strSource, dblFreq, 9))
                        continue;
                }
                else
                {
                    // Other modes below the requested minimum are skipped. The rest are capped by
                    // m_intMaxPactorMode and by FreqPactorMode for this frequency; for example,
                    // forecast mode 4 with a frequency limit of 3 is priced as mode 3.
                    if (intPactorMode < intMinPactorMode)
                        continue;

                    // Reduce if we are in Slow-Cycle state or forcing use of slower modes during connection reporting

                    if (intPactorMode > m_intMaxPactorMode)
                    {
                        intPactorMode = m_intMaxPactorMode;
                    }
                    int intFreqPactorMode = FreqPactorMode(strSource, dblFreq);
                    if (intPactorMode > intFreqPactorMode)
                    {
                        intPactorMode = intFreqPactorMode;
                    }
                }
            
                // Check to see if it in the exclude list.  If yes, is it excluded during this interval

                if (lstBusyFreq != null)
                {
                    // The first busy entry within 2 units of this frequency decides, and later
                    // entries are not checked. Its delay raises the wait only when it is longer;
                    // for example, an exclusion of 10 and a busy entry of 30 give 30.
                    foreach (BlockClass objExBusy in lstBusyFreq)
                    {
                        double dblExDelay = ConvertStringToDouble(objExBusy.m_strItem);
                        if ((dblFreq >= dblExDelay - 2) && (dblFreq <= dblExDelay + 2))
                        {
                            if (objExBusy.m_dblDelay <= dblExcludeTimeout)
                                break;

                            dblExcludeTimeout = objExBusy.m_dblDelay;
                            break;
                        }
                    }
                }

                // If this frequency was used for an on-air connect + unproductive exchange, retain
                // the persisted hold as a lower bound until the frequency has actually been freed.
                // Do not infer far-future holds from successful forwarding sessions.
                if (blnFirstHop)
                {
                    // Band holds apply only to the first hop and raise the wait only when they are
                    // longer.
                    double dblBandHold = BandHoldDelayMinutes(strSource, strDest, dblFreq);
                    if (dblBandHold > dblExcludeTimeout)
                        dblExcludeTimeout = dblBandHold;
                }

                // An infinite wait means this frequency cannot be used in this search.
                if (dblExcludeTimeout >= dblInfCost)
                    continue;

                aryHourProp = aryFreqParts[1].Split('|');

                // Check for bad length entry

                if (aryHourProp.Length < 24)
                    continue;

                // Start hours are tried from the current forecast hour forward, up to
                // m_intMaxDelayHours ahead; hours in which ForwardingAllowed is false for the
                // source are skipped. Hour fields are indexed by hour of day, which is why fewer
                // than 24 were rejected above.
                dblDelay = 0;
                for (intHourDelta = 0; intHourDelta < m_intMaxDelayHours; intHourDelta++)
                {
                    int intStartHour = AddHour(intRunningHour, intHourDelta);
                    if (!ForwardingAllowed(strSource, intStartHour))
                        continue;

                    // This loops over all the possible times we can start to offering this communication
                    // It returns the first "fit" it finds (i.e. does not keep looping once one is found)

                    // History propagation string can use a PU of 0-9 but if there is NONE the PU is a negative number
                    // and can have 1-3 digits,e.g., "-1;".

                    aryProp = aryHourProp[intStartHour].Split(';');
                    // Only the history-adjusted quality is tested against the requirement; the raw
                    // quality is what later prices transmission and risk.
                    intPathQuality = Convert.ToInt32(aryProp[0]);
                    intPathReliability = Convert.ToInt32(aryProp[1]);
                    intAdjustedPathQuality = HistoryAdjustedPathQuality(intPathQuality, intHistoryBias);

                    if (intAdjustedPathQuality >= intMinReqQuality)
                    {
                        // Waiting for a later hour is counted from now to the top of that hour.
                        // With start minute 55, two hours ahead gives 120 - 55 = 65 minutes, and
                        // the current hour gives 0.
                        dblPropagationWait = 60 * intHourDelta;     // Hours
                        if (intHourDelta > 0)
                            dblPropagationWait -= intStartMinute;
                        dblDelay = dblPropagationWait;

                        dblHoldWait = 0;
                        // An exclusion, busy or band-hold time later than the propagation start
                        // pushes the start out to it, and the gap is recorded as hold wait; for
                        // example, a start at 65 with a 90-minute hold gives delay 90 and hold
                        // wait 25.
                        if (dblExcludeTimeout > dblDelay)
                        {
                            dblHoldWait = dblExcludeTimeout - dblDelay;
                            dblDelay = dblExcludeTimeout;
                        }

                        dblCost = dblDelay + dblCallOverhead;        // Count exchange overhead as delay/routing cost before forwarding starts
                        // The first hop, and any hop from a station that can auto forward, pays
                        // the automatic forwarding delay; a later hop from a manual station pays
                        // the manual delay.
                        if (blnFirstHop || CanAutoForward(strSource))
                        {
                            dblCost += m_dblHopDelayAuto;
                            objProposedHop.m_dblAutomaticForwardingDelay = m_dblHopDelayAuto;
                            objProposedHop.m_dblManualForwardingDelay = 0;
                        }
                        else
                        {
                            dblCost += m_dblHopDelayManual;
                            objProposedHop.m_dblAutomaticForwardingDelay = 0;
                            objProposedHop.m_dblManualForwardingDelay = m_dblHopDelayManual;
                        }

                        dblAdditionalHopDelay = 0;
                        // The source's extra elapsed delay is charged only on hops after the
                        // first, matching how ComputeRoutePath charges it on non-CMS targets.
                        if (!blnFirstHop)
                        {
                            dblAdditionalHopDelay = RMSHopElapsedDelay(strSource);
                            dblCost += dblAdditionalHopDelay;
                        }

                        // Transmission time uses the raw quality and the mode after capping.
                        dblTransmissionDelay = TransmissionDelay(intMessageSize, intPactorMode, intPathQuality);
                        dblCost += dblTransmissionDelay;

                        // dblRouteCost keeps the uncapped sum for ranking, while m_dblDelay is
                        // capped at dblInfCost so it still reads as infinite to callers.
                        double dblRouteCost = dblCost;
                        if (dblCost > dblInfCost)
                            dblCost = dblInfCost;

                        objProposedHop.m_dblDelay = dblCost;
                        objProposedHop.m_dblRouteCost = dblRouteCost;
                        objProposedHop.m_dblTransmissionDelay = dblTransmissionDelay;
                        // The start delay is measured from now: the incoming offset plus the wait
                        // before this link can begin.
                        objProposedHop.m_dblStartDelay = dblMinutesOffset + dblDelay;
                        objProposedHop.m_dblPropagationWait = dblPropagationWait;
                        objProposedHop.m_dblHoldWait = dblHoldWait;
                        objProposedHop.m_dblConnectionOverhead = dblCallOverhead;
                        objProposedHop.m_dblAdditionalForwardingDelay = dblAdditionalHopDelay;

                        // History we use these for logging to show what routes the algorithm is selecting
                        objProposedHop.m_dblFreq = dblFreq;
                        objProposedHop.m_intPathQuality = intPathQuality;
                        objProposedHop.m_intPathReliability = intPathReliability;
                        objProposedHop.m_intHistoryBias = intHistoryBias;
                        objProposedHop.m_intAdjustedPathQuality = intAdjustedPathQuality;
                        // Only whether the previous-path delay is positive matters here: a
                        // backtrack onto the previous path adds 50 to the risk.
                        objProposedHop.m_intReliabilityRisk = HopReliabilityRisk(intHistoryBias,
                                                                                  intPathQuality,
                                                                                  (dblPreviousPathDelay > 0));
                        objProposedHop.m_intRadioHopCount = 1;
                        objProposedHop.m_intPactorMode = intPactorMode;

                        // The winner is copied field by field because objProposedHop is reused for
                        // the next trial. Scanning later hours of the same frequency stops once a
                        // quality of 50 or more needs no hold wait; otherwise later hours are
                        // still compared.
                        if (CompareHops(objProposedHop, objHop))
                        {
                            objHop.m_strSource = objProposedHop.m_strSource;
                            objHop.m_strDest = objProposedHop.m_strDest;
                            objHop.m_dblDelay = objProposedHop.m_dblDelay;
                            objHop.m_dblRouteCost = objProposedHop.m_dblRouteCost;
                            objHop.m_dblTransmissionDelay = objProposedHop.m_dblTransmissionDelay;
                            objHop.m_dblStartDelay = objProposedHop.m_dblStartDelay;
                            objHop.m_dblPropagationWait = objProposedHop.m_dblPropagationWait;
                            objHop.m_dblHoldWait = objProposedHop.m_dblHoldWait;
                            objHop.m_dblConnectionOverhead = objProposedHop.m_dblConnectionOverhead;
                            objHop.m_dblAutomaticForwardingDelay = objProposedHop.m_dblAutomaticForwardingDelay;
                            objHop.m_dblManualForwardingDelay = objProposedHop.m_dblManualForwardingDelay;
                            objHop.m_dblAdditionalForwardingDelay = objProposedHop.m_dblAdditionalForwardingDelay;
                            objHop.m_dblCoLocatedTransferDelay = objProposedHop.m_dblCoLocatedTransferDelay;
                            objHop.m_dblFreq = objProposedHop.m_dblFreq;
                            objHop.m_intPathQuality = objProposedHop.m_intPathQuality;
                            objHop.m_intPathReliability = objProposedHop.m_intPathReliability;
                            objHop.m_intHistoryBias = objProposedHop.m_intHistoryBias;
                            objHop.m_intAdjustedPathQuality = objProposedHop.m_intAdjustedPathQuality;
                            objHop.m_intReliabilityRisk = objProposedHop.m_intReliabilityRisk;
                            objHop.m_intRadioHopCount = objProposedHop.m_intRadioHopCount;
                            objHop.m_intPactorMode = objProposedHop.m_intPactorMode;
                        }

                        // If we found a 50+ route then go ahead and accept it

                        if ((intPathQuality >= 50) && (dblHoldWait == 0))
                            break;
                    }
                }
            }

            // Keeps the returned delay at or below dblInfCost, the value callers test against.
            if (objHop.m_dblDelay > dblInfCost)
                objHop.m_dblDelay = dblInfCost;

            return objHop;
        }

        /// <summary>
        /// Ranks two hops for BestHop. A null or infinite hop always loses; after that, lower
        /// RouteSelectionScore, lower risk, lower delay and higher path quality decide in that
        /// order. A full tie returns false, so the hop already held is kept.
        /// </summary>
        private bool CompareHops(RouteHop objHop1, RouteHop objHop2)
        {
            // We want to see if Hop1 is better than Hop2, return true if it is
            // null = lost
            if (objHop1 == null)
            {
                return false;
            }
            if (objHop2 == null)
            {
                return true;
            }

            if (objHop1.m_dblDelay >= dblInfCost)
                return false;

            if (objHop2.m_dblDelay >= dblInfCost)
                return true;

            double dblScore1 = RouteSelectionScore(objHop1.m_dblRouteCost, objHop1.m_intReliabilityRisk);
            double dblScore2 = RouteSelectionScore(objHop2.m_dblRouteCost, objHop2.m_intReliabilityRisk);

            if (dblScore1 != dblScore2)
                return (dblScore1 < dblScore2);

            if (objHop1.m_intReliabilityRisk != objHop2.m_intReliabilityRisk)
                return (objHop1.m_intReliabilityRisk < objHop2.m_intReliabilityRisk);

            if (objHop1.m_dblDelay != objHop2.m_dblDelay)
                return (objHop1.m_dblDelay < objHop2.m_dblDelay);

            if (objHop1.m_intPathQuality != objHop2.m_intPathQuality)
                return (objHop1.m_intPathQuality > objHop2.m_intPathQuality);

            return false;
        }

        /// <summary>
        /// Unreached or unpriced states score double.MaxValue, so any finite route beats them and
        /// two of them tie. For example, cost 60 with risk 2 scores 70 and beats cost 50 with risk
        /// 5, which scores 75.
        /// </summary>
        private double RouteSelectionScore(double dblRouteCost, int intReliabilityRisk)
        {
            if (dblRouteCost >= dblInfCost || intReliabilityRisk == int.MaxValue)
                return double.MaxValue;

            // Elapsed minutes remain the dominant objective, but each unit of History
            // reliability risk is worth five elapsed minutes when comparing otherwise
            // similar routes. This lets a route with Manual Forwarding at one hop
            // compete with a route that has Automatic Forwarding at more hops.
            return dblRouteCost + 5.0 * intReliabilityRisk;
        }

        /// <summary>
        /// Maps raw path quality to a risk of 0 to 5. Thresholds are tested from the highest down,
        /// so each value takes the first band whose threshold it reaches; for example, 47 gives 1.
        /// </summary>
        private int PathQualityRisk(int intPathQuality)
        {
            // Once a path is connect-ready, modest PQ differences should be resolved by
            // latency and reliability; poor PQ remains highly penalized.
            if (intPathQuality >= 50)
                return 0;
            if (intPathQuality >= 45)
                return 1;
            if (intPathQuality >= intNormalPathQualityFloor)
                return 2;
            if (intPathQuality >= 35)
                return 3;
            if (intPathQuality >= intIntermediatePathQualityFloor)
                return 4;
            return 5;
        }

        /// <summary>
        /// Only mild failure bias, negative but above intIntermediateFailureBias, is amplified: it
        /// is doubled and capped at -8. For example, bias -3 lowers quality 44 to 38. Positive bias
        /// and stronger failure bias are added unchanged; the stronger bias also shows up as extra
        /// risk in HopReliabilityRisk.
        /// </summary>
        private int HistoryAdjustedPathQuality(int intPathQuality, int intHistoryBias)
        {
            int intEffectiveBias = intHistoryBias;

            if (intHistoryBias < 0 && intHistoryBias > intIntermediateFailureBias)
            {
                // Effective recent-history penalty is double the raw failure bias, but
                // no stronger than -8.
                intEffectiveBias = 2 * intHistoryBias;
                if (intEffectiveBias < -8)
                    intEffectiveBias = -8;
            }

            return intPathQuality + intEffectiveBias;
        }

        /// <summary>
        /// Risk for one hop is a base of 2, lowered by positive history bias or raised by failure
        /// bias, plus PathQualityRisk, plus 50 for a previous-path backtrack. For example, bias 0
        /// with quality 47 gives 2 + 1 = 3, and bias 2 with quality 50 gives 0.
        /// </summary>
        private int HopReliabilityRisk(int intHistoryBias, int intPathQuality, bool blnPreviousPath)
        {
            int intRisk = 2;    // Normal traversal penalty; favors shorter-hop routes.

            // The bias bands are tested in this order and only the first match applies; a small
            // failure bias adds its own size, so -1 adds 1.
            if (intHistoryBias >= 2)
                intRisk -= 2;
            else if (intHistoryBias > 0)
                intRisk -= 1;
            else if (intHistoryBias <= intSevereFailureBias)
                intRisk += intSevereHistoryRisk;
            else if (intHistoryBias <= intIntermediateFailureBias)
                intRisk += intIntermediateHistoryRisk;
            else if (intHistoryBias < 0)
                intRisk += -intHistoryBias;

            intRisk += PathQualityRisk(intPathQuality);

            if (blnPreviousPath)
                intRisk += 50;

            return intRisk;
        }

        /// <summary>
        /// The node-level counterpart of CompareHops, using cumulative totals. A null current state
        /// always loses; then score, then risk, then strictly smaller elapsed delay decide. Equal
        /// elapsed returns false, so the current state is kept.
        /// </summary>
        private bool BetterRouteState(int intCandidateRisk, double dblCandidateRouteCost, double dblCandidateElapsed, RMSnode objCurrent)
        {
            if (objCurrent == null)
                return true;

            double dblCandidateScore = RouteSelectionScore(dblCandidateRouteCost, intCandidateRisk);
            double dblCurrentScore = RouteSelectionScore(objCurrent.m_dblRouteCost, objCurrent.m_intReliabilityRisk);

            if (dblCandidateScore != dblCurrentScore)
                return (dblCandidateScore < dblCurrentScore);

            if (intCandidateRisk != objCurrent.m_intReliabilityRisk)
                return (intCandidateRisk < objCurrent.m_intReliabilityRisk);

            return (dblCandidateElapsed < objCurrent.m_dblDelay);
        }

        // ----------------------------------------------------------
        // Return the exclusion delay for this item (0 = not excluded).
        // ----------------------------------------------------------

        public static double CheckExcludeItem(string strRMS, List<BlockClass> lstExcludeItems)
        {
            // Returns the delay of the first entry with this callsign, whatever its reason.
            // ComputeRoutePath treats dblInfCost as fully blocked, and BestHop treats a finite
            // value as a wait before the link can start.
            if (lstExcludeItems == null) return 0;

            foreach (BlockClass objA in lstExcludeItems)
            {
                if (objA.m_strItem == strRMS)
                {
                    return objA.m_dblDelay;
                }
            }
            return 0;
        }

        /// <summary>
        /// Only entries with BlockReason.PreviousPath count; other entries for the same callsign are
        /// passed over. With blnAllowBacktrack set, a station whose failure count is below 2 may be
        /// revisited at m_dblHopDelayPreviousPath; otherwise it is closed off.
        /// </summary>
        private double PreviousRMSDelay(string strRMS, List<BlockClass> lstPreviousPath)
        // Returning dblInfCost means this node should not be selected again. 0 = Not found.
        {
            if (lstPreviousPath == null) return 0;

            foreach (BlockClass objA in lstPreviousPath)
            {
                if (objA.m_strItem == strRMS)
                {
                    if (objA.m_enmReason == BlockReason.PreviousPath)
                    {
                        if (blnAllowBacktrack && objA.m_intFailureCount < 2 )          // Be aggressive on the 1st backtrack
                            return m_dblHopDelayPreviousPath;
                        else
                            return dblInfCost;
                    }
                }
            }
            return 0;
        }

        /// <summary>
        /// Finds the first entry for the callsign whose reason matches; asking for BlockReason.Any
        /// accepts every reason. A null list or no match gives null.
        /// </summary>
        private BlockClass BlockedRMS(string strCallsign, List<BlockClass> lstBlockRMS, BlockReason enmReason = BlockReason.Any)
        {
            BlockClass objA = null;
            if (lstBlockRMS == null)
                return null;

            foreach (BlockClass objB in lstBlockRMS)
            {
                if (objB.m_strItem == strCallsign)
                {
                    if ((objB.m_enmReason == enmReason) || (enmReason == BlockReason.Any))
                    {
                        objA = objB;
                        break;
                    }
                }
            }

            return objA;
        }

        /// <summary>
        /// Gives the minutes to send intMessageSize at the speed for the mode. dblPactorSpeed is
        /// indexed directly by mode number, and mode 9 uses m_dblVaraSpeedFactor times the mode 4
        /// speed.
        /// </summary>
        private double TransmissionDelay(int intMessageSize, int intPactorLevel, int intPathQuality)
        {
            double dblMinutes;
            double dblTransferRate;

            if (intPactorLevel == 9)
            {
                dblTransferRate = m_dblVaraSpeedFactor * dblPactorSpeed[4];
            }
            else
            {
                dblTransferRate = dblPactorSpeed[intPactorLevel];
            }

            // Below quality 50 the rate drops by 2.7% per point, floored at 20% of nominal;
            // quality 40 gives 0.73 of the rate, and quality 20 or lower hits the floor.
            if (intPathQuality < 50)
            {
                // This will linearly adjust the rate slightly downwards for each PU point below 50. (-2.7%)
                
                double dblAdjust = 1 - .027 * (50 - intPathQuality);            // Path Quality is 0-50 only from propagation bitstring
                if (dblAdjust < 0.2)            // Lower limit for adjustment (80%)
                    dblAdjust = 0.2;
                dblTransferRate *= dblAdjust;
            }

            // A fixed 0.1 minute is added to the size divided by the rate; for example, 500 at a
            // rate of 100 per minute takes 0.1 + 5 = 5.1 minutes.
            dblMinutes = .1 + (intMessageSize / dblTransferRate);         // Note: Encoding/Decoding Time is embedded in the TransferRate
            
            return dblMinutes;
        }

        /// <summary>
        /// Returns the stored minimum quality and reliability for the ordered station pair, or a
        /// new object holding the defaults when none is stored.
        /// </summary>
        private PathQualityClass MinHopPath(string strSource, string strDest)
        {
            PathQualityClass objMinQ;
            string strSD = strSource + "/" + strDest;

            if (m_dicMinReqPath.ContainsKey(strSD))
            {
                objMinQ = m_dicMinReqPath[strSD];
            }
            else
            {
                objMinQ = new PathQualityClass();
                objMinQ.m_intMinPathQuality = intDefMinPathQuality;
                objMinQ.m_intMinPathReliability = intDefMinPathReliability;
            }
            return objMinQ;
        }
    }
}
