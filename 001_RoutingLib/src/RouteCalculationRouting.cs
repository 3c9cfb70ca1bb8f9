/*
 * Chooses forwarding hops for radio mail. At construction the default tuning values are copied
 * into shared m_ settings. Station lists are published as a replaceable snapshot for lookups by
 * service code. Gateway hops are scored by scanning each frequency's 24 hourly predictions for the
 * first usable hour. BestRMStoCMS and BestCMSExitHop try every gateway target of a station and
 * keep whichever BestRMStoCMShop result CompareHops prefers. UseConnectedRMS weighs the preferred
 * ComputeRoute result against a route through an already connected station, and CanReachRMS asks
 * BestFirstHop for any first hop. Delays are in minutes, with dblInfCost marking an unreachable
 * hop.
 */
using MD5lib;
using RMSDatabaseLib;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using WinlinkInterop;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        private readonly object lockHistory = new object();
        /// <summary>
        /// Uses the default, case-sensitive comparer, unlike the station dictionaries below, which
        /// ignore letter case in their keys.
        /// </summary>
        private Dictionary<string, ChannelStats> dicHistory = new Dictionary<string, ChannelStats>();
        private Dictionary<string, StationHealthEvaluation> dicStationHealthEvaluation = new Dictionary<string, StationHealthEvaluation>(StringComparer.OrdinalIgnoreCase);
        private Dictionary<string, StationHealthState> dicLastAnnouncedStationHealth = new Dictionary<string, StationHealthState>(StringComparer.OrdinalIgnoreCase);
        private Dictionary<string, bool> dicStationReceiveHold = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
        private Dictionary<string, BandFailureState> dicBandFailureState = new Dictionary<string, BandFailureState>(StringComparer.OrdinalIgnoreCase);
        private readonly object lockBandFailureState = new object();

        /// <summary>
        /// Starting values only: the constructor copies most of these into their m_ counterparts,
        /// and the routing code reads those copies; dblCallOverhead and intDefMinPathQuality are
        /// read directly.
        /// </summary>
        private double dblSFI = 120;
        private double dblSFIproportion = 0.95;
        private int intRFpower = 50;
        private int intRequiredSNR = 35;
        private double dblMultipathTolerance = 0.5;
        private double dblMultipathDelay = 0.1;
        private string strDataDirectory = @"C:\RMS Relay\Data\";
        private string strITSHFBCDirectory = @"C:\itshfbc\";
        private string strMARSServiceCode = "";
        private string strCFARSServiceCode = "CFARS2012";
        private string strSHARESServiceCode = "";
        private string strSHARESBackboneServiceCode = "";
        private string strMasterRMS = "MASTER";
        private string strHybridRMS = "HYBRID";
        private string strCmsRMS = "CMS";
        private string strForceCMS = "";
        private string strLastCMS = "";
        private string strForceRmsRouting = "";
        /// <summary>
        /// Copied to m_intMaxDelayHours, the number of hours BestRMStoCMShop scans ahead; with 23
        /// it tries wait offsets 0 through 22.
        /// </summary>
        private int intMaxDelayHours = 23;
        /// <summary>
        /// Minimum path quality for a gateway hop with no entry in m_dicMinReqPath; BestRMStoCMShop
        /// still raises it to m_intMinAutoPathQuality, so with these defaults the effective floor
        /// is 15.
        /// </summary>
        private int intDefMinPathQuality = 10;
        private int intDefMinPathReliability = 10;
        private int intLimitMinPathQuality = 10;
        private int intLimitMaxPathQuality = 90;
        private int intLimitMaxPathReliability = 90;
        /// <summary>
        /// Twenty-four characters, one per hour of the day, all alike; copied to
        /// m_strRadioForwardingHours.
        /// </summary>
        private string strDefRadioForwardingHours = "111111111111111111111111";
        private bool blnAutomaticPathAdjustment = true;
        private int intMinAutoPathQuality = 15;
        private int intMaxHops = 12;
        private double dblMaxTransitHours = 48;
        /// <summary>
        /// Per-hop forwarding delays in minutes: 8 for automatic, 1440 (a full day) for manual and
        /// 0.5 for co-located stations; BestRMStoCMShop adds either the automatic or the manual one
        /// to each radio hop.
        /// </summary>
        private double dblHopDelayAuto = 8;
        private double dblHopDelayManual = 1440;
        private double dblHopDelayCoLocated = 0.5;
        private double dblHopDelayPreviousPath = 720;
        /// <summary>
        /// Added unchanged to every radio hop in BestRMStoCMShop and stored as that hop's
        /// connection overhead.
        /// </summary>
        private double dblCallOverhead = 0.8;
        /// <summary>
        /// Copied to m_dblAltPathDelay, the penalty UseConnectedRMS adds to a route through an
        /// already connected station.
        /// </summary>
        private double dblAltPathDelay = 1.5;
        private double dblVaraSpeedFactor = 1.2;
        /// <summary>
        /// Bounds on the mode a frequency may use. The public entry points pull m_intMinPactorMode
        /// down to m_intMaxPactorMode if the two cross, and BestRMStoCMShop drops modes below the
        /// minimum and clamps modes above the maximum.
        /// </summary>
        private int intMinPactorMode = 2;
        private int intMaxPactorMode = 4;

        private double[] dblPactorSpeed = new double[] { 0, 100, 400, 2800, 5200 };
        private double m_dblSunSpotNumber = 20;
        private SortedDictionary<string, SortedDictionary<double, ChannelDescriptor>> m_dicRMSChannels = new SortedDictionary<string, SortedDictionary<double, ChannelDescriptor>>();
        private int intMaxMPS = 4;
        private int intRMSExpirationDays = 5;
        private string strBad = "";
        private string strStrange = "";
        private string strLastPhsValue = "";
        private string strWebServiceKey = "";
        private IntPtr pDll = IntPtr.Zero;

        /// <summary>
        /// Leaves every collection empty and the station cache holding no stations, so lookups
        /// return nothing until m_dicRMS is filled and PublishRMSListCache runs.
        /// </summary>
        public RouteCalculation()
        {
            m_blnMakingPropagationFiles = false;
            m_blnMakingPropagationMatrix = false;
            m_blnUseLocalDatabase = false;
            m_intMaxCallHistoryBias = 5;
            m_intPropagationSleep = intPropagationSleep;
            m_dblSFI = dblSFI;
            m_dblSFIproportion = dblSFIproportion;
            m_intRFpower = intRFpower;
            m_intRequiredSNR = intRequiredSNR;
            m_dblMultipathTolerance = dblMultipathTolerance;
            m_dblMultipathDelay = dblMultipathDelay;
            m_strDataDirectory = strDataDirectory;
            m_strLogsDirectory = "";
            m_strITSHFBCDirectory = strITSHFBCDirectory;
            m_intMaxDelayHours = intMaxDelayHours;
            m_intMinAutoPathQuality = intMinAutoPathQuality;
            m_intMinAutoPathReliability = intMinAutoPathReliability;
            m_intMaxHops = intMaxHops;
            m_dblMaxTransitHours = dblMaxTransitHours;
            m_blnAutomaticPathAdjustment = blnAutomaticPathAdjustment;
            m_blnUseSupplementalMPS = blnUseSupplementalMPS;
            m_dblHopDelayAuto = dblHopDelayAuto;
            m_dblHopDelayManual = dblHopDelayManual;
            m_dblHopDelayCoLocated = dblHopDelayCoLocated;
            m_dblHopDelayExtra = dblHopDelayExtra;
            m_dblHopDelayPreviousPath = dblHopDelayPreviousPath;
            m_dblAltPathDelay = dblAltPathDelay;
            m_dblVaraSpeedFactor = dblVaraSpeedFactor;
            m_intMinPactorMode = intMinPactorMode;
            m_intMaxPactorMode = intMaxPactorMode;
            m_intMaxMPS = intMaxMPS;
            m_strRadioForwardingHours = strDefRadioForwardingHours;
            m_strCoLocatedRMS = "";
            m_dicPropagation = new Dictionary<string, string>();
            m_dicRMStoCMS = new Dictionary<string, string>();
            m_dicCMSTargetsBySource = new Dictionary<string, List<string>>();
            m_dicRMS = new Dictionary<string, string>();
            m_dicChannelRMSByServiceCode = new Dictionary<string, List<string>>();
            // The cache starts out holding the same, still empty, service-code dictionary instance
            // until PublishRMSListCache replaces it.
            m_objRMSListCache = new RMSListCache(new List<string>(), m_dicChannelRMSByServiceCode);
            m_dicGridSquares = new Dictionary<string, string>();
            m_dicRoutingParam = new Dictionary<string, RoutingParamClass>();
            m_MPSlock = new object();
            // Read once here; a later change of the current culture is not seen by code that uses
            // m_strDecimalSeparator.
            m_strDecimalSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
            m_objWL2KInterop = new WinlinkInterop.WinlinkInterop("RoutingLib");
        }
        /// <summary>
        /// Writes the exception message and whether the runtime is terminating to the console; the
        /// exception is not handled any further.
        /// </summary>
        private static void ExceptionHandler(object sender, UnhandledExceptionEventArgs args)
        {
            Exception e = (Exception)args.ExceptionObject;
            Console.WriteLine("MyHandler caught : " + e.Message);
            Console.WriteLine("Runtime terminating: {0}", args.IsTerminating);
        }

        /// <summary>
        /// Only stores the database object; no connection is made and nothing is checked here.
        /// </summary>
        public void SetLocalSQLdatabase(RMSDatabaseLib.RMSDatabaseLib objSQLdatabase)
        {
            m_objSQLdatabase = objSQLdatabase;
        }

        public void SetApiServer(string strServer)
        {
        }

        public void SetUseLocalDatabase(bool blnUseLocal)
        {
            m_blnUseLocalDatabase = blnUseLocal;
        }

        public void SetSHARESServiceCode(string strCode)
        {
            strSHARESServiceCode = strCode;
        }
        public void SetSHARESServiceCode2(string strCode)
        {
            strSHARESBackboneServiceCode = strCode;
        }
        public void SetMARSServiceCode(string strCode)
        {
            strMARSServiceCode = strCode;
        }

        /// <summary>
        /// Builds a new station snapshot. Every key of m_dicRMS goes into a sorted list, and each
        /// service code keeps only those stations from m_dicChannelRMSByServiceCode that appear in
        /// that list. For example, keys {B, A} and service X listing [A, C] give [A, B] and X →
        /// [A]. A code whose stations are all unknown is dropped rather than kept empty.
        /// </summary>
        private void PublishRMSListCache()
        {
            List<string> allRMS = new List<string>();
            foreach (string s in m_dicRMS.Keys)
            {
                allRMS.Add(s);
            }
            // Sorting is required before the BinarySearch below, which uses the same default
            // string comparer; without it, known stations could be missed.
            allRMS.Sort();
            Dictionary<string, List<string>> dicRMSByServiceCode = new Dictionary<string, List<string>>();
            foreach (KeyValuePair<string, List<string>> kvp in m_dicChannelRMSByServiceCode)
            {
                List<string> lstThisService = new List<string>();
                foreach (string strRMS in kvp.Value)
                {
                    if (allRMS.BinarySearch(strRMS) >= 0)
                    {
                        // A station listed twice under one code is kept twice, because only
                        // membership in allRMS is checked.
                        lstThisService.Add(strRMS);
                    }
                }
                if (lstThisService.Count > 0)
                {
                    dicRMSByServiceCode.Add(kvp.Key, lstThisService);
                }
            }
            // The new lists go in through a single reference assignment, so GetRMSList, which
            // reads m_objRMSListCache once, always sees a matching pair of all-stations list and
            // service map.
            m_objRMSListCache = new RMSListCache(allRMS, dicRMSByServiceCode);
        }

        /// <summary>
        /// Empty or whitespace codes return every known station. Otherwise the codes are split on
        /// spaces, and the stations of each known code are merged without duplicates and sorted.
        /// Example: "X Y" with X → [A, B] and Y → [B, C] gives [A, B, C]. Unknown codes add
        /// nothing, so a string of only unknown codes gives an empty list.
        /// </summary>
        public List<string> GetRMSList(string strServiceCodes = "")
        {
            RMSListCache cache = m_objRMSListCache;
            List<string> lstAll = cache.lstAllRMS;
            if (String.IsNullOrWhiteSpace(strServiceCodes))
            {
                // A copy, so callers cannot change the shared snapshot.
                return new List<string>(lstAll);
            }
            Dictionary<string, List<string>> dicByServiceCode = cache.dicRMSByServiceCode;
            HashSet<string> hsFound = new HashSet<string>();
            string[] strCodes = strServiceCodes.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string strCode in strCodes)
            {
                if (dicByServiceCode.TryGetValue(strCode, out List<string> lstThisService))
                {
                    foreach (string strRMS in lstThisService)
                    {
                        hsFound.Add(strRMS);
                    }
                }
            }
            List<string> lstFound = new List<string>(hsFound);
            lstFound.Sort();
            return lstFound;
        }

        /// <summary>
        /// Returns the destination half of every "source/destination" key in m_dicRMStoCMS, sorted.
        /// With a ham service code, entries whose source is a valid SHARES callsign are left out;
        /// with a SHARES code, entries whose source is a valid ham callsign are left out; an empty
        /// code keeps all. Destinations are not merged, so a gateway reachable from two sources
        /// appears twice.
        /// </summary>
        public List<string> GetRMStoCMSList(string strServiceCodes = "")
        {
            List<string> lstCMS = new List<string>();

            bool blnIsHamService = false;
            bool blnIsSHARESService = false;
            if (strServiceCodes != "")
            {
                blnIsHamService = m_objWL2KInterop.IsHamServiceCode(strServiceCodes);
                blnIsSHARESService = m_objWL2KInterop.IsSHARESServiceCode(strServiceCodes);
            }

            foreach (KeyValuePair<string, string> kvp in m_dicRMStoCMS)
            {
                string[] strLocs = kvp.Key.Split(new[] { '/' });
                // Keys without exactly one '/' are skipped.
                if (strLocs.Count() == 2)
                {
                    bool blnInService = true;   // assume it is in the desired service
                    if (blnIsHamService && m_objWL2KInterop.IsValidSHARESCallsign(strLocs[0]))
                    {
                        blnInService = false;
                    }
                    else if (blnIsSHARESService && m_objWL2KInterop.IsValidHamCallsign(strLocs[0]))
                    {
                        blnInService = false;
                    }
                    if (blnInService)
                    {
                        lstCMS.Add(strLocs[1]);
                    }
                }
            }
            lstCMS.Sort();
            return lstCMS;
        }

        // Read the global Channels.txt and return a dictionary of grid squares
        public Dictionary<string, string> GetChannelGridSquares()
        {
            // Returns null both when the file is absent, which is not logged, and when reading
            // fails, which is logged through MatrixLog; callers must handle null as well as an
            // empty dictionary. The path is a plain concatenation, so m_strDataDirectory must end
            // with a separator, as the default does.
            string strCallsign;
            string strGridSquare;
            Dictionary<string, string> dicGrid = new Dictionary<string, string>();
            string strPath = m_strDataDirectory + "Channels.txt";
            string[] strLines;

            try
            {
                if (!System.IO.File.Exists(strPath))
                {
                    return null;
                }
                strLines = System.IO.File.ReadAllLines(strPath);
            }
            catch
            {
                MatrixLog("Unable to open " + strPath);
                return null;
            }

            // Both lists are reset to empty whenever the file was read, even though this method
            // adds nothing to them.
            m_lstRMStoCMS = new List<string>();
            m_lstChans = new List<string>();
            foreach (string strLine in strLines)
            {
                string[] strParts = strLine.Split(new[] { '|' });
                // Only lines with at least six '|' fields count. Field 0 is the callsign and field
                // 1 its grid square, so a line call|grid|a|b|c|d maps call to grid. The first line
                // seen for a callsign wins.
                if (strParts.Count() >= 6)
                {
                    strCallsign = strParts[0];
                    strGridSquare = strParts[1];
                    if (!dicGrid.ContainsKey(strCallsign))
                    {
                        dicGrid.Add(strCallsign, strGridSquare);
                    }
                }
            }
            return dicGrid;
        }

        // Return the BEST hop to a CMS from a specified RMS
        public RouteHop BestRMStoCMS(string strSource, int intHourOfDay = -1, List<string> lstSelectedRMS = null, List<BlockClass> lstPreviousPath = null, List<BlockClass> lstExcludeRMS = null, List<BlockClass> lstBusyFreq = null, int intMaxStartDelay = -1)
        {
            // While the propagation matrix is being rebuilt, this returns a hop built only from
            // the source without evaluating any gateway.
            if (m_blnMakingPropagationMatrix)
            {
                // Don't attempt to open any of the databases while the background thread is updating our view of the world
                return new RouteHop(strSource);
            }

            // No look-ahead minutes, so BestRMStoCMShop uses only the current minute to decide
            // whether the call slips into the next hour and how much of the hour has passed.
            const double dblMinutesOffset = 0;

            if (intHourOfDay < 0)
            {
                // Use current hour
                DateTime dt= DateTime.UtcNow;
                dt = dt.AddMinutes(2);  // account for round-trip info
                // Example: at 13:59 UTC the two added minutes give hour 14.
                intHourOfDay = dt.Hour;
            }

            // This changes the shared setting, not just this call: a minimum above the maximum is
            // pulled down so that some mode remains allowed.
            if (m_intMinPactorMode > m_intMaxPactorMode)
            {
                m_intMinPactorMode = m_intMaxPactorMode;
            }

            RouteHop objBest = new RouteHop(strSource);
            // Only keys whose source part equals strSource and whose destination differs are
            // tried, optionally limited to lstSelectedRMS; a null or empty selection allows every
            // target. Each one is scored as a first hop, so exclusions, busy bands and band holds
            // apply.
            foreach (KeyValuePair<string, string> kvp in m_dicRMStoCMS)
            {
                string[] strLocs = kvp.Key.Split(new[] { '/' });
                if (strLocs.Count() == 2)
                {
                    string strSrc = strLocs[0];
                    string strDest = strLocs[1];
                    if (strSrc == strSource && strDest != strSource)
                    {
                        if (lstSelectedRMS == null || lstSelectedRMS.Count == 0 || lstSelectedRMS.Contains(strDest))
                        {
                            // A 1000 Byte message is a typical background amount
                            RouteHop objB = BestRMStoCMShop(strSource, strDest, 1000, intHourOfDay, dblMinutesOffset, m_intMinPactorMode, true, lstPreviousPath, lstExcludeRMS, lstBusyFreq, intMaxStartDelay);
                            // The winner is copied into a new RouteHop, so objBest never shares
                            // the candidate object.
                            if (CompareHops(objB, objBest))
                            {
                                objBest = new RouteHop(objB);
                            }
                        }
                    }
                }
            }
            // Only a hop usable right now is returned. Any start delay (a propagation wait, busy
            // band or hold) clears the destination. So does mode 0, which marks that no radio hop
            // was found and is also what a co-located hop carries.
            if (objBest.m_dblStartDelay > 0 || objBest.m_intPactorMode == 0)
            {
                objBest.m_strDest = "";     // couldn't do it without a propagation delay
            }
            // Diagnostics are filled only for a hop that passed that check and has a finite delay.
            if (objBest.m_strDest != "" && objBest.m_dblDelay < dblInfCost)
            {
                PopulateReturnedHopDiagnostics(objBest);
            }
            return objBest;
        }

        // Return the BEST hop from the source RMS to any CMS
        private RouteHop BestCMSExitHop(string strSource, double dblMinutesOffset, int intMessageSize, int intHourOfDay, List<string> lstSelectedRMS, List<BlockClass> lstPreviousPath, List<BlockClass> lstExcludeFirstHops, List<BlockClass> lstBusyFreq, bool blnFirstRouteHop)
        {
            // Uses the precomputed target list for strSource in m_dicCMSTargetsBySource; a source
            // with no list gets the starting hop unchanged. Exclusions and busy bands apply only
            // when blnFirstRouteHop is true; on later hops both are passed as null.
            RouteHop objBest = new RouteHop(strSource);
            if (!m_dicCMSTargetsBySource.TryGetValue(strSource, out List<string> lstCMSTargets))
            {
                return objBest;
            }

            foreach (string strDest in lstCMSTargets)
            {
                if (lstSelectedRMS == null || lstSelectedRMS.Count == 0 || lstSelectedRMS.Contains(strDest))
                {
                    List<BlockClass> lstExcludeHere = blnFirstRouteHop ? lstExcludeFirstHops : null;
                    List<BlockClass> lstBusyHere = blnFirstRouteHop ? lstBusyFreq : null;
                    RouteHop objB = BestRMStoCMShop(strSource, strDest, intMessageSize, intHourOfDay, dblMinutesOffset, m_intMinPactorMode, blnFirstRouteHop, lstPreviousPath, lstExcludeHere, lstBusyHere);
                    if (CompareHops(objB, objBest))
                    {
                        objBest = new RouteHop(objB);
                    }
                }
            }

            return objBest;
        }

        // Return the best path between two RMS stations that would be valid RMS-to-CMS hops
        private RouteHop BestRMStoCMShop(string strSource, string strDest, int intMessageSize, int intBaseHourOfDay, double dblMinutesOffset, int intMinPactorMode, bool blnFirstHop, List<BlockClass> lstPreviousPath = null, List<BlockClass> lstExcludeFirstHops = null, List<BlockClass> lstBusyFreq = null, int intMaxStartDelay = -1)
        {
            // objBest collects the winner. objB is one scratch candidate reused for every
            // frequency and hour, which is why winners are copied field by field below.
            RouteHop objBest = new RouteHop("");
            RouteHop objB = new RouteHop("");
            // A co-located pair returns at once with fixed values and needs no m_dicRMStoCMS
            // entry. With the default 0.5, delay and route cost are 0.5, transmission is 0.1 and
            // co-located transfer is 0.4, with no radio hops, mode 0 and the frequency set to 1.
            if (IsCoLocatedRMS(strSource, strDest))
            {
                // Fast transfer between RMS stations on the same PC or internet, not via RF
                objB.m_strSource = strSource;
                objB.m_strDest = strDest;
                objB.m_dblDelay = this.m_dblHopDelayCoLocated;
                objB.m_dblRouteCost = objB.m_dblDelay;
                objB.m_dblTransmissionDelay = 0.1;
                objB.m_dblStartDelay = 0;
                objB.m_dblCoLocatedTransferDelay = Math.Max(0, objB.m_dblDelay - objB.m_dblTransmissionDelay);
                objB.m_dblFreq = 1;
                objB.m_intPathQuality = intSevereHistoryRisk;
                objB.m_intPathReliability = intSevereHistoryRisk;
                objB.m_intReliabilityRisk = 0;
                objB.m_intRadioHopCount = 0;
                objB.m_intPactorMode = 0;
                return objB;
            }

            // The default hour looks five minutes ahead, where BestRMStoCMS uses two.
            if (intBaseHourOfDay < 0)
            {
                DateTime dt = DateTime.UtcNow;
                dt = dt.AddMinutes(5);  // account for round-trip info
                intBaseHourOfDay = dt.Hour;
            }

            objBest.m_strSource = strSource;
            objBest.m_strDest = strDest;
            objBest.m_dblFreq = 0;
            objBest.m_dblStartDelay = 0;
            // Mode 0 and delay dblInfCost remain in the result when no candidate is accepted,
            // which is how callers detect that no hop was found.
            objBest.m_dblDelay = dblInfCost;
            objBest.m_dblRouteCost = dblInfCost;
            objBest.m_intReliabilityRisk = Int32.MaxValue;
            objBest.m_intRadioHopCount = Int32.MaxValue;
            objBest.m_dblTransmissionDelay = dblInfCost;
            objBest.m_intPactorMode = 0;    // indicate no valid hop was found

            DateTime dtNow = DateTime.UtcNow;
            // The offset in minutes is added to the current minute, and whole hours carry into the
            // hour. Example: minute 50 plus an offset of 25 gives 75, so the hour advances by one
            // and intMinutesOfHour is 15.
            double dblMinutes = (dtNow.Minute + dblMinutesOffset);
            int intHourOfDay = AddHour(intBaseHourOfDay, (int)(dblMinutes / 60));   // see if our call would now land in an adjacent hour
            int intMinutesOfHour = ((int)dblMinutes) % 60;
            // The delay attached to strDest in the exclude list; it becomes the floor of every
            // frequency's start delay below.
            double dblBlockDelay = CheckExcludeItem(strDest, lstExcludeFirstHops);
            string strKey = strSource + "/" + strDest;
            if (!m_dicRMStoCMS.ContainsKey(strKey))
            {
                return objBest;
            }
            // Format, as parsed below: frequencies are separated by '@', each written as
            // "kHz#mode=h0|h1|…|h23", and each hourly field is "quality;reliability". Example:
            // "14105#3=…" is 14.105 MHz in mode 3.
            string strInfo = m_dicRMStoCMS[strKey];

            // see if this hop has a minimum path quality
            int intMinimumPathQuality;
            // A per-hop minimum from m_dicMinReqPath overrides the default, but either one is
            // raised below to at least m_intMinAutoPathQuality.
            if (m_dicMinReqPath.ContainsKey(strKey))
            {
                PathQualityClass objQ = m_dicMinReqPath[strKey];
                intMinimumPathQuality = objQ.m_intMinPathQuality;
                objQ = null;
            }
            else
            {
                intMinimumPathQuality = intDefMinPathQuality;
            }
            // Checked before any frequency work; a destination that refuses gateway forwarding
            // yields the not-found hop.
            if (NoCMSForwarding(strDest))
            {
                return objBest;
            }

            if (intMinimumPathQuality < m_intMinAutoPathQuality)
            {
                intMinimumPathQuality = m_intMinAutoPathQuality;
            }
            // intBias shifts the predicted quality through HistoryAdjustedPathQuality and feeds
            // the reliability risk. A dblHistoryDelay of dblInfCost rejects the destination
            // outright, while any positive value only sets the flag passed to HopReliabilityRisk.
            int intBias = ConnectionBias(strSource, strDest, true);
            double dblHistoryDelay = PreviousRMSDelay(strDest, lstPreviousPath);
            if (dblHistoryDelay >= dblInfCost)
            {
                return objBest;
            }

            // The station's protocol mask; a frequency is tried only if the protocol bit of its
            // mode is set in this mask.
            int intProto = GetRMSProtocols(strSource);
            string[] strPerFreqs = strInfo.Split(new[] { '@' });
            int intFrequencies = strPerFreqs.Length;
            int intCurrentPactorMode = 0;
            for (int intPerFreq = 0; intPerFreq < intFrequencies; intPerFreq++)
            {
                // Each frequency starts from the exclude delay, which busy bands and band holds
                // can only raise.
                double dblMaxDelay = dblBlockDelay;
                string[] strFreqParams = strPerFreqs[intPerFreq].Split(new[] { '=' });
                string[] strFreqAndPactor = strFreqParams[0].Split(new[] { '#' });
                // Entries lacking '=' or '#' are skipped; a non-numeric mode makes Convert.ToInt32
                // throw, and that exception is not caught here.
                if (strFreqParams.Length >= 2 && strFreqAndPactor.Length >= 2)
                {
                    double dblFreqMHz = ConvertStringToDouble(strFreqAndPactor[0]) / 1000;
                    intCurrentPactorMode = System.Convert.ToInt32(strFreqAndPactor[1]);
                    if ((PactorLevelToProtocol(intCurrentPactorMode) & intProto) != 0)
                    {
                        // Mode 9 skips the minimum and maximum checks and the per-frequency cap;
                        // FreqAllowMode is its only gate.
                        if (intCurrentPactorMode == 9)
                        {
                            // VARA FM is Pactor mode 9
                            if (!FreqAllowMode(strSource, dblFreqMHz, 9))
                            {
                                continue;   // RMS doesn't allow for VARA-FM mode on this frequency, skip it
                            }
                        }
                        else
                        {
                            // Other modes below the minimum are dropped, modes above the maximum
                            // are clamped, and the result is then capped by the frequency's own
                            // limit. Example: listed mode 4, maximum 3 and FreqPactorMode 2 give
                            // mode 2.
                            if (intCurrentPactorMode < intMinPactorMode)
                            {
                                continue;
                            }
                            if (intCurrentPactorMode > m_intMaxPactorMode)
                            {
                                intCurrentPactorMode = m_intMaxPactorMode;
                            }
                            int intFreqPactorMode = FreqPactorMode(strSource, dblFreqMHz);
                            if (intCurrentPactorMode > intFreqPactorMode)
                            {
                                intCurrentPactorMode = intFreqPactorMode;
                            }
                        }

                        // See if this hop would exit through a blocked band
                        if (lstBusyFreq != null)
                        {
                            // A busy entry within 2 MHz of this frequency raises the floor to that
                            // entry's delay, and only the first matching entry is used. Example: a
                            // busy entry at 14.1 covers 12.1 to 16.1, so 14.105 matches.
                            foreach (BlockClass obj in lstBusyFreq)
                            {
                                double dblBusyFreq = ConvertStringToDouble(obj.m_strItem);
                                if (dblFreqMHz >= (dblBusyFreq - 2) && dblFreqMHz <= (dblBusyFreq + 2))
                                {
                                    if (obj.m_dblDelay > dblMaxDelay)
                                    {
                                        dblMaxDelay = obj.m_dblDelay;
                                    }
                                    break;
                                }
                            }
                        }
                        // See if this first hop's band/RMS combination is in a local failure hold.
                        if (blnFirstHop)
                        {
                            // Band holds count only on the first hop.
                            double dblBandHoldDelay = this.BandHoldDelayMinutes(strSource, strDest, dblFreqMHz);
                            if (dblBandHoldDelay > dblMaxDelay)
                            {
                                dblMaxDelay = dblBandHoldDelay;
                            }
                        }
                        // An infinite busy, exclude or hold delay makes this frequency unusable.
                        if (dblMaxDelay >= dblInfCost)
                        {
                            continue;
                        }

                        string[] strFreqTimes = strFreqParams[1].Split(new[] { '|' });
                        // A frequency with fewer than 24 hourly fields is skipped.
                        if (strFreqTimes.Length >= 24)
                        {
                            double dblPropagationDelay = 0;
                            // Hours are tried in order, starting with the current one. Hours where
                            // ForwardingAllowed is false are passed over, and the index from
                            // AddHour selects that hour's field.
                            for (int intWait = 0; intWait < m_intMaxDelayHours; intWait++)
                            {
                                int intThisHour = AddHour(intHourOfDay, intWait);
                                if (!ForwardingAllowed(strSource, intThisHour))
                                {
                                    continue;
                                }
                                strFreqParams = strFreqTimes[intThisHour].Split(new[] { ';' });
                                int intThisPathQuality = System.Convert.ToInt32(strFreqParams[0]);
                                int intThisPathReliability = System.Convert.ToInt32(strFreqParams[1]);
                                // The history-adjusted quality decides eligibility, while the raw
                                // quality drives the transmission delay and is the value stored.
                                int intAdjustedPathQuality = HistoryAdjustedPathQuality(intThisPathQuality, intBias);
                                if (intAdjustedPathQuality >= intMinimumPathQuality)
                                {
                                    // The wait is in minutes: zero for the current hour, otherwise
                                    // the time until the later hour starts. Example: at minute 20,
                                    // waiting two hours gives 120 − 20 = 100.
                                    double dblPropagationWait = 60 * intWait;
                                    if (intWait > 0)
                                    {
                                        dblPropagationWait = dblPropagationWait - intMinutesOfHour;
                                    }
                                    dblPropagationDelay = dblPropagationWait;

                                    double dblHoldDelay = 0;
                                    // If a busy, exclude or hold delay outlasts the propagation
                                    // wait, the hop starts when that delay ends and the excess is
                                    // recorded as hold wait. Example: a wait of 40 with a floor of
                                    // 90 gives start 90 and hold 50.
                                    if (dblMaxDelay > dblPropagationDelay)
                                    {
                                        dblHoldDelay = dblMaxDelay - dblPropagationDelay;
                                        dblPropagationDelay = dblMaxDelay;
                                    }

                                    // Total = start + call overhead + automatic or manual hop
                                    // delay + operator time + transmission. Example: start 0,
                                    // overhead 0.8, automatic 8, operator 0 and transmission 2
                                    // give 10.8. The manual 1440 applies only to later hops from a
                                    // source that cannot auto-forward to a gateway.
                                    double dblBestDelay = dblPropagationDelay + dblCallOverhead;
                                    if (blnFirstHop || CanAutoForwardToCMS(strSource))
                                    {
                                        dblBestDelay += this.m_dblHopDelayAuto;
                                        objB.m_dblAutomaticForwardingDelay = this.m_dblHopDelayAuto;
                                        objB.m_dblManualForwardingDelay = 0;
                                    }
                                    else
                                    {
                                        dblBestDelay += this.m_dblHopDelayManual;
                                        objB.m_dblAutomaticForwardingDelay = 0;
                                        objB.m_dblManualForwardingDelay = this.m_dblHopDelayManual;
                                    }
                                    double dblAddDelay = RMSHopElapsedDelay(strSource);  // this is an estimate of elapsed operator time spent.
                                    dblBestDelay += dblAddDelay;
                                    double dblTransmissionDelay = TransmissionDelay(intMessageSize, intCurrentPactorMode, intThisPathQuality);
                                    dblBestDelay += dblTransmissionDelay;
                                    // The route cost keeps the uncapped sum, while the delay is
                                    // capped at dblInfCost.
                                    double dblRouteCost = dblBestDelay;
                                    if (dblBestDelay > dblInfCost)
                                    {
                                        dblBestDelay = dblInfCost;
                                    }
                                    objB.m_dblDelay = dblBestDelay;
                                    objB.m_dblRouteCost = dblRouteCost;
                                    objB.m_dblTransmissionDelay = dblTransmissionDelay;
                                    objB.m_dblStartDelay = dblPropagationDelay;
                                    objB.m_dblPropagationWait = dblPropagationWait;
                                    objB.m_dblHoldWait = dblHoldDelay;
                                    objB.m_dblConnectionOverhead = dblCallOverhead;
                                    objB.m_dblAdditionalForwardingDelay = dblAddDelay;
                                    objB.m_dblFreq = dblFreqMHz;
                                    objB.m_intPathQuality = intThisPathQuality;
                                    objB.m_intPathReliability = intThisPathReliability;
                                    objB.m_intHistoryBias = intBias;
                                    objB.m_intAdjustedPathQuality = intAdjustedPathQuality;
                                    objB.m_intReliabilityRisk = HopReliabilityRisk(intBias, intThisPathQuality, dblHistoryDelay > 0);
                                    objB.m_intRadioHopCount = 1;
                                    objB.m_intPactorMode = intCurrentPactorMode;
                                    // Fields are copied one by one because objB is overwritten on
                                    // the next try; a field added to RouteHop must also be copied
                                    // here, or it will not carry through.
                                    if (CompareHops(objB, objBest))
                                    {
                                        objBest.m_dblDelay = objB.m_dblDelay;
                                        objBest.m_dblRouteCost = objB.m_dblRouteCost;
                                        objBest.m_dblTransmissionDelay = objB.m_dblTransmissionDelay;
                                        objBest.m_dblStartDelay = objB.m_dblStartDelay;
                                        objBest.m_dblPropagationWait = objB.m_dblPropagationWait;
                                        objBest.m_dblHoldWait = objB.m_dblHoldWait;
                                        objBest.m_dblConnectionOverhead = objB.m_dblConnectionOverhead;
                                        objBest.m_dblAutomaticForwardingDelay = objB.m_dblAutomaticForwardingDelay;
                                        objBest.m_dblManualForwardingDelay = objB.m_dblManualForwardingDelay;
                                        objBest.m_dblAdditionalForwardingDelay = objB.m_dblAdditionalForwardingDelay;
                                        objBest.m_dblCoLocatedTransferDelay = objB.m_dblCoLocatedTransferDelay;
                                        objBest.m_dblFreq = objB.m_dblFreq;
                                        objBest.m_intPathQuality = objB.m_intPathQuality;
                                        objBest.m_intPathReliability = objB.m_intPathReliability;
                                        objBest.m_intHistoryBias = objB.m_intHistoryBias;
                                        objBest.m_intAdjustedPathQuality = objB.m_intAdjustedPathQuality;
                                        objBest.m_intReliabilityRisk = objB.m_intReliabilityRisk;
                                        objBest.m_intRadioHopCount = objB.m_intRadioHopCount;
                                        objBest.m_intPactorMode = objB.m_intPactorMode;
                                    }
                                    // A raw quality of 50 or more with no hold ends this
                                    // frequency's scan, because later hours would only add wait.
                                    // While a hold is in force, later hours inside it start at the
                                    // same time, so they are still compared.
                                    if (intThisPathQuality >= 50 && dblHoldDelay == 0)
                                    {
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // The final cap keeps the returned delay at most dblInfCost.
            if (objBest.m_dblDelay > dblInfCost)
            {
                objBest.m_dblDelay = dblInfCost;
            }
            return objBest;
        }

        // Return true if strConnectedRMS is on the fastest route for this message
        public bool UseConnectedRMS(string strConnectedRMS, string strSource, string strDestination, bool blnOnlyAutoForward, out string strDecisionDetails, int intMessageSize = 500, int intHourOfDay = -1, List<BlockClass> lstPreviousPath = null, List<BlockClass> lstExcludeFirst = null)
        {
            // Every return fills strDecisionDetails, either as "Use=… Reason=…" or, for the cost
            // comparison, as key=value figures.
            strDecisionDetails = "";
            if (intHourOfDay < 0)
            {
                DateTime dt = DateTime.UtcNow;
                dt = dt.AddMinutes(5);  // account for round-trip information
                intHourOfDay = dt.Hour;
            }

            // As in BestRMStoCMS, this changes the shared minimum mode.
            if (m_intMinPactorMode > m_intMaxPactorMode)
            {
                m_intMinPactorMode = m_intMaxPactorMode;
            }

            // The cheap checks run in a fixed order before any route is computed: repeated
            // station, destination itself, radio-only endpoint, MASTER or HYBRID capability, then
            // auto-forward ability.
            if (PreviousRMSDelay(strConnectedRMS, lstPreviousPath) >= dblInfCost)
            {
                strDecisionDetails = "Use=False Reason=Connected RMS already appears twice in message path";
                return false;
            }

            // Fastest route from source to connected RMS and then to destination
            if (strConnectedRMS == strDestination)
            {
                strDecisionDetails = "Use=True Reason=Connected RMS is destination";
                return true;    // rare, but possible
            }
            if (RadioOnlyEndpoint(strConnectedRMS))
            {
                strDecisionDetails = "Use=False Reason=Connected RMS is a radio-only endpoint";
                return false;
            }
            if (strDestination == strMasterRMS)
            {
                // Every MASTER acts as a good intermediate, but avoid MASTER that can't forward
                bool blnUse = IsMasterRMS(strConnectedRMS);
                strDecisionDetails = "Use=" + blnUse.ToString() + " Reason=Connected RMS master capability";
                return blnUse;
            }
            if (strDestination == strHybridRMS)
            {
                // Every HYBRID acts as a good intermediate, but avoid HYBRID that can't forward
                bool blnUse = IsHybridRMS(strConnectedRMS);
                strDecisionDetails = "Use=" + blnUse.ToString() + " Reason=Connected RMS hybrid capability";
                return blnUse;
            }
            // When auto-forwarding is required, a station that cannot auto-forward is refused only
            // for a named destination; the generic "RMS" and CMS targets are exempt.
            if (blnOnlyAutoForward && !CanAutoForward(strConnectedRMS) && strDestination != strHybridRMS && strDestination != strMasterRMS && strDestination != "RMS" && strDestination != strCmsRMS)
            {
                strDecisionDetails = "Use=False Reason=Connected RMS cannot auto-forward";
                return false;
            }

            // First see if strConnectedRMS is on the preferred route without taking any penalty
            List<RMSnode> lstPath = ComputeRoute(strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst, null, null, -1);
            // A null route counts as zero nodes, and a route that fails CheckHotPotato is treated
            // as no route at all.
            int intNodes = (lstPath != null) ? lstPath.Count : 0;
            if (intNodes >= 2)
            {
                if (!CheckHotPotato(lstPath, strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst, null))
                {
                    intNodes = 0;   // hot potato, do not use
                }
            }
            // Index 0 is skipped, so only the later nodes of the preferred route count.
            for (int i = 1; i < intNodes; i++)
            {
                if (lstPath[i].m_strCallsign == strConnectedRMS)
                {
                    strDecisionDetails = "Use=True Reason=Connected RMS is on preferred route";
                    return true;
                }
            }

            // Preferred route does not use strConnectedRMS. Is it faster anyway?
            double dblSource2Destination;
            double dblConnectedRouteCost;
            int intPrimaryRisk;
            int intPrimaryRadioHops;
            // With no primary route, the comparison below runs against dblInfCost and
            // Int32.MaxValue.
            if (intNodes == 0)
            {
                dblSource2Destination = dblInfCost;
                dblConnectedRouteCost = dblInfCost;
                intPrimaryRisk = Int32.MaxValue;
                intPrimaryRadioHops = Int32.MaxValue;
            }
            else
            {
                dblSource2Destination = lstPath[intNodes - 1].m_dblDelay;
                dblConnectedRouteCost = lstPath[intNodes - 1].m_dblRouteCost;
                intPrimaryRisk = lstPath[intNodes - 1].m_intReliabilityRisk;
                intPrimaryRadioHops = lstPath[intNodes - 1].m_intRadioHopCount;
            }

            // Only the transmission delay of the hop to the connected station is used, not its
            // waits; if even that hop has no finite estimate, the station is refused.
            RouteHop objFirst = BestHop(strSource, strConnectedRMS, 0, intMessageSize, intHourOfDay, 0, m_intMinPactorMode, true, lstPreviousPath, lstExcludeFirst, null, m_intMinAutoPathQuality);
            if (objFirst.m_dblDelay >= dblInfCost)
            {
                strDecisionDetails = "Use=False Reason=No usable transfer estimate for established connection";
                return false;   // could not reach the connected RMS
            }
            double dblTransmissionDelay = objFirst.m_dblTransmissionDelay;

            lstPath = ComputeRoute(strConnectedRMS, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst, null, null, -1);
            intNodes = (lstPath != null) ? lstPath.Count : 0;
            if (intNodes >= 2)
            {
                if (CheckHotPotato(lstPath, strSource, strDestination, blnOnlyAutoForward, intMessageSize, intHourOfDay, lstPreviousPath, lstExcludeFirst, null))
                {
                    // This path is time we would spend before calling strConnectedRMS on the fastest path + time to connect to strConnectedRMS + an extra hop delay for strConnectedRMS + the connected route from strConnectedRMS to the target.
                    double dblConnectedPath = (lstPath[intNodes - 1].m_dblDelay + dblTransmissionDelay) + m_dblAltPathDelay;
                    int intConnectedRisk = lstPath[intNodes - 1].m_intReliabilityRisk;
                    int intConnectedRadioHops = lstPath[intNodes - 1].m_intRadioHopCount;
                    // Cost through the connected station = its route cost to the destination +
                    // first-hop transmission + m_dblAltPathDelay. Example: route cost 20,
                    // transmission 3 and the default 1.5 give 24.5.
                    double dblConnectedPathCost = (lstPath[intNodes - 1].m_dblRouteCost + dblTransmissionDelay) + m_dblAltPathDelay;
                    double dblPrimaryScore = RouteSelectionScore(dblConnectedRouteCost, intPrimaryRisk);
                    double dblConnectedScore = RouteSelectionScore(dblConnectedPathCost, intConnectedRisk);
                    // The lower RouteSelectionScore wins; equal scores fall back to lower risk,
                    // then to lower delay, so a full tie keeps the preferred route.
                    bool blnUse = (dblConnectedScore < dblPrimaryScore || (dblConnectedScore == dblPrimaryScore && intConnectedRisk < intPrimaryRisk) || (dblConnectedScore == dblPrimaryScore && intConnectedRisk == intPrimaryRisk && dblConnectedPath < dblSource2Destination));
                    strDecisionDetails = "Use=" + blnUse.ToString() + " PrimaryRisk=" + intPrimaryRisk.ToString() + " ConnectedRisk=" + intConnectedRisk.ToString() + " PrimaryFutureCalls=" + intPrimaryRadioHops.ToString() + " ConnectedFutureCalls=" + intConnectedRadioHops.ToString() + " PrimaryCost=" + FormatDouble(dblConnectedRouteCost, 0, 1, false) + " ConnectedCost=" + FormatDouble(dblConnectedPathCost, 0, 1, false) + " PrimaryScore=" + FormatDouble(dblPrimaryScore, 0, 1, false) + " ConnectedScore=" + FormatDouble(dblConnectedScore, 0, 1, false);
                    return blnUse;
                }
                else
                {
                    strDecisionDetails = "Use=False Reason=Connected route failed loop or maximum-transit check";
                }
            }
            else
            {
                strDecisionDetails = "Use=False Reason=No route from connected RMS to destination";
            }

            return false;
        }

        public bool CanReachRMS(string strSource, string strDestination, bool blnOnlyAutoForward)
        {
            // Given that strSource and strDestination are RMSs, determine if strDestination can be reached from strSource from the selected list of RMSs
            if (strSource == strDestination)
            {
                return true;    // source is targeted RMS
            }
            // Known destinations are the keys of m_dicRMS plus the MASTER and HYBRID names; any
            // other name is reported as unreachable.
            if (!m_dicRMS.ContainsKey(strDestination) && strDestination != strHybridRMS && strDestination != strMasterRMS)
            {
                return false;   // target is not a known RMS
            }

            const int intMessageSize = 200;
            double dblStartTime = -1;
            // Reachability asks BestFirstHop about a 200-byte message, with a start time of −1
            // passed by reference; any first hop with a callsign counts, whatever its delay.
            RMSnode objNode = BestFirstHop(strSource, strDestination, blnOnlyAutoForward, ref dblStartTime, intMessageSize);
            if (objNode.m_strCallsign != "")
            {
                return true;    // an RMS was reachable from strSource
            }
            return false;
        }
    }
}
