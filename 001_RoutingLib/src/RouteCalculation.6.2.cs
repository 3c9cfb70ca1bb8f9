/*
 * Finds radio-network routes between stations and decides where a message should go next.
 * ComputeRoute drives the work. It sends master, hybrid and CMS destinations to their own
 * searches, and runs a shortest-delay search over an RMSnode array for ordinary stations.
 * BestFirstHop, CanReachRMS and UseConnectedRMS turn these routes into forwarding decisions.
 * BestRMStoCMShop rates one station-to-CMS link from its channel table. RMSAccessibility and
 * FullRMSList build a per-station reachability report from the channel list and the relay version
 * records. Several searches clamp m_intMinPactorMode down to m_intMaxPactorMode before they start,
 * and that changes the shared state for later calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        /// <summary>
        /// Rates the best channel and hour for one source-to-destination CMS link. It returns a
        /// RouteHop whose m_dblDelay stays at dblInfCost when no usable channel passes the filters.
        /// The channel string is a list of entries separated by '@'. Each entry has the form
        /// "freq#mode=h0|h1|...", and each hour field holds "quality;reliability". The loop tries
        /// every channel, and for each channel it tries up to m_intMaxDelayHours hours starting at
        /// the base hour. CompareHops decides whether a candidate replaces the current best.
        /// </summary>
        RouteHop BestRMStoCMShop(string strSource, string strDest, int intMessageSize, int intBaseHourOfDay,
            int intMinPactorMode, List<BlockClass> lstPreviousPath = null, List<BlockClass> lstExcludeFirstHops = null,
            List<BlockClass> lstBusyFreq = null, int intMaxStartDelay = -1)
        {
            RouteHop bestHop = new RouteHop("");
            RouteHop hop = new RouteHop("");

            // Co-located stations skip all channel analysis and get a fixed hop that uses the
            // co-located delay with perfect quality and reliability.
            if (IsCoLocatedRMS(strSource, strDest))
            {
                hop.m_dblDelay = this.m_dblHopDelayCoLocated;
                hop.m_dblTransmissionDelay = 0.1;
                hop.m_dblStartDelay = 0;
                hop.m_dblFreq = 1;
                hop.m_intPathQuality = 100;
                hop.m_intPathReliability = 100;
                hop.m_intPactorMode = 0;
                return hop;
            }

            // A negative hour means the current UTC hour taken five minutes ahead, so 10:57
            // becomes hour 11.
            if (intBaseHourOfDay < 0)
            {
                DateTime dttTime = DateTime.UtcNow;
                dttTime = dttTime.AddMinutes(5);

                intBaseHourOfDay = dttTime.Hour;
            }

            bestHop.m_strSource = strSource;
            bestHop.m_strDest = strDest;
            bestHop.m_dblFreq = 0;
            bestHop.m_dblStartDelay = 0;
            // Both delays start at dblInfCost, so the first candidate that CompareHops accepts
            // replaces them, and an untouched result still reads as unreachable.
            bestHop.m_dblDelay = dblInfCost;
            bestHop.m_dblTransmissionDelay = dblInfCost;
            bestHop.m_intPactorMode = 0;

            int intHourOfDay = intBaseHourOfDay;

            DateTime dttUTC = DateTime.UtcNow;
            // This is the current UTC minute within the hour. Later it is subtracted from
            // whole-hour offsets so that a start delay counts from now rather than from the top of
            // the hour.
            int intMinuteOfDay = dttUTC.Minute;

            // The delay for an excluded first hop becomes the floor for every channel's delay.
            // Below it can only be raised by a busy frequency.
            double dblExtraDelay = CheckExcludeItem(strDest, lstExcludeFirstHops);

            int intMinPathQuality;
            int intMinPathReliability;

            string strKey = strSource + "/" + strDest;

            if (!m_dicRMStoCMS.ContainsKey(strKey)) return bestHop;

            string strChans = m_dicRMStoCMS[strKey];

            // A per-link minimum from m_dicMinReqPath overrides the instance defaults for quality
            // and reliability.
            if (m_dicMinReqPath.ContainsKey(strKey))
            {
                PathQualityClass mrp = m_dicMinReqPath[strKey];
                intMinPathQuality = mrp.m_intMinPathQuality;
                intMinPathReliability = mrp.m_intMinPathReliability;
                mrp = null;
            }
            else
            {
                intMinPathQuality = this.intDefMinPathQuality;
                intMinPathReliability = this.intDefMinPathReliability;
            }

            // The link is rejected only when both configured minimums are below the automatic
            // thresholds. When just one of them is below, it is raised to its threshold just
            // after.
            if (intMinPathQuality < intMinAutoPathQuality
                && intMinPathReliability < intMinAutoPathReliability)
            {
                return bestHop;
            }

            if (NoCMSForwarding(strDest)) return bestHop;

            if (intMinPathQuality < intMinAutoPathQuality)
            {
                intMinPathQuality = intMinAutoPathQuality;
            }

            if (intMinPathReliability < intMinAutoPathReliability)
            {
                intMinPathReliability = intMinAutoPathReliability;
            }

            int intSProtocols = GetRMSProtocols(strSource);

            // Each '@' entry is one channel. The mode after '#' must be a protocol the source
            // station supports.
            string[] strArgs = strChans.Split('@');
            int intArgs = strArgs.Length;

            int intPactorMode = 0;
            for (int i = 0; i < intArgs; i++)
            {
                double dblDelay = dblExtraDelay;

                string[] strArgs1 = strArgs[i].Split('=');
                string[] strArgs2 = strArgs1[0].Split('#');

                int intFreq = Convert.ToInt32(strArgs2[0]);
                // dblFreq is the first field divided by 1000. The busy-frequency window and
                // FreqAllowMode/FreqPactorMode all take this scaled value.
                double dblFreq = ConvertStringToDouble(strArgs2[0]) / 1000.0;

                intPactorMode = Convert.ToInt32(strArgs2[1]);

                if ((PactorLevelToProtocol(intPactorMode) & intSProtocols) == 0)
                    continue;

                // Mode 9 is not clamped. It only needs FreqAllowMode to allow it on this
                // frequency. Other modes are skipped below this.intMinPactorMode, and are then
                // lowered to m_intMaxPactorMode and to the frequency's own limit.
                if (intPactorMode == 9)
                {
                    if (!FreqAllowMode(strSource, dblFreq, 9)) continue;
                }
                else
                {
                    if (intPactorMode < this.intMinPactorMode) continue;
                    if (intPactorMode > m_intMaxPactorMode)
                    {
                        intPactorMode = m_intMaxPactorMode;
                    }

                    int x = FreqPactorMode(strSource, dblFreq);
                    if (intPactorMode > x)
                    {
                        intPactorMode = x;
                    }
                }

                // The first busy entry whose frequency lies within ±2.0 of this channel can raise
                // the channel's delay. For example, a busy entry at 7.100 covers channels from
                // 5.100 to 9.100 in these units.
                if (lstBusyFreq != null)
                {
                    foreach (BlockClass bc in lstBusyFreq)
                    {
                        double dblTest = ConvertStringToDouble(bc.m_strItem);
                        if (dblFreq >= dblTest - 2.0 && dblFreq <= dblTest + 2.0)
                        {
                            if (bc.m_dblDelay > dblDelay)
                            {
                                dblDelay = bc.m_dblDelay;
                            }
                            break;
                        }
                    }
                }

                // A channel whose delay has already reached infinite cost is dropped before any
                // hour is examined.
                if (dblDelay >= dblInfCost) continue;

                string[] strArgsH = strArgs1[1].Split('|');

                double dblStartDelay = 0;

                for (int j = 0; j < m_intMaxDelayHours; j++)
                {
                    int intHour = AddHour(intHourOfDay, j);

                    if (!ForwardingAllowed(strSource, intHour)) continue;

                    // AddHour gives the index into the hourly fields, so the channel string needs
                    // one field for every hour that AddHour can return.
                    string[] strArgs3 = strArgsH[intHour].Split(';');

                    int intPathQuality = Convert.ToInt32(strArgs3[0]);
                    int intPathReliability = Convert.ToInt32(strArgs3[1]);

                    // Only quality gets the history adjustment for the destination. Reliability is
                    // compared as it is stored.
                    intPathQuality += HistoryAdjustment(strDest);

                    if (intPathQuality < intMinPathQuality) continue;
                    if (intPathReliability < intMinPathReliability) continue;

                    // Hour offset j starts 60*j minutes from the top of the current hour, minus
                    // the minutes already past. At minute 20, j=2 gives 100 minutes. j=0 means now
                    // and gives 0.
                    dblStartDelay = 60 * j;

                    if (j > 0)
                    {
                        dblStartDelay -= intMinuteOfDay;
                    }

                    // The wait can never be shorter than the exclude or busy delay found for this
                    // channel.
                    if (dblDelay > dblStartDelay)
                    {
                        dblStartDelay = dblDelay;
                    }

                    // Total cost adds up the start wait, the call overhead, the auto or manual hop
                    // delay, the station's extra delay, any earlier-path delay and the
                    // transmission time.
                    double dblTotalDelay = dblStartDelay + dblCallOverhead;

                    if (CanAutoForwardToCMS(strSource))
                    {
                        dblTotalDelay += m_dblHopDelayAuto;
                    }
                    else
                    {
                        dblTotalDelay += m_dblHopDelayManual;
                    }

                    dblTotalDelay += RMSHopDelayExtra(strSource);
                    dblTotalDelay += PreviousRMSDelay(strDest, lstPreviousPath);

                    double dblTransmissionDelay = TransmissionDelay(intMessageSize, intPactorMode, intPathQuality);

                    dblTotalDelay += dblTransmissionDelay;

                    // A margin penalty: each point short of minimum+10 adds one minute. With a
                    // minimum of 50 and a quality of 55, 5 minutes are added. The same rule
                    // applies to reliability.
                    if (intPathQuality < (intMinPathQuality + 10))
                    {
                        dblTotalDelay += (intMinPathQuality + 10) - intPathQuality;
                    }
                    if (intPathReliability < (intMinPathReliability + 10))
                    {
                        dblTotalDelay += (intMinPathReliability + 10) - intPathReliability;
                    }

                    if (dblTotalDelay > dblInfCost)
                    {
                        dblTotalDelay = dblInfCost;
                    }

                    hop.m_dblDelay = dblTotalDelay;
                    hop.m_dblTransmissionDelay = dblTransmissionDelay;
                    hop.m_dblStartDelay = dblStartDelay;
                    hop.m_dblFreq = dblFreq;
                    hop.m_intPathQuality = intPathQuality;
                    hop.m_intPathReliability = intPathReliability;
                    hop.m_intPactorMode = intPactorMode;

                    // Fields are copied one by one because hop is reused for every candidate and
                    // is also the object returned in the co-located case.
                    if (CompareHops(hop, bestHop, intMinPathQuality, intMinPathReliability))
                    {
                        bestHop.m_dblDelay = hop.m_dblDelay;
                        bestHop.m_dblTransmissionDelay = hop.m_dblTransmissionDelay;
                        bestHop.m_dblStartDelay = hop.m_dblStartDelay;
                        bestHop.m_dblFreq = hop.m_dblFreq;
                        bestHop.m_intPathQuality = hop.m_intPathQuality;
                        bestHop.m_intPathReliability = hop.m_intPathReliability;
                        bestHop.m_intPactorMode = hop.m_intPactorMode;
                    }
                }
            }

            if (bestHop.m_dblDelay > dblInfCost) bestHop.m_dblDelay = dblInfCost;

            return bestHop;
        }

        /// <summary>
        /// Decides whether a message from strSource to strDestination should be handed to
        /// strConnectedRMS. It returns true when the connected station is the destination, is the
        /// right kind of master or hybrid station, already lies on the source's best route, or
        /// offers a path that is shorter by enough.
        /// </summary>
        public bool UseConnectedRMS(string strConnectedRMS, string strSource, string strDestination, bool blnOnlyAutoForward, int intMessageSize = 500,
            int intHourOfDay = -1, List<BlockClass> lstPreviousPath = null, List<BlockClass> lstExcludeFirst = null)
        {
            if (intHourOfDay < 0)
            {
                DateTime dttTime = DateTime.UtcNow;
                dttTime = dttTime.AddMinutes(5);

                intHourOfDay = dttTime.Hour;
            }

            if (m_intMinPactorMode > m_intMaxPactorMode)
            {
                m_intMinPactorMode = m_intMaxPactorMode;
            }

            // A connected station that the previous path marks as infinitely delayed is refused at
            // once.
            if (PreviousRMSDelay(strConnectedRMS, lstPreviousPath) >= dblInfCost)
            {
                return false;
            }

            if (strConnectedRMS == strDestination)
            {
                return true;
            }

            if (strDestination == this.strMasterRMS)
            {
                return IsMasterRMS(strConnectedRMS);
            }
            else if (strDestination == this.strHybridRMS)
            {
                return IsHybridRMS(strConnectedRMS);
            }
            else if (blnOnlyAutoForward)
            {
                // When only automatic forwarding is allowed, a connected station that can't
                // auto-forward is refused unless the destination is one of the special names.
                if (!CanAutoForward(strConnectedRMS) && strDestination != strHybridRMS && strDestination != strMasterRMS
                    && strDestination != "RMS" && strDestination != strCmsRMS)
                {
                    return false;
                }
            }

            List<RMSnode> lst1 = ComputeRoute(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst);
            int intSize1;

            if (lst1 != null) intSize1 = lst1.Count;
            else intSize1 = 0;

            // The loop starts at index 1 because index 0 of a computed route is the source itself.
            for (int i = 1; i < intSize1; i++)
            {
                RMSnode n = lst1[i];
                if (n.m_strCallsign == strConnectedRMS)
                {
                    return true;
                }
            }

            double dblTheirDelay;
            bool blnOriginalUnreachable;

            // With no route of its own, the source's delay is treated as infinite. BestHop is then
            // told the original destination is unreachable.
            if (intSize1 == 0)
            {
                dblTheirDelay = dblInfCost;
                blnOriginalUnreachable = true;
            }
            else
            {
                dblTheirDelay = lst1[intSize1 - 1].m_dblDelay;
                blnOriginalUnreachable = false;
            }

            RouteHop hopIn = BestHop(strSource, strConnectedRMS, 0, intMessageSize, intHourOfDay, 0, m_intMinPactorMode, blnOriginalUnreachable, lstPreviousPath,
                lstExcludeFirst);

            if (hopIn.m_dblDelay >= dblInfCost)
            {
                return false;
            }

            // Only the transmission time of the hop into the connected station is charged. The
            // connected route's own delay already covers its later hops.
            double dblAddedDelay = hopIn.m_dblTransmissionDelay;

            List<RMSnode> lst2 = ComputeRoute(strConnectedRMS, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst);

            int intSize2;

            if (lst2 != null) intSize2 = lst2.Count;
            else intSize2 = 0;

            if (intSize2 > 0)
            {
                if (CheckHotPotato(lst2, strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst))
                {
                    // The alternative must win even after m_dblAltPathDelay is added. For example,
                    // a source delay of 120 against 90+5+30=125 gives false.
                    double dblConnectedRMSdelay = lst2[intSize2 - 1].m_dblDelay + dblAddedDelay + m_dblAltPathDelay;

                    if (dblConnectedRMSdelay < dblTheirDelay)
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Reachability with default size and hour. It is true for identical stations, and
        /// otherwise true only when BestFirstHop returns a node with a non-empty callsign. Unknown
        /// destinations other than the master and hybrid names fail at once.
        /// </summary>
        public bool CanReachRMS(string strSource, string strDestination, bool blnOnlyAutoForward)
        {
            if (strSource == strDestination) return true;

            if (!m_dicRMS.ContainsKey(strDestination) && strDestination != strHybridRMS && strDestination != strMasterRMS)
            {
                return false;
            }

            double dblLastHopTime = -1;

            RMSnode nReturn = BestFirstHop(strSource, strDestination, blnOnlyAutoForward, ref dblLastHopTime);

            if (nReturn.m_strCallsign != "")
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns the first hop after the source on the best route, with an empty callsign when
        /// there is none. It also returns the route's total delay through dblRouteTime, which stays
        /// -1 when no hop is chosen. The returned node gets an absolute start time and a formatted
        /// frequency string.
        /// </summary>
        public RMSnode BestFirstHop(string strSource, string strDestination, bool blnOnlyAutoForward, ref double dblRouteTime, int intMessageSize = 200,
            int intHourOfDay = -1, List<BlockClass> lstPreviousPath = null, List<BlockClass> lstExcludeFirst = null, List<BlockClass> lstBusyFreq = null, 
            List<string> lstSelectedRMS = null, int intMaxStartingDelay = -1)
        {
            RMSnode nReturn = new RMSnode();

            nReturn.m_strCallsign = "";
            dblRouteTime = -1;

            if (strSource == strDestination)
            {
                return nReturn;
            }

            if (intHourOfDay < 0)
            {
                DateTime dttTime = DateTime.UtcNow;
                dttTime = dttTime.AddMinutes(5);

                intHourOfDay = dttTime.Hour;
            }

            if (m_intMinPactorMode > m_intMaxPactorMode)
            {
                m_intMinPactorMode = m_intMaxPactorMode;
            }

            List<RMSnode> lstRoute = ComputeRoute(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst, 
                lstBusyFreq, lstSelectedRMS, intMaxStartingDelay);

            int intSize;

            if (lstRoute != null) intSize = lstRoute.Count;
            else intSize = 0;

			// A usable route has the source at index 0 and the first hop at index 1, so at least
			// two nodes are needed.
			if (intSize >= 2)
            {
                if (CheckHotPotato(lstRoute, strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst, lstBusyFreq))
                {
                    nReturn = lstRoute[1];
                    nReturn.m_dttStartTime = DateTime.UtcNow.AddMinutes(nReturn.m_dblStartDelay);
                    nReturn.m_strFrequency = FormatDouble(lstRoute[1].m_dblFreq, 7, 2, true);
                    // The last node's m_dblDelay is the cumulative delay to the destination,
                    // because ComputeRoutePath stores running totals.
                    dblRouteTime = lstRoute[intSize - 1].m_dblDelay;
                }
            }

            return nReturn;
        }

        /// <summary>
        /// Returns false only when the previous path holds more than m_intMaxHops entries, or when
        /// its first entry is older than m_dblMaxTransitHours. Every other branch returns true.
        /// </summary>
        bool CheckHotPotato(List<RMSnode> lstBestRoute, string strSource, string strDestination, bool blnOnlyAutoForward, int intMessageSize = 200,
            int intHourOfDay = -1, List<BlockClass> lstPreviousPath = null, List<BlockClass> lstExcludeFirst = null, List<BlockClass> lstBusyFreq = null)
        {
            // "back-bouncing" check;
            
            if (lstPreviousPath != null && lstPreviousPath.Count > 0)
            {
                double dblElapsedHours;

                if (lstPreviousPath.Count > m_intMaxHops)
                {
                    return false;
                }

                dblElapsedHours = (DateTime.UtcNow - lstPreviousPath[0].m_dttTime).TotalHours;
                if (dblElapsedHours > m_dblMaxTransitHours)
                {
                    return false;
                }
            }

            int intSize;

            if (lstBestRoute[1].m_strCallsign == strDestination) return true;
            if (strDestination == strMasterRMS || strDestination == strHybridRMS) return true;
			if (BlockedRMS(strDestination, lstExcludeFirst, BlockReason.Excluded) != null) return true;

			List<RMSnode> alt_test = ComputeRoute(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, null, 
                null, null);

            if (alt_test != null) intSize = alt_test.Count;
            else intSize = 0;

            if (intSize < 2) return true;

            RMSnode nextHop = alt_test[1];

            if (nextHop.m_strCallsign == strDestination) return true;

            return true;
        }

        /// <summary>
        /// Computes a route, and when automatic-only forwarding gives fewer than two nodes it
        /// retries with manual stations allowed. The result can therefore include manual stations
        /// even when blnOnlyAutoForward was requested.
        /// </summary>
        public List<RMSnode> ComputeRoute(string strSource, string strDestination, bool blnOnlyAutoForward, int intMessageSize, 
            int intHourOfDay, List<BlockClass> lstPreviousPath = null, List<BlockClass> lstExcludeFirstHops = null, List<BlockClass> lstBusyFreq = null,
            List<string> lstSelectedRMS = null, int intMaxStartDelay = -1)
        {
            List<RMSnode> lstRoute = null;

            lstRoute = ComputeRouteTry(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath,
                lstExcludeFirstHops, lstBusyFreq, lstSelectedRMS, intMaxStartDelay);

            if (blnOnlyAutoForward)
            {
                if (lstRoute == null || lstRoute.Count < 2)
                {
                    lstRoute = ComputeRouteTry(strSource, strDestination, false, intMessageSize, intHourOfDay, lstPreviousPath,
                        lstExcludeFirstHops, lstBusyFreq, lstSelectedRMS, intMaxStartDelay);
                }
            }

            return lstRoute;
        }

		/// <summary>
		/// Dispatches on the destination. The master name picks the best master station. The hybrid
		/// name picks the best internet-connected hybrid station, falling back to a master. The CMS
		/// name gives a two-node route from BestRMStoCMS. Any other name known in m_dicRMS gets a
		/// shortest-delay search. The method returns an empty list while the propagation matrix is
		/// being built.
		/// </summary>
		public List<RMSnode> ComputeRouteTry(string strSource, string strDestination, bool blnOnlyAutoForward, int intMessageSize, 
            int intHourOfDay, List<BlockClass> lstPreviousPath = null, List<BlockClass> lstExcludeFirstHops = null, List<BlockClass> lstBusyFreq = null,
            List<string> lstSelectedRMS = null, int intMaxStartDelay = -1)
		{
            List<RMSnode> lstNode = new List<RMSnode>();

            if (strSource == strDestination) return lstNode;
            if (m_blnMakingPropagationMatrix) return lstNode;

			if (strDestination == strMasterRMS)
			{
				lstNode = ComputeMasterRoute(strSource, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath,
					lstExcludeFirstHops, lstBusyFreq);

				return lstNode;
			}

			if (strDestination == strHybridRMS)
			{
				lstNode = ComputeHybridRoute(strSource, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath,
					lstExcludeFirstHops, lstBusyFreq, intMaxStartDelay);

				if (lstNode == null || lstNode.Count < 2)
				{
					lstNode = ComputeMasterRoute(strSource, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirstHops, lstBusyFreq);
				}

				return lstNode;
			}

			if (strDestination == strCmsRMS)
			{
				RouteHop hopBest = BestRMStoCMS(strSource, intHourOfDay, lstSelectedRMS, lstPreviousPath, lstExcludeFirstHops, lstBusyFreq, -1);

				if (hopBest != null)
				{
					if (hopBest.m_strDest != "")
					{
						RMSnode n = new RMSnode();
						n.m_strCallsign = strSource;
						lstNode.Add(n);
						lstNode.Add(new RMSnode(hopBest));
					}
				}

				return lstNode;
			}

			if (!m_dicRMS.ContainsKey(strDestination))
			{
				return lstNode;
			}

			if (m_intMinPactorMode > m_intMaxPactorMode)
			{
				m_intMinPactorMode = m_intMaxPactorMode;
			}

			RMSnode[] RMSvector = SetupRMSVector(strSource);

			// Automatic adjustment retries the search with a growing quality reduction intI. It
			// continues while either the quality default or the reliability threshold, minus intI,
			// stays at or above its automatic minimum. For example, a default of 60 and a minimum
			// of 40 allow reductions 0 through 20.
			if (m_blnAutomaticPathAdjustment)
			{
				int intThreshold;

				intThreshold = intDefMinPathQuality;
				// The reliability threshold starts 5 below the default but never below
				// m_intMinAutoPathReliability. This can extend the loop past the point where
				// quality has run out.
				int intThreshold2 = intDefMinPathReliability - 5;
				if (intThreshold2 < m_intMinAutoPathReliability) intThreshold2 = m_intMinAutoPathReliability;

				int intI;

				for (intI = 0; (intDefMinPathQuality - intI) >= m_intMinAutoPathQuality
					|| (intThreshold2 - intI) >= m_intMinAutoPathReliability; intI++)
				{
					// ComputeRoutePath changes the vector's delays and visited flags, so the
					// vector must be reset before each attempt.
					ResetRMSVector(strSource, RMSvector);
					lstNode = ComputeRoutePath(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay,
						lstPreviousPath, lstExcludeFirstHops, lstBusyFreq, intI, m_intMinPactorMode, RMSvector);

					if (lstNode != null && lstNode.Count >= 2)
					{
						break;
					}
				}

				// As a last try, the search runs with reduction 5 and minimum mode 2, but only
				// when the configured minimum mode is above 2.
				if ((lstNode == null || lstNode.Count < 2) && m_intMinPactorMode > 2)
				{
					ResetRMSVector(strSource, RMSvector);
					lstNode = ComputeRoutePath(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay,
						lstPreviousPath, lstExcludeFirstHops, lstBusyFreq, 5, 2, RMSvector);
				}
			}
			else
			{
				lstNode = ComputeRoutePath(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay,
					lstPreviousPath, lstExcludeFirstHops, lstBusyFreq, 0, m_intMinPactorMode, RMSvector);
			}

			if (lstNode == null)
				lstNode = new List<RMSnode>();

			return lstNode;
		}

		/// <summary>
		/// Tries a route to every station that IsMasterRMS accepts, skipping the source and any
		/// station on the previous path. It returns a deep copy of the cheapest route after adding
		/// the manual and extra hop delays of the final station. The result is an empty list if
		/// none qualifies.
		/// </summary>
		public List<RMSnode> ComputeMasterRoute(string strSource, bool blnOnlyAutoForward, int intMessageSize,
			int intHourOfDay, List<BlockClass> lstPreviousPath, List<BlockClass> lstExcludeFirstHops, List<BlockClass> lstBusyFreq)
		{
			List<RMSnode> lstNode = new List<RMSnode>();
			List<RMSnode> lstPath = null;
            if (m_blnMakingPropagationMatrix) return lstNode;

            RMSnode[] lstRMS = SetupRMSVector(strSource);

			RMSnode nMaster;

			int intNumRMS = lstRMS.Count();
			int i;

			RouteHop hopBest = null;
			RouteHop hopTest = null;

			lstPath = null;

			for (i = 0; i < intNumRMS; i++)
			{
				nMaster = lstRMS[i];
				string strDest = nMaster.m_strCallsign;

				if (strDest == strSource) continue;
				if (!IsMasterRMS(strDest)) continue;

				if (BlockedRMS(strDest, lstPreviousPath) != null) continue;

				// This inner ComputeRoute targets a real callsign, so it reaches the ordinary path
				// search and not this method again.
				lstNode = ComputeRoute(strSource, strDest, blnOnlyAutoForward, intMessageSize, intHourOfDay,
                    lstPreviousPath, lstExcludeFirstHops, lstBusyFreq);

                if (lstNode == null) continue;

				int intLast = lstNode.Count - 1;

				if (!CanAutoForward(strDest))
				{
					if (intLast >= 0)
					{
						lstNode[intLast].m_dblDelay += m_dblHopDelayManual;
					}
				}

				if (intLast >= 0)
				{
					lstNode[intLast].m_dblDelay += RMSHopDelayExtra(strDest);
				}

				hopTest = SummarizePath(lstNode);

                if (hopTest == null) continue;

				// Passing -1 thresholds lets CompareHops judge summaries without minimum quality
				// or reliability limits.
				if (hopBest == null || CompareHops(hopTest, hopBest, -1, -1))
				{
					// Nodes are copied because lstNode is replaced on the next iteration, and the
					// last node's delay was changed in place above.
					hopBest = new RouteHop(hopTest);
					lstPath = new List<RMSnode>();
					
					foreach (RMSnode n in lstNode)
					{
						lstPath.Add(new RMSnode(n));
					}
				}
			}

            if (lstPath == null)
                lstPath = new List<RMSnode>();

			return lstPath;
		}

		/// <summary>
		/// Like ComputeMasterRoute, but candidates must be hybrid with internet, allow CMS
		/// forwarding and not be radio-only endpoints. When intMaxStartDelay is positive, the
		/// search stops early once the new best path's first node has a non-empty callsign and a
		/// start time within that many minutes from now.
		/// </summary>
		public List<RMSnode> ComputeHybridRoute(string strSource, bool blnOnlyAutoForward, int intMessageSize,
			int intHourOfDay, List<BlockClass> lstPreviousPath, List<BlockClass> lstExcludeFirstHops, List<BlockClass> lstBusyFreq,
            int intMaxStartDelay)
		{
			List<RMSnode> lstNode = new List<RMSnode>();
			List<RMSnode> lstPath = null;

			if (m_blnMakingPropagationMatrix) return lstNode;

			RMSnode[] lstRMS = SetupRMSVector(strSource);

			RMSnode n1;

			int intNumRMS = lstRMS.Count();
			int i;

			RouteHop hopBest = null;
			RouteHop hopTest = null;

			lstPath = null;

			for (i = 0; i < intNumRMS; i++)
			{
				n1 = lstRMS[i];
				string strDest = n1.m_strCallsign;

				if (strDest == strSource) continue;

                if (!HybridWithInternet(strDest)) continue;

                if (NoCMSForwarding(strDest)) continue;
                if (RadioOnlyEndpoint(strDest)) continue;

				if (BlockedRMS(strDest, lstPreviousPath) != null) continue;

				lstNode = ComputeRoute(strSource, strDest, blnOnlyAutoForward, intMessageSize, intHourOfDay, 
                    lstPreviousPath, lstExcludeFirstHops, lstBusyFreq);

                if (lstNode == null) continue;

				int intLast = lstNode.Count - 1;

				if (intLast >= 0)
				{
					if (!CanAutoForward(strDest))
					{
						lstNode[intLast].m_dblDelay += m_dblHopDelayManual;
					}

					lstNode[intLast].m_dblDelay += RMSHopDelayExtra(strDest);
				}

				hopTest = SummarizePath(lstNode);

                if (hopTest == null) continue;

				if (hopBest == null || CompareHops(hopTest, hopBest, -1, -1))
				{
					hopBest = new RouteHop(hopTest);
					lstPath = new List<RMSnode>();

					foreach (RMSnode n in lstNode)
					{
						lstPath.Add(new RMSnode(n));
					}

					if (intMaxStartDelay > 0)
					{
						RMSnode n1x = lstPath[0];

						DateTime dttMax = DateTime.UtcNow.AddMinutes(intMaxStartDelay);

						if (n1x.m_strCallsign != "" && n1x.m_dttStartTime <= dttMax)
							break;
					}
				}
			}

            if (lstPath == null)
                lstPath = new List<RMSnode>();

			return lstPath;
		}

		/// <summary>
		/// A Dijkstra-style search over RMSvector. Each round picks the unvisited node with the
		/// lowest cumulative delay and relaxes every other unvisited node through BestHop. The
		/// search stops when the destination is picked or nothing reachable remains, with a limit
		/// of 5000 rounds. The path is rebuilt from m_intPreviousNode links and returned in order
		/// from source to destination, or as an empty list when the destination is unreached.
		/// </summary>
		public List<RMSnode> ComputeRoutePath(string strSource, string strDestination, bool blnOnlyAutoForward, int intMessageSize,
			int intHourOfDay, List<BlockClass> lstExcludeStations, List<BlockClass> lstExcludeFirstHops, List<BlockClass> lstBusyFreq,
			int intPathQualityReduction, int intMinPactorMode, RMSnode[] RMSvector)
		{
			List<RMSnode> lstNode = new List<RMSnode>();
            int i, j;

            RouteHop hopBest;

            double dblBestDelay;
            int intDestVector = -1;
            int intVector = -1;

            for (int intLimit = 0; intLimit < 5000; intLimit++)
            {
                intVector = -1;
                dblBestDelay = dblInfCost;
                int intSize = RMSvector.Count();

                for (i = 0; i < intSize; i++)
                {
                    // Nodes still at dblInfCost are never picked, because the comparison is
                    // strict.
                    if (!RMSvector[i].m_Visited && RMSvector[i].m_dblDelay < dblBestDelay)
                    {
                        dblBestDelay = RMSvector[i].m_dblDelay;
                        intVector = i;
                    }
                }

                if (intVector < 0) break;

                i = intVector;

                RMSvector[i].m_Visited = true;

                if (RMSvector[i].m_strCallsign == strDestination)
                {
                    intDestVector = i;
                    break;
                }

                double dblCurrentDelay = RMSvector[i].m_dblDelay;

                for (j = 0; j < intSize; j++)
                {
                    if (RMSvector[j].m_Visited) continue;

                    string strCallsign = RMSvector[j].m_strCallsign;

                    if (lstExcludeStations != null)
                    {
                        if (BlockedRMS(strCallsign, lstExcludeStations) != null) continue;
                    }

                    // In automatic-only mode, intermediate stations must be able to auto-forward.
                    // The destination itself is exempt.
                    if (blnOnlyAutoForward && strCallsign != strDestination
                        && !CanAutoForward(strCallsign)) continue;

                    if (lstExcludeFirstHops != null
                        && RMSvector[i].m_strCallsign == strSource)
                    {
                        if (CheckExcludeItem(RMSvector[j].m_strCallsign, lstExcludeFirstHops) >= dblInfCost) continue;
                    }

                    // When strForceRmsRouting is set, the source may use only that station as its
                    // first hop.
                    if (strForceRmsRouting != ""
                        && RMSvector[i].m_strCallsign == strSource
                        && RMSvector[j].m_strCallsign != strForceRmsRouting) continue;

                    // The source's own hops get the first-hop treatment. BestHop receives the true
                    // flag and the exclude and busy lists. Later hops get the previous path only.
                    if (RMSvector[i].m_strCallsign == strSource)
                    {
                        // The node's current cumulative delay is passed so that BestHop can time
                        // the hop from when the message arrives at this station.
                        hopBest = BestHop(RMSvector[i].m_strCallsign, RMSvector[j].m_strCallsign, dblCurrentDelay,
                            intMessageSize, intHourOfDay, intPathQualityReduction, intMinPactorMode, true, lstExcludeStations, lstExcludeFirstHops,
                            lstBusyFreq);
                    }
                    else
                    {
                        hopBest = BestHop(RMSvector[i].m_strCallsign, RMSvector[j].m_strCallsign, dblCurrentDelay, intMessageSize, intHourOfDay,
                            intPathQualityReduction, intMinPactorMode, false, lstExcludeStations);
                    }

                    if (hopBest.m_dblDelay >= dblInfCost) continue;

                    // Relaxation: a node at 30 minutes with a 45-minute hop gives 75, which
                    // replaces a stored 90 and records i as the predecessor.
                    double dblNewDelay = RMSvector[i].m_dblDelay + hopBest.m_dblDelay;

                    if (dblNewDelay < RMSvector[j].m_dblDelay)
                    {
                        RMSvector[j].m_dblDelay = dblNewDelay;
                        RMSvector[j].m_dblTransmissionDelay = hopBest.m_dblTransmissionDelay;
                        RMSvector[j].m_intPreviousNode = i;
                        RMSvector[j].m_dblStartDelay = hopBest.m_dblStartDelay;
                        RMSvector[j].m_dblFreq = hopBest.m_dblFreq;
                        RMSvector[j].m_intPactorMode = hopBest.m_intPactorMode;
                        RMSvector[j].m_intPathQuality = hopBest.m_intPathQuality;
                        RMSvector[j].m_intPathReliability = hopBest.m_intPathReliability;
                        RMSvector[j].m_intBestHop = 0;
                    }
                }
            }

            double dblRoute = dblInfCost;

            if (intDestVector >= 0)
            {
                dblRoute = RMSvector[intDestVector].m_dblDelay;

                // The walk ends at the source, whose predecessor stays -1 from SetupRMSVector.
                for (i = intDestVector; i >= 0; i = RMSvector[i].m_intPreviousNode)
                {
                    lstNode.Add(RMSvector[i]);
                }

                lstNode.Reverse();
            }

            if (lstNode == null) lstNode = new List<RMSnode>();

            return lstNode;
        }

        /// <summary>
        /// Builds a fresh search array with one node per m_dicRMS key, in dictionary enumeration
        /// order. Only the source starts at zero delay. Every other node starts at dblInfCost with
        /// no predecessor and unvisited.
        /// </summary>
        RMSnode[] SetupRMSVector(string strSource)
        {
            int intSize = m_dicRMS.Count;
            int i;

            RMSnode[] RMSvector = new RMSnode[intSize];

            for (i = 0; i < intSize; i++)
            {
                RMSvector[i] = new RMSnode();
            }

            i = 0;

            foreach (string strKey in m_dicRMS.Keys)
            {
                RMSvector[i].m_strCallsign = strKey;
                RMSvector[i].m_intPreviousNode = -1;
                RMSvector[i].m_intBestHop = -1;
                RMSvector[i].m_Visited = false;
                RMSvector[i].m_dblStartDelay = 0;

                if (strKey == strSource)
                {
                    RMSvector[i].m_dblDelay = 0;
                    RMSvector[i].m_dblTransmissionDelay = 0;
                }
                else
                {
                    RMSvector[i].m_dblDelay = dblInfCost;
                    RMSvector[i].m_dblTransmissionDelay = dblInfCost;
                }

                i++;
            }

            return RMSvector;
        }

		/// <summary>
		/// Reports for every station FullRMSList returns whether a route exists right now, for a
		/// 500-byte message at the current UTC hour, including manual stations. For reachable
		/// stations it records the hop count and total delay. strBad keeps the last unreachable
		/// station that has channels, a running relay and a hybrid flag. strStrange keeps the last
		/// reachable station that lacks one of these.
		/// </summary>
		public SortedDictionary<string, RMSAccess> RMSAccessibility(string strSourceRMS, string strServiceCodes)
		{
			SortedDictionary<string, RMSAccess> sbcReturn = FullRMSList(strSourceRMS, strServiceCodes);

			List<RMSnode> route;

			int intTime = DateTime.UtcNow.Hour;

			int intNum = 0;
			int intBad = 0;

			foreach (KeyValuePair<string, RMSAccess> kvp in sbcReturn)
			{
				string strDest = kvp.Key;

				RMSAccess acc = kvp.Value;

				route = ComputeRoute(strSourceRMS, strDest, false, 500, intTime);

				if (route.Count < 2)
				{
					acc.blnAccessible = false;

					intNum++;

					if (!acc.blnHaveChannels || !acc.blnRMSRelayRunning || !acc.blnIsHybridStation)
					{
						intBad++;
					}
					else strBad = strDest;
				}
				else
				{
					acc.blnAccessible = true;
					int i = route.Count - 1;
					// The hop count is the number of nodes minus one, because the source is
					// included in the route.
					acc.intNumHops = i;

					RMSnode nLast = route[i];
					acc.dblDelayMinutes = nLast.m_dblDelay;

					if (!acc.blnRMSRelayRunning || !acc.blnHaveChannels || !acc.blnIsHybridStation)
					{
						strStrange = strDest;
					}
				}
			}

			return sbcReturn;
		}

		/// <summary>
		/// Merges two sources into one entry per destination station, for stations other than the
		/// source that match at least one requested service code. A channel line gives
		/// blnHaveChannels when its timestamp is younger than intRMSExpirationDays. A version
		/// record gives blnRMSRelayRunning and hybrid or manual flags from m_strOptions.
		/// </summary>
		SortedDictionary<string, RMSAccess> FullRMSList(string strSourceRMS, string strServiceCodes)
		{
			SortedDictionary<string, RMSAccess> sbcReturn = new SortedDictionary<string, RMSAccess>();
			RMSAccess acc;

			string strKeyDest;

            string[] serviceCodes = strServiceCodes.Split(' ');

            if (serviceCodes.Count() == 0) return sbcReturn;

            foreach (string strLine in lstAllChannels)
			{
				string[] strArgs = strLine.Split('|');

				// Lines need at least seven '|' fields. Field 0 is the station, field 5 its
				// service codes and field 6 its timestamp. Only the first line for each station is
				// used.
				if (strArgs.Length < 7) continue;

                strKeyDest = strArgs[0];
                if (strKeyDest == strSourceRMS) continue;

                if (!MatchServiceCodes(strArgs[5], serviceCodes)) continue;

				if (sbcReturn.ContainsKey(strKeyDest)) continue;

				double dblDays = DateTime.UtcNow.Subtract(ParseNetworkTime(strArgs[6])).TotalDays;
				
				acc = new RMSAccess();
				acc.strSource = strSourceRMS;
				acc.strDestination = strKeyDest;

				if (dblDays < intRMSExpirationDays)
				{
					acc.blnHaveChannels = true;
				}

				sbcReturn.Add(strKeyDest, acc);
			}

			Dictionary<string, clsRMSRelayVersion> lst = LoadOldProgramVersions(strSourceRMS, "", strServiceCodes);

			foreach (KeyValuePair<string, clsRMSRelayVersion> kvp2 in lst)
			{
				strKeyDest = kvp2.Key;

                if (strKeyDest == strSourceRMS)
                    continue;

                clsRMSRelayVersion rmsVersion = kvp2.Value;

                if (!MatchServiceCodes(rmsVersion.m_strServiceCodes, serviceCodes))
                    continue;

                bool blnGood = true;

                double dblDays = DateTime.UtcNow.Subtract(rmsVersion.m_dttLastTime).TotalDays;

				// A record whose first option character is 'C', or which is older than the
				// expiration limit, does not count as a running relay.
				if (rmsVersion.m_strOptions[0] == 'C' || dblDays > intRMSExpirationDays)
				{
					blnGood = false;
				}

				if (sbcReturn.ContainsKey(strKeyDest))
				{
					acc = sbcReturn[strKeyDest];

					if (blnGood)
					{
						acc.blnRMSRelayRunning = true;
					}

					// For stations already listed from the channel data, option character 1 sets
					// the hybrid and manual flags. 'A' means hybrid with automatic forwarding, and
					// 'M' means hybrid with manual forwarding.
					if (rmsVersion.m_strOptions[1] == 'A')
					{
						acc.blnIsHybridStation = true;
						acc.blnManualForwarding = false;
					}
					else if (rmsVersion.m_strOptions[1] == 'M')
					{
						acc.blnIsHybridStation = true;
						acc.blnManualForwarding = true;
                    }
				}
				else
				{
					acc = new RMSAccess();
					acc.strSource = strSourceRMS;
					acc.strDestination = strKeyDest;
					acc.blnRMSRelayRunning = blnGood;
					// Stations known only from version records are hybrid when option character 0
					// is 'H'. They keep blnHaveChannels false.
					acc.blnIsHybridStation = rmsVersion.m_strOptions[0] == 'H';

					sbcReturn.Add(strKeyDest, acc);
				}
			}

			return sbcReturn;
		}

        /// <summary>
        /// True when any space-separated token of strServiceCodes exactly equals one of the
        /// requested codes. For example, "A B" matches ["B"], but "AB" does not match ["A"].
        /// </summary>
        bool MatchServiceCodes(string strServiceCodes, string[] lstServiceCodes)
        {
            string[] serviceCodes = strServiceCodes.Split(' ');

            foreach (string strServiceCode in serviceCodes)
            {
                if (lstServiceCodes.Contains(strServiceCode))
                {
                    return true;
                }
            }

            return false;
        }
    }
}
