/*
 * Builds routing data for a set of RMS stations and picks the best next hop from a source station
 * toward CMS. Channel text files in the data directory are parsed into per-station lists, filtered
 * by protocol and by single-character service flags. The RMS dictionary keyed by callsign and the
 * RMS-to-CMS dictionary keyed by "source/destination" feed the public listing methods and the
 * route search. Link quality for one frequency comes from grid squares turned into coordinates,
 * then either a short-range shortcut or a JSON query sent to a native predictor, giving 24 hourly
 * SNR and reliability pairs. The constructor must run first, because it copies the defaults
 * declared here into the shared m_ state and creates the interop object.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Runtime.InteropServices;
using WinlinkInterop;
using RMSDatabaseLib;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        IntPtr pDll = IntPtr.Zero;

        int intExpirationDays = 60;

        Dictionary<string, ChannelStats> dicHistory = new Dictionary<string, ChannelStats>();

        double dblSFI = 120;                            // solar flux index
        double dblSFIproportion = 0.95;                 // solar flux index proportion
        int intRFpower = 50;
        int intRequiredSNR = 35;                        // signal to noise ratio for given modulation at given speed
        double dblMultipathTolerance = 0.5;             // max multipath power required
        double dblMultipathDelay = 0.1;                 // max multipath delay

        string strDataDirectory = "C:\\RMS Relay\\Data\\";
        string strITSHFBCDirectory = "C:\\itshfbc\\";

        string strMARSServiceCode = "MARS_SERVICE_CODE";
        string strCFARSServiceCode = "CFARS_SERVICE_CODE";
        string strSHARESServiceCode = "SHARES_SERVICE_CODE";
        string strSHARESBackboneServiceCode = "SHARES_BACKBONE_SERVICE_CODE";

        /// <summary>
        /// Two levels of sorted maps: the outer key is a string, the inner key a double, and the
        /// value a ChannelDescriptor, so iteration is ordered on both keys.
        /// </summary>
        SortedDictionary<string, SortedDictionary<double, ChannelDescriptor>> m_dicRMSChannels = new SortedDictionary<string, SortedDictionary<double, ChannelDescriptor>>();

        string strMasterRMS = "MASTER";
        string strHybridRMS = "HYBRID";
        string strCmsRMS = "CMS";
        string strForceCMS = "";
        string strLastCMS = "";
        string strForceRmsRouting = "";

        /// <summary>
        /// The constructor copies this into m_intMaxDelayHours; the field itself is not read again
        /// here.
        /// </summary>
        int intMaxDelayHours = 23;
        int intDefMinPathQuality = 10;              // default for specific RMS
        int intDefMinPathReliability = 10;
        int intDefMaxCallHistoryBias = 3;
        /// <summary>
        /// MinAllowablePathQuality applies its own literal floor of 10 instead of reading these
        /// limits, so changing them does not move that floor.
        /// </summary>
        int intLimitMinPathQuality = 10;
        int intLimitMaxPathQuality = 90;
        int intLimitMaxPathReliability = 90;

        /// <summary>
        /// Twenty-four characters, all '1', copied into m_strRadioForwardingHours by the
        /// constructor.
        /// </summary>
        string strDefRadioForwardingHours = "111111111111111111111111";
        string strBad = "";
        string strStrange = "";

        bool blnAutomaticPathAdjustment = true;
        int intMinAutoPathQuality = 15;
        int intMaxHops = 12;
        double dblMaxTransitHours = 48;
        /// <summary>
        /// Hop delay defaults that the constructor copies into the matching m_dblHopDelay fields.
        /// </summary>
        double dblHopDelayAuto = 8;
        double dblHopDelayManual = 1440;
        double dblHopDelayCoLocated = 0.5;
        double dblHopDelayPreviousPath = 720;
        double dblCallOverhead = 0.8;                  // hours
        double dblAltPathDelay = 1.5;                  // delay in alternative first link paths
        double dblVaraSpeedFactor = 1.2;

        /// <summary>
        /// BestRMStoCMS lowers m_intMinPactorMode to m_intMaxPactorMode when the minimum is larger.
        /// The defaults 2 and 4 match the fallbacks returned by GetRMSMinPactorFwdLevel and
        /// GetRMSMaxPactorFwdLevel.
        /// </summary>
        int intMinPactorMode = 2;
        int intMaxPactorMode = 4;
        int intMaxMPS = 4;

        /// <summary>
        /// Written unchanged as "Ssn" into every DVOACAP query built by CreateDVOACapQuery;
        /// SFItoSSN converts a solar flux value onto this scale.
        /// </summary>
        double m_dblSunSpotNumber = 20;

        int intRMSExpirationDays = 5;
        string strMessageAccessCode = "MESSAGE_ACCESS_CODE";
        string strMPSAccessCode = "MPS_ACCESS_CODE";
        string strAccountAccessCode = "ACCOUNT_ACCESS_CODE";
        string strPasswordAccessCode = "PASSWORD_ACCESS_CODE";
        string strWebServiceKey = "";

        /// <summary>
        /// Copies each class-level default into its m_ working field, clears the propagation and
        /// matrix flags, and creates empty RMS, RMS-to-CMS, propagation and routing-parameter
        /// dictionaries, so lookups work before any data is loaded.
        /// </summary>
        public RouteCalculation()
        {
            m_blnMakingPropagationFiles = false;
            m_blnMakingPropagationMatrix = false;
            m_blnUseLocalDatabase = false;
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
            m_dicRMS = new Dictionary<string, string>();
            m_dicRoutingParam = new Dictionary<string, RoutingParamClass>();
            m_MPSlock = new object();

            // The current culture's decimal separator is captured once here; later changes to the
            // thread culture do not update it.
            m_strDecimalSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;

            // The interop object is needed by GetRMSList and GetRMStoCMSList for their
            // service-code and callsign checks.
            m_objWL2KInterop = new WinlinkInterop.WinlinkInterop("RoutingLib");
        }

        /// <summary>
        /// Its signature matches UnhandledExceptionEventHandler. It writes the exception message
        /// and whether the runtime is terminating to the console, and does not stop termination.
        /// </summary>
        static void ExceptionHandler(object sender, UnhandledExceptionEventArgs args)
        {
            Exception e = (Exception)args.ExceptionObject;
            Console.WriteLine("MyHandler caught : " + e.Message);
            Console.WriteLine("Runtime terminating: {0}", args.IsTerminating);
        }

        /// <summary>
        /// Stores the database object for later use; nothing is read from it here.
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

        /// <summary>
        /// Returns the callsign keys of m_dicRMS, sorted. An empty service-code string returns
        /// every key. A ham service code drops callsigns the interop object accepts as SHARES, and
        /// otherwise a SHARES code drops valid ham callsigns.
        /// </summary>
        public List<string> GetRMSList(string strServiceCodes = "")
        {
            List< string> lstRMS = new List<string>();

            bool blnHam = false;
            bool blnShares = false;

            if (strServiceCodes != "")
            {
                blnHam = m_objWL2KInterop.IsHamServiceCode(strServiceCodes);
                blnShares = m_objWL2KInterop.IsSHARESServiceCode(strServiceCodes);
            }

            foreach (KeyValuePair<string, string> item in m_dicRMS)
            {
                bool blnAdd = true;

                // The else-if means the SHARES filter applies only when the ham filter is off, so
                // a code string that tests as both behaves as ham.
                if (blnHam && m_objWL2KInterop.IsValidSHARESCallsign(item.Key))
                {
                    blnAdd = false;
                }
                else if(blnShares && m_objWL2KInterop.IsValidHamCallsign(item.Key))
                {
                    blnAdd = false;
                }

                if (blnAdd)
                {
                    lstRMS.Add(item.Key);
                }
            }

            // Sorting uses the default string comparer, so the order follows the current culture.
            lstRMS.Sort();

            return lstRMS;
        }


        /// <summary>
        /// Collects the destination part of each "source/destination" key in m_dicRMStoCMS,
        /// filtering on the source callsign with the same ham and SHARES rules as GetRMSList. A
        /// destination reached from several sources appears once per source, and the list is sorted
        /// before it is returned.
        /// </summary>
        public List<string> GetRMStoCMSList(string strServiceCodes = "")
        {
            List<string> lstRMStoCMS = new List<string>();
            string[] splitString;

            bool blnHam = false;
            bool blnShares = false;

            if (strServiceCodes != "")
            {
                blnHam = m_objWL2KInterop.IsHamServiceCode(strServiceCodes);
                blnShares = m_objWL2KInterop.IsSHARESServiceCode(strServiceCodes);
            }
                        foreach(KeyValuePair<string, string> item in m_dicRMStoCMS)
            {
                splitString = item.Key.Split('/');

                // Keys without exactly one '/' are skipped silently.
                if (splitString.Count() == 2)
                {
                    bool blnAdd = true;

                    if (blnHam && m_objWL2KInterop.IsValidSHARESCallsign(splitString[0]))
                    {
                        blnAdd = false;
                    }
                    else if (blnShares && m_objWL2KInterop.IsValidHamCallsign(splitString[0]))
                    {
                        blnAdd = false;
                    }

                    if(blnAdd)
                    {
                        lstRMStoCMS.Add(splitString[1]);
                    }
                    
                }
            }

            lstRMStoCMS.Sort();

            return lstRMStoCMS;
        }

        /// <summary>
        /// Maps each callsign in Channels.txt to a grid-square field. It returns null rather than
        /// an empty map when the file is missing or cannot be read, so callers must check for null.
        /// </summary>
        public Dictionary<string, string> GetChannelGridSquares()
        {
            string strRMS;
            string strGridSquare;

            Dictionary<string, string> dicChannelGrids = new Dictionary<string, string>();

            string strChannelsPathname = m_strDataDirectory + "Channels.txt";

            string[] strLines;

            try
            {
                if (!File.Exists(strChannelsPathname))
                {
                    return null;
                }

                strLines = File.ReadAllLines(strChannelsPathname);
            }
            catch
            {
                MatrixLog("Unable to open " + strChannelsPathname);
                return null;
            }

            foreach(string strLine in strLines)
            {
                string[] strOneLine = strLine.Split('|');

                // Lines with fewer than six '|' fields are ignored, and only the first line seen
                // for a callsign is kept.
                if (strOneLine.Count() >= 6)
                {
                    strRMS = strOneLine[0];
                    strGridSquare = strOneLine[1];

                    if (!dicChannelGrids.ContainsKey(strRMS))
                    {
                        dicChannelGrids.Add(strRMS, strGridSquare);
                    }

                }
            }
            return dicChannelGrids;
        }

        /// <summary>
        /// Rebuilds lstAllChannels, m_lstRMStoCMS and m_lstChans from AllChannels.dat and
        /// Channels.txt. It returns "" on success or an "Unable to open" message. A missing
        /// AllChannels.dat ends the method before Channels.txt is read, but a read failure on that
        /// file is only logged and loading continues.
        /// </summary>
        string LoadChannelList(string strSiteCallsign)
        {
            lstAllChannels = new List<string>();
            string strCallsign;
            string strCallsignBase;
            string strChans;
            string strFreq;
            string strHours;
            string strGridSquare;
            string strServices;
            int intChanMode;
            string strAttributes;
            string[] strLines;
            string[] strAllLines;

            string strAllChannelsPath = m_strDataDirectory + "AllChannels.dat";
            try
            {
                if (!File.Exists(strAllChannelsPath))
                {
                    return "Unable to open " + strAllChannelsPath;
                }

                strAllLines = File.ReadAllLines(strAllChannelsPath);
                foreach (string strChan in strAllLines)
                {
                    lstAllChannels.Add(strChan);
                }
            }
            catch
            {
                MatrixLog("Unable to open " + strAllChannelsPath);
            }

            string strChannelsPath = m_strDataDirectory + "Channels.txt";
            try
            {
                if (!File.Exists(strChannelsPath))
                {
                    return "Unable to open " + strChannelsPath;
                }

                strLines = File.ReadAllLines(strChannelsPath);
            }
            catch
            {
                MatrixLog("Unable to open " + strChannelsPath);
                return "Unable to open " + strChannelsPath;
            }

            // The two output lists are replaced only after Channels.txt has been read, so a failed
            // read leaves the previous lists in place.
            m_lstRMStoCMS = new List<string>();
            m_lstChans = new List<string>();

            foreach (string strLine in strLines)
            {
                string[] strOneLine = strLine.Split('|');

                if (strOneLine.Count() >= 6)
                {
                    strCallsign = strOneLine[0];
                    strFreq = strOneLine[1];
                    strGridSquare = strOneLine[2];
                    strChans = strOneLine[3];
                    strHours = strOneLine[4];
                    strAttributes = strOneLine[5];

                    strCallsignBase = BaseCallsign(strCallsign);
                    try
                    {
                        // A channel mode that does not parse becomes 0 and is passed to
                        // ChannelModeToProtocol like any other value.
                        intChanMode = Convert.ToInt32(strChans);
                    }
                    catch
                    {
                        intChanMode = 0;
                    }

                    int intProtocols = ChannelModeToProtocol(intChanMode);

                    // Only channels whose protocol bits overlap the supported protocol mask are
                    // kept.
                    if ((intProtocols & RouteCalculation.intSupportedProtocols) != 0)
                    {
                        if (m_dicRMS.ContainsKey(strCallsignBase))
                        {
                            strServices = m_dicRMS[strCallsignBase];
                        }
                        else
                        {
                            // A base callsign missing from m_dicRMS gets this default services
                            // string, so unknown stations can still reach the CMS list through its
                            // internet flag.
                            strServices = "NNNINNN";
                        }

                        // Lines whose services string is shorter than four characters are skipped
                        // before any flag is indexed.
                        if (strServices.Length >= 4)
                        {
                            // A channel joins the RMS-to-CMS list when its RMS service flag is N,
                            // H or R, its internet flag is I, or the callsign equals the site's
                            // own callsign, which keeps the local station in the list.
                            if (strServices[(int)RMSService.cs_RMS_SERVICE] == 'N' ||
                                strServices[(int)RMSService.cs_RMS_SERVICE] == 'H' ||
                                strServices[(int)RMSService.cs_RMS_SERVICE] == 'R' ||
                                strServices[(int)RMSService.cs_INTERNET_SERVICE] == 'I' ||
                                strCallsign == strSiteCallsign)
                            {
                                // Each record has seven '|' fields: the six channel fields plus
                                // the services string. "24/7" is rewritten as "00-23", which
                                // CheckHours treats as all day.
                                m_lstRMStoCMS.Add(
                                    strCallsign + "|" +
                                    strFreq + "|" +
                                    strGridSquare + "|" +
                                    strChans + "|" +
                                    strHours.Replace("24/7", "00-23") + "|" +
                                    strAttributes + "|" +
                                    strServices);
                            }

                            // The forwarding channel list needs an RMS flag of L, H or R together
                            // with a MARS flag of A or M, so a channel can be in both lists.
                            if (strServices[(int)RMSService.cs_RMS_SERVICE] == 'L' ||
                                strServices[(int)RMSService.cs_RMS_SERVICE] == 'H' ||
                                strServices[(int)RMSService.cs_RMS_SERVICE] == 'R')
                            {
                                if (strServices[(int)RMSService.cs_MARS_SERVICE] == 'A' ||
                                    strServices[(int)RMSService.cs_MARS_SERVICE] == 'M')
                                {

                                    // Commas in the grid field become periods before storing. The
                                    // service code is then registered from the channel attributes.
                                    m_lstChans.Add(
                                        strCallsign + "|" +
                                        strFreq + "|" +
                                        strGridSquare.Replace(',', '.') + "|" +
                                        strChans + "|" +
                                        strHours.Replace("24/7", "00-23") + "|" +
                                        strAttributes + "|" +
                                        strServices);

                                    AddRMSServiceCode(strCallsign, strAttributes);
                                }

                            }
                        }
                    }
                }
            }

            return "";
        }

        /// <summary>
        /// Polls every 100 ms for a process named Voacapw and returns when none remains or after 10
        /// seconds. Callers get no signal telling which of the two happened.
        /// </summary>
        private void WaitForVoacap()
        {
            Process[] RunningProcess;
            DateTime dttStart = DateTime.UtcNow;

            // wait up to 10 seconds for any prior VOACAP instance to close
            while ((DateTime.UtcNow - dttStart).TotalSeconds < 10)
            {
                RunningProcess = Process.GetProcessesByName("Voacapw");

                if (RunningProcess == null || RunningProcess.Length == 0)
                {
                    break;
                }

                Thread.Sleep(100);
            }
        }

        /// <summary>
        /// Makes at most two passes, 200 ms apart, killing every Voacapw process it finds. Any
        /// exception outside the individual kills is swallowed.
        /// </summary>
        private void StopVocap()
        {
            string strError = "";
            int intX = 0;
            try
            {
                // try to kill VOACAP twice, 200 ms apart

                for (int i = 0; i < 2; i++)
                {
                    strError = "";
                    Process[] RunningProcesses = Process.GetProcessesByName("Voacapw");

                    if (RunningProcesses != null && RunningProcesses.Length != 0)
                    {
                        for (int j = 0; j < RunningProcesses.Length; j++)
                        {
                            // strError is reset for each process, so only the last process's kill
                            // result decides whether a second pass runs.
                            strError = "";
                            try
                            {
                                RunningProcesses[j].Kill();
                            }
                            catch (Exception ex)
                            {
                                strError = ex.Message;
                            }
                        }
                    }

                    if (strError == "")
                    {
                        break;
                    }

                    intX++;

                    Thread.Sleep(200);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Tries up to 10 times to remove RMSProp.out from the run folder and returns true once the
        /// file no longer exists. Delete errors are recorded through phs instead of being thrown.
        /// </summary>
        private bool DeleteOldRMSPropout()
        {
            // delete RMSProp.out if it exists.

            bool blnDeleted = true;

            string strRMSPropout = m_strITSHFBCDirectory + "run\\RMSProp.out";

            for (int i = 0; i < 10; i++)
            {
                blnDeleted = true;

                if (File.Exists(strRMSPropout))
                {
                    // The flag stays false even after a successful delete, so the next pass
                    // re-checks the file and only then reports success.
                    blnDeleted = false;

                    try
                    {
                        File.Delete(strRMSPropout);
                    }
                    catch (Exception ex)
                    {
                        phs(ex.Message);
                    }
                }

                if (blnDeleted)
                {
                    break;
                }

                // The first retry runs at once and later retries wait one second each, giving
                // about eight seconds of waiting in the worst case.
                if (i > 0)
                {
                    Thread.Sleep(1000);
                }
            }

            return blnDeleted;
        }

        #region util

        /// <summary>
        /// Returns 24 strings, one per UTC hour, each formatted "SNR;REL", for example "23;85".
        /// Hours outside the channel's hour window become "0;0", and any error text from the
        /// prediction is passed back through strError.
        /// </summary>
        string[] ComputeHourlyPropagation(string strGridSquare1, string strGridSquare2, double dblFreq, string strHours, out string strError)
        {
            int[,] PIs = GetPathQualityIndicesFast(strGridSquare1, strGridSquare2, dblFreq, out strError);

            string [] strPropagationPerHour = new string[24];   // hour => SNR;REL

            for (int i = 0; i < 24; i++)
            {
                if (CheckHours(i, strHours))
                {
                    strPropagationPerHour[i] = PIs[i, 0].ToString() + ";" + PIs[i, 1].ToString();
                }
                else
                {
                    strPropagationPerHour[i] = "0;0";
                }
            }
            return strPropagationPerHour;
        }

        /// <summary>
        /// Tests whether an hour falls inside an "hh-hh" window with both ends included. Any string
        /// that is not two integers joined by '-' counts as open all day.
        /// </summary>
        bool CheckHours(int intHour, string strHours)
        {
            // hours = hh-hh

            if (strHours == "00-23")
            {
                return true;
            }

            string[] strParams = strHours.Split('-');
            if(strParams.Count() != 2)
            {
                return true;
            }

            int intFrom;
            if(!int.TryParse(strParams[0], out intFrom ))
            {
                return true;
            }
            int intTo;
            if (!int.TryParse(strParams[1], out intTo))
            {
                return true;
            }

            // A normal window such as "08-17" rejects hours below 8 or above 17.
            if (intFrom <= intTo)
            {
                if (intHour < intFrom || intHour > intTo)
                {
                    return false;
                }
            }
            else
            {
                // When the start is after the end the window wraps midnight: "22-04" rejects only
                // the hours 5 through 21.
                if (intHour < intFrom && intHour > intTo)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Fills an array of 24 rows by 2 columns with SNR in dB and reliability in percent. Very
        /// short paths get a fixed value. Otherwise a DVOACAP query goes to the native
        /// PredictFunction and its text output is parsed. On any failure the entries still at 0 are
        /// returned and strError describes the stage that failed.
        /// </summary>
        private int[,] GetPathQualityIndicesFast(string strFromGridSquare, string strToGridSquare, double dblFrequency, out string strError)
        {
            // return SNR (dB) and Reliability (%) for this path and frequency for all 24 hours
            string strProp;

            bool blnStrange;
            int[,] intPI = new int[24, 2];
            string strParam;

            strError = "";

            RangeBearing rb = RangeAndBearing(strFromGridSquare, strToGridSquare);

            blnStrange = false;
            // The shortcut applies below 7000 in frequency units when the range is under 40, or at
            // any frequency when the range is under 10. Unconvertible grid squares give a range of
            // 1000 and never take the shortcut.
            if (dblFrequency < 7000 && rb.m_intRange < 40)
            {
                blnStrange = true;
            }
            else if(rb.m_intRange < 10)
            {
                blnStrange = true;
            }

            if (blnStrange)
            {
                // Any frequency below 1,500,000 divides to 0, so for example 7100 gives 101 for
                // both SNR and reliability in every hour.
                int intSNR = 101 - (int)(dblFrequency / 1500000);
                for (int i = 0; i < 24; i++)
                {
                    intPI[i, (int)PropagationValue.cs_SNR_DB] = intSNR;
                    intPI[i, (int)PropagationValue.cs_RELIABILITY_PERCENTAGE] = intSNR;
                }
                return intPI;
            }

            for (int i = 0; i < 24; i++)
            {
                intPI[i, (int)PropagationValue.cs_SNR_DB] = 0;
                intPI[i, (int)PropagationValue.cs_RELIABILITY_PERCENTAGE] = 0;
            }

            // strParam names the current step so the catch block can report where parsing stopped.
            strParam = "0";

            try
            {
                strParam = "Create DVOACap Query 1";
                string jsonParams = CreateDVOACapQuery(strFromGridSquare, strToGridSquare, dblFrequency, DateTime.UtcNow);

                // The prefix check depends on the exact error wording returned by
                // CreateDVOACapQuery, so the two texts must change together.
                if (jsonParams == "" || jsonParams.StartsWith("Error converting grid square"))
                {
                    strError = "[CreateDVOACapQuery] did not generate input parameters";
                    return intPI;
                }

                strParam = "Create DVOACap Query 2";

                IntPtr prtString;

                try
                {
                    prtString = PredictFunction(jsonParams);
                }
                catch
                {
                    strParam = "Create DVOACap Query 3";
                    for (int i = 0; i < 24; i++)
                    {
                        intPI[i, (int)PropagationValue.cs_SNR_DB] = 0;
                        intPI[i, (int)PropagationValue.cs_RELIABILITY_PERCENTAGE] = 0;
                    }
                    return intPI;
                }

                strParam = "Create DVOACap Query 4";

                // The native result is read as an ANSI string and then split into lines.
                strProp = Marshal.PtrToStringAnsi(prtString);
                strParam = "Create DVOACap Query 5";
                StringReader StringLines = new StringReader(strProp);

                strParam = "Create DVOACap Query 6";
                // Hour indexing starts at 1 because the query asks for hours starting at 1.
                int intHour = 1;
                while (true)
                {
                    string strLine = StringLines.ReadLine();
                    if (strLine == null)
                    {
                        break;
                    }

                    strParam = "Parse line SNR";
                    // The value is the five characters from column 11, trimmed. Negative values
                    // clamp to 0 and unparseable ones become 0.
                    if (strLine.EndsWith("SNR"))
                    {
                        try
                        {
                            intPI[intHour, (int)PropagationValue.cs_SNR_DB] = Math.Max(0, Convert.ToInt32(strLine.Substring(11, 5).Trim()));
                        }
                        catch
                        {
                            intPI[intHour, (int)PropagationValue.cs_SNR_DB] = 0;
                        }
                    }
                    else if (strLine.EndsWith("REL"))
                    {
                        strParam = "Scan line with REL";
                        string Reliab = strLine.Substring(11, 5).Trim();
                        // The second character is removed before parsing, so a value written as
                        // 0.85 becomes 085 and parses as 85.
                        Reliab = Reliab.Remove(1, 1);
                        try
                        {
                            intPI[intHour, (int)PropagationValue.cs_RELIABILITY_PERCENTAGE] = Math.Max(0, Convert.ToInt32(Reliab));
                        }
                        catch
                        {
                            intPI[intHour, (int)PropagationValue.cs_RELIABILITY_PERCENTAGE] = 0;
                        }

                        // Only a REL line advances the hour, so each hour's SNR line must come
                        // before its REL line. After hour 23 the index wraps, and the 24th result
                        // lands in row 0.
                        intHour++;
                        if (intHour > 23)
                        {
                            intHour = 0; // 24 hour wraps back to 0th hour
                        }
                    }
                }
                strParam = "Finished";
                return intPI;
            }
            catch (Exception ex)
            {
                strError = ex.Message + " (" + strParam + ") From " + strFromGridSquare + " to " + strToGridSquare + " Freq = " + dblFrequency.ToString().Replace(',', '.');
            }

            return intPI;
        }

        /// <summary>
        /// Builds the JSON request for the native predictor: receiver and transmitter coordinates,
        /// 24 hourly steps starting at hour 1, one frequency, and noise, angle, power, SNR and
        /// multipath settings from the m_ fields. It returns an error string when a grid square
        /// fails conversion, or "" on an exception.
        /// </summary>
        string CreateDVOACapQuery(string strGSTran, string strGSRcv, double dblFrequency, DateTime dttDate)
        {
            try
            {
                string strLat;
                string strLon;

                // The month comes from the current UTC clock rather than from dttDate.
                int intMonth = DateTime.UtcNow.Month;

                if (!GridSquareToDecimalDegrees(strGSTran, out strLat, out strLon, false, true))
                {
                    return "Error converting grid square: " + strGSTran;
                }

                string strLatR;
                string strLonR;

                if (!GridSquareToDecimalDegrees(strGSRcv, out strLatR, out strLonR, false, true))
                {
                    return "Error converting grid square: " + strGSRcv;
                }

                // The frequency is divided by 1000 before formatting, so the query carries it at a
                // thousandth of the caller's unit.
                string strFreq = FormatDouble(dblFrequency / 1000, 5, 2, false);
                string strRFPower = FormatDouble(m_intRFpower, 6, 4, false);
                string strRequiredSNR = FormatDouble(m_intRequiredSNR, 4, 1, false);
                string strMPTolerance = FormatDouble(m_dblMultipathTolerance, 5, 2, false);
                string strMPDelay = FormatDouble(m_dblMultipathDelay, 5, 2, false);

                // The sunspot number is formatted with the invariant culture so a comma decimal
                // separator cannot break the JSON.
                string strParam = "{\"Arguments\": {\"RxLocations\": [{\"Lat\": " + strLatR + ", \"Lon\": " + strLonR + ", \"Label\": \"Receiver\"}]," +
                    "\"Hours\": {\"Start\": 1, \"Step\": 1, \"Count\": 24}" +
                    ",\"Freqs\": [" + strFreq + "]" +
                    ",\"IncludeMuf\": true}" +
                    ",\"Params\": {" +
                    "  \"RequiredReliability\": 0.9" +
                    ",  \"MultipathPowerTolerance\": " + strMPTolerance +
                    ",  \"Ssn\": " + m_dblSunSpotNumber.ToString(CultureInfo.InvariantCulture) +
                    ",  \"MinAngle\": 15.0" +
                    ",  \"ManMadeNoiseAt3MHz\": 145" +
                    ",  \"LongPath\": false" +
                    ",  \"Month\": " + intMonth.ToString() +
                    ",  \"RequiredSnr\": " + strRequiredSNR +
                    ",  \"MaxTolerableDelay\": " + strMPDelay +
                    ",  \"TxLoc\": {\"Lat\": " + strLat + ", \"Lon\": " + strLon + ", \"Label\": \"Transmitter\"}" +
                    ",  \"TxPower\": " + strRFPower +
                    "}" +
                    ",\"Outputs\": [ \"SNR\", \"REL\"],\"OutputFormat\": \"voa\"}";

                return strParam;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Takes the stricter, meaning larger, requirement of the two endpoints and falls back to
        /// the defaults for a station without an entry. For example, a source needing 25 quality
        /// and 10 reliability linked to an unlisted destination gives 25 and 10.
        /// </summary>
        PathQualityClass MinAllowablePathQuality(string strSource, string strDest)
        {
            PathQualityClass Mpq = new PathQualityClass();

            int intMinPathQuality1;
            int intMinPathReliability1;
            if (m_dicMinReqPath.ContainsKey(strSource))
            {
                intMinPathQuality1 = m_dicMinReqPath[strSource].m_intMinPathQuality;
                intMinPathReliability1 = m_dicMinReqPath[strSource].m_intMinPathReliability;
            }
            else
            {
                intMinPathQuality1 = intDefMinPathQuality;
                intMinPathReliability1 = intDefMinPathReliability;
            }

            int intMinPathQuality2;
            int intMinPathReliability2;
            if (m_dicMinReqPath.ContainsKey(strDest))
            {
                intMinPathQuality2 = m_dicMinReqPath[strDest].m_intMinPathQuality;
                intMinPathReliability2 = m_dicMinReqPath[strDest].m_intMinPathReliability;
            }
            else
            {
                intMinPathQuality2 = intDefMinPathQuality;
                intMinPathReliability2 = intDefMinPathReliability;
            }
            Mpq.m_intMinPathQuality = Math.Max(intMinPathQuality1, intMinPathQuality2);
            Mpq.m_intMinPathReliability = Math.Max(intMinPathReliability1, intMinPathReliability2);
            // Both results are raised to at least 10 even when a station's stored value is lower.
            if (Mpq.m_intMinPathQuality < 10)
            {
                Mpq.m_intMinPathQuality = 10;
            }
            if (Mpq.m_intMinPathReliability < 10)
            {
                Mpq.m_intMinPathReliability = 10;
            }

            return Mpq;
        }


        /// <summary>
        /// Formats the combined minimum as "quality;reliability", for example "25;10".
        /// </summary>
        string MinLinkPath(string strSource, string strDest)
        {
            PathQualityClass Mpq = MinAllowablePathQuality(strSource, strDest);

            return Mpq.m_intMinPathQuality.ToString() + ";" + Mpq.m_intMinPathReliability.ToString();
        }

        /// <summary>
        /// Raises the minimum level to at least 2, then stores a new entry or narrows an existing
        /// one. An entry with m_HavePactorLevels set is left untouched. Otherwise a stored range of
        /// 2 to 4 updated with 3 and 5 becomes 3 to 4, because levels only ever narrow.
        /// </summary>
        void SetRMSPactorLevels(string strCallsign, int intMinPactorLevel, int intMaxPactorLevel)
        {
            if (intMinPactorLevel < 2)
            {
                intMinPactorLevel = 2;
            }

            if (m_dicPactorForwardingLevels.ContainsKey(strCallsign))
            {
                PactorForwardingLevels PactorForward = m_dicPactorForwardingLevels[strCallsign];

                if (!PactorForward.m_HavePactorLevels)
                {
                    // not fixed levels, can be limited to using the larger values
                    if (intMinPactorLevel > PactorForward.m_MinFwdPactorLevel)
                    {
                        PactorForward.m_MinFwdPactorLevel = intMinPactorLevel;
                    }
                    if (intMaxPactorLevel < PactorForward.m_MaxFwdPactorLevel)
                    {
                        PactorForward.m_MaxFwdPactorLevel = intMaxPactorLevel;
                    }
                }
            }
            else
            {
                PactorForwardingLevels PactorForward = new PactorForwardingLevels();

                PactorForward.m_MinFwdPactorLevel = intMinPactorLevel;
                PactorForward.m_MaxFwdPactorLevel = intMaxPactorLevel;

                m_dicPactorForwardingLevels.Add(strCallsign, PactorForward);
            }
        }

        /// <summary>
        /// Returns 0 for an unknown callsign. With allowed protocols specified, the result is those
        /// protocols intersected with the channel protocols; otherwise only the PACTOR bit of the
        /// channel protocols survives. In both cases the ARDOP bit is cleared unless
        /// m_VaraRegistered is set.
        /// </summary>
        int GetRMSProtocols(string strCallsign)
        {
            int intProtocols = 0;

            if (m_dicForwardingProtocols.ContainsKey(strCallsign))
            {
                if (m_dicForwardingProtocols[strCallsign].m_AllowedProtocolsSpecified)
                {
                    intProtocols = (m_dicForwardingProtocols[strCallsign].m_ProtocolsAllowed & m_dicForwardingProtocols[strCallsign].m_ProtocolChannels);

                    if (!m_dicForwardingProtocols[strCallsign].m_VaraRegistered)
                    {
                        intProtocols = intProtocols & ~(int)Protocols.ARDOP;
                    }
                }
                else
                {
                    intProtocols = ((int)Protocols.PACTOR & m_dicForwardingProtocols[strCallsign].m_ProtocolChannels);
                    if (!m_dicForwardingProtocols[strCallsign].m_VaraRegistered)
                    {
                        intProtocols = intProtocols & ~(int)Protocols.ARDOP;
                    }
                }
            }

            return intProtocols;
        }

        /// <summary>
        /// Turns protocol bits into a display list: both bits give "Pactor,Vara" and no bits give
        /// "(none)". The ARDOP bit is shown with the name Vara.
        /// </summary>
        string ProtocolFlagsToNames(int intProtocolFlags)
        {
            string strProtocols = "";

            if ((intProtocolFlags & (int)Protocols.PACTOR) != 0)
            {
                strProtocols = "Pactor";
            }
            if ((intProtocolFlags & (int)Protocols.ARDOP) != 0)
            {
                if (strProtocols != "")
                {
                    strProtocols += ",";
                }
                strProtocols += "Vara";
            }

            if (strProtocols == "")
            {
                strProtocols = "(none)";
            }
            return strProtocols;
        }

        /// <summary>
        /// Falls back to level 2 when the callsign has no stored levels.
        /// </summary>
        int GetRMSMinPactorFwdLevel(string strCallsign)
        {
            if (m_dicPactorForwardingLevels.ContainsKey(strCallsign))
            {
                return m_dicPactorForwardingLevels[strCallsign].m_MinFwdPactorLevel;
            }
            return 2;
        }

        /// <summary>
        /// Falls back to level 4 when the callsign has no stored levels.
        /// </summary>
        int GetRMSMaxPactorFwdLevel(string strCallsign)
        {
            if (m_dicPactorForwardingLevels.ContainsKey(strCallsign))
            {
                return m_dicPactorForwardingLevels[strCallsign].m_MaxFwdPactorLevel;
            }
            return 4;
        }

        // default values
        double[] dblPactorSpeed = { 0, 100, 400, 2800, 5200 };

        #endregion

        #region geometry

        /// <summary>
        /// Keeps the text before the first '-', so "CALL-10" becomes "CALL" and a callsign with no
        /// suffix is returned unchanged.
        /// </summary>
        private string BaseCallsign(string strCallsign)
        {
            string[] strSplit = strCallsign.Split('-');

            return strSplit[0];
        }

        /// <summary>
        /// Example: an SFI of 120 gives 33.52 × √205.12 − 408.99, about 71.1.
        /// </summary>
        public double SFItoSSN(double dblSFI)
        {
            double dblSSN = 33.52 * Math.Sqrt(85.12 + dblSFI) - 408.99;

            return dblSSN;
        }

        /// <summary>
        /// Exact algebraic inverse of SFItoSSN: 71.08 gives back about 120.
        /// </summary>
        private double SSNtoSFI(double dblSSN)
        {
            double dblSFI = ((dblSSN + 408.99) / 33.52);
            dblSFI = dblSFI * dblSFI - 85.12;

            return dblSFI;
        }

        /// <summary>
        /// Returns a great-circle range and an initial bearing in whole degrees from 0 to 360. An
        /// invalid grid square gives range 1000 and bearing 0, and an arithmetic exception gives 0
        /// and 0. For example, two equator points one degree apart give 60 arc-minutes × 1.8515,
        /// which rounds to 111, at bearing 90.
        /// </summary>
        private RangeBearing RangeAndBearing(string strFromGridSquare, string strToGridSquare)
        {
            double dblLat1 = 0;
            double dblLon1 = 0;
            double dblLat2 = 0;
            double dblLon2 = 0;
            double dblRange;
            double dblBearing;
            double dblC;
            double dblDen;
            double dblDLon;

            RangeBearing rb;
            rb.m_intRange = 1000;
            rb.m_intBearing = 0;

            if (!GridSquareToLatitudeLongitude(strFromGridSquare, ref dblLat1, ref dblLon1))
            {
                return rb;
            }
            if (!GridSquareToLatitudeLongitude(strToGridSquare, ref dblLat2, ref dblLon2))
            {
                return rb;
            }

            try
            {
                // The longitude difference is folded into −180 to 180 so paths across the date
                // line take the short way.
                dblDLon = dblLon2 - dblLon1;
                if (dblDLon < -180)
                {
                    dblDLon += 360;
                }
                else if (dblDLon > 180)
                {
                    dblDLon -= 360;
                }

                const double dblDeg2Rad = Math.PI / 180;
                const double dblRad2Deg = 180 / Math.PI;

                // dblC is the cosine of the central angle between the two points.
                dblC = Math.Sin(dblLat1 * dblDeg2Rad) * Math.Sin(dblLat2 * dblDeg2Rad)
                    + Math.Cos(dblLat1 * dblDeg2Rad) * Math.Cos(dblLat2 * dblDeg2Rad) * Math.Cos(dblDLon * dblDeg2Rad);

                const double dblMilesPerMinute = 1.8515;

                // minutes of arc per radian
                const double dblMinutesPerRad = 60 * 180 / Math.PI;

                double dblC2 = 1 - dblC * dblC;

                // A positive cosine means an angle below 90 degrees, so the arctangent gives it
                // directly.
                if (dblC > 0)
                {
                    dblRange = dblMinutesPerRad * Math.Atan(Math.Sqrt(dblC2) / dblC);
                }
                else
                {
                    // Otherwise the angle is taken as 180 degrees minus the arctangent of the
                    // mirrored ratio, keeping results past 90 degrees correct, and is expressed in
                    // arc-minutes.
                    dblRange = 60 * (90 + dblRad2Deg * ((Math.PI / 2) - Math.Atan(Math.Sqrt(dblC2) / -dblC)));
                }
                dblRange = dblMilesPerMinute * dblRange;

                dblDen = Math.Cos(dblLat1 * dblDeg2Rad) * Math.Tan(dblLat2 * dblDeg2Rad)
                    - Math.Sin(dblLat1 * dblDeg2Rad) * Math.Cos(dblDLon * dblDeg2Rad);

                // Atan2 returns −180 to 180 degrees, and negative bearings are shifted into 0 to
                // 360.
                dblBearing = dblRad2Deg * Math.Atan2(Math.Sin(dblDLon * dblDeg2Rad), dblDen);
                if (dblBearing < 0)
                {
                    dblBearing = 360 + dblBearing;
                }

                // Convert.ToInt32 rounds to the nearest integer, with halves going to the even
                // value.
                rb.m_intRange = Convert.ToInt32(dblRange);
                rb.m_intBearing = Convert.ToInt32(dblBearing);
            }
            catch
            {
                rb.m_intBearing = 0;
                rb.m_intRange = 0;
            }
            return rb;
        }

        /// <summary>
        /// Accepts only 4- or 6-character grid squares that ValidateGridSquare returns "" for,
        /// after trimming and upper-casing. It returns the centre of the square in decimal degrees.
        /// </summary>
        bool GridSquareToLatitudeLongitude(string strGridSquare, ref double dblLatitude, ref double dblLongitude)
        {
            dblLatitude = 0;
            dblLongitude = 0;

            string strGrid = strGridSquare.Trim().ToUpper();

            if (strGrid.Length != 4 && strGrid.Length != 6)
            {
                return false;
            }

            string strResult;
            strResult = ValidateGridSquare(strGrid);
            if (strResult != "")
            {
                return false;
            }

            try
            {
                // The second letter picks a 10-degree latitude band starting at −90 and the fourth
                // character adds whole degrees. The first letter picks a 20-degree longitude band
                // starting at −180 and the third character adds 2 degrees per step.
                dblLatitude = -100 + 10 * (1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGrid.Substring(1, 1))) + Convert.ToInt32(strGrid.Substring(3, 1));
                if (("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGrid.Substring(0, 1))) < 9)
                {
                    dblLongitude = -200 + 20 * (1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGrid.Substring(0, 1))) + (2 * Convert.ToInt32(strGrid.Substring(2, 1)));
                }
                else
                {
                    dblLongitude = ((20 * (1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGrid.Substring(0, 1)))) - 200) + (2 * Convert.ToInt32(strGrid.Substring(2, 1)));
                }
                // For example, "AA00" starts at −90 and −180 and becomes −89.5 and −179 after the
                // half-square offset.
                if (strGrid.Length != 6)
                {
                    // center of four character grid square is half way

                    dblLatitude += 0.5;
                    dblLongitude += 1;
                }
                else
                {
                    // In the fifth and sixth characters each letter step is 5 arc-minutes of
                    // longitude or 2.5 of latitude. Adding half a step places the point at the
                    // centre of the subsquare.
                    dblLatitude += (2.5 * (1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGrid.Substring(5, 1))) - 1.25) / 60;
                    dblLongitude += (-2.5 + 5 * (1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGrid.Substring(4, 1)))) / 60;
                }
            }
            catch
            {
                dblLatitude = 0;
                dblLongitude = 0;
            }
            return true;
        }

        string strLastPhsValue = "";

        /// <summary>
        /// Stores the latest diagnostic text and counts the calls. DeleteOldRMSPropout uses it to
        /// record delete failures.
        /// </summary>
        void phs(string arg = "")
        {
            strLastPhsValue = arg;
            PhsCount++;
        }
        #endregion

        #region Find Route

        /// <summary>
        /// Tries every outgoing "source/destination" link of strSource in m_dicRMStoCMS, limited to
        /// lstSelectedRMS when that list is non-empty. It keeps the hop that CompareHops prefers
        /// and returns a hop with an empty destination when no immediate usable hop exists.
        /// </summary>
        public RouteHop BestRMStoCMS(
            string strSource,
            int intHourOfDay = -1,
            List<string> lstSelectedRMS = null,
            List<BlockClass> lstPreviousPath = null,
            List<BlockClass> lstExcludeRMS = null,
            List<BlockClass> lstBusyFreq = null,
            int intMaxStartDelay = -1)
        {
            // While the propagation matrix is being built, a bare hop for the source is returned
            // without searching.
            if (m_blnMakingPropagationMatrix)
            {
                return new RouteHop(strSource);
            }

            // With no hour given, the current UTC time plus two minutes is used, so 13:59 is
            // evaluated as hour 14.
            if (intHourOfDay < 0)
            {
                DateTime DTG = DateTime.UtcNow;
                DTG = DTG.AddMinutes(2); // 2 minutes is final overhead
                intHourOfDay = DTG.Hour;
            }

            // This clamp changes the shared field, so it affects later calls as well.
            if (m_intMinPactorMode > m_intMaxPactorMode)
            {
                m_intMinPactorMode = m_intMaxPactorMode;
            }

            RouteHop HopBest = new RouteHop(strSource);

            foreach (KeyValuePair<string, string> RMS in m_dicRMStoCMS)
            {
                string[] strServices = RMS.Key.Split('/');

                if (strServices.Count() == 2)
                {
                    string strSourceRMS = strServices[0];
                    string strDestinationRMS = strServices[1];

                    // Self-links are skipped so a station is never chosen as its own next hop.
                    if (strSourceRMS == strSource && strDestinationRMS != strSource)
                    {
                        // outgoing link from node under test, limited to subset passed in
                        if (lstSelectedRMS == null
                            || lstSelectedRMS.Count == 0    // no subset, use all
                            || lstSelectedRMS.Contains(strDestinationRMS))        // must be in the subset
                        {
                            RouteHop HopNext = BestRMStoCMShop(strSource, strDestinationRMS, 1000, intHourOfDay, m_intMinPactorMode, lstPreviousPath, lstExcludeRMS, lstBusyFreq, intMaxStartDelay);

                            // A copy is stored through the RouteHop constructor, so later changes
                            // to HopNext do not change HopBest.
                            if (CompareHops(HopNext, HopBest, -1, -1))
                            {
                                HopBest = new RouteHop(HopNext);
                            }
                        }
                    }
                }
            }
            // A best hop that must wait before starting, or that has Pactor mode 0, is reported as
            // no route by clearing its destination.
            if (HopBest.m_dblStartDelay > 0 || HopBest.m_intPactorMode == 0)
            {
                HopBest.m_strDest = "";
            }
            return HopBest;
        }
        #endregion
    }
}
