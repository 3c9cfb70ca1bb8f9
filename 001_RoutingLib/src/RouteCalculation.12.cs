using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Net.Sockets;
using WinlinkInterop;
using RMSDatabaseLib;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Globalization;
using XMLlib;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        #region *** New Saloon Stuff ***

        private int intPropagationSleep = 0;
        private int intMinAutoPathReliability = 20;
        private bool blnUseSupplementalMPS = false;
        private bool blnAllowBacktrack = true;
        private bool blnOverridePropagation = false;
        private bool blnDebugMode = false;
        private double dblHopDelayExtra = 0.0;

        private List<string> lstAllNetParam = null;

        SortedDictionary<string,string> dicRelayProgramVersions = null;

        List<string> lstAllChannels = null;

        public const int intProtocolPactor = 0x01;
        public const int intProtocolVara = 0x10;
        public const int intSupportedProtocols = 0x11;
        public const int intDefaultProtocols = 0x01;
        public const int intPactorLevelVara = 9;
        public const string strDefaultRelayFlags = "*HARANNNN";

        const int intModeMaskPactor1 = 0x01;
        const int intModeMaskPactor2 = 0x02;
        const int intModeMaskPactor3 = 0x04;
        const int intModeMaskPactor4 = 0x08;
        const int intModeMaskVara = 0x10;

        #region *** External Prediction DLL ***

        IntPtr pAddressOfFunctionToCall = IntPtr.Zero;
        Predict PredictFunction;

        [DllImport("kernel32.dll")]
        public static extern IntPtr LoadLibrary(string dllToLoad);

        [DllImport("kernel32.dll")]
        public static extern IntPtr GetProcAddress(IntPtr hModule, string procedureName);
        [DllImport("kernel32.dll")]
        public static extern bool FreeLibrary(IntPtr hModule);

        #endregion

        #endregion

        #region *** FROM C# Module ***

        #region *** PUBLIC DATA MEMBERS ***

        public int PhsCount = 0;                        // Count of incoming requests handled
        public const double dblInfCost = 9999;          // For Dijkstra's algorithm, the cost of test nodes not in route

        private bool m_blnMakingPropagationMatrix = false;
        private bool m_blnMakingPropagationFiles = false;
        private bool m_blnUseLocalDatabase = false;

        private int m_intPropagationSleep = 0;          // Max propagation matrix files Sleep() time in milliseconds
        private int m_intMaxCallHistoryBias = 100;       // Max percent bias cuased by good/bad call history

        private double m_dblSFI = -1;                       // Solar flux index, manual SFI
        private double m_dblSFIproportion = 1;              // Proportion of SFI, remainder is midpoint
        private int m_intRFpower = -1;                      // (watts) Default value if not specified in message
        private int m_intRequiredSNR = 0;                   // (dB) Default value if not specified in message
        private int m_intMaxDelayHours = 0;                 // Max. elay to accept an immediate response if not specified in message
        private double m_dblMultipathTolerance = 0.5;
        private double m_dblMultipathDelay = 3;            // Seconds, Linear Multipath Delay
        private string m_strSiteCallsign = "";
        private string m_strProgramDirectory = "";
        private string m_strLogsDirectory = "";
        private string m_strDataDirectory = "";
        private string m_strITSHFBCDirectory = "";
        private string m_strDecimalSeparator = "";
        private string m_strRadioForwardingHours = "";
        private string m_strCoLocatedRMS = "";    // Optional co-located RMS relays separated by ';' for Winlink Hybrid Network routing

        private Dictionary<string, string> m_dicRMS = null;           // Importnat RMS Relay Stations and Comments
        Dictionary<string,clsRMSRelayVersion> m_dicMasterRMS = null;
        private Dictionary<string, List<string>> m_dicServiceCodes = null;
        private Dictionary<string, List<string>> m_dicRMSServiceCodes = null;
        private Dictionary<string, string> m_dicPropagation = null;   // Maidenhead line-of-sight dictionary
        private Dictionary<string, string> m_dicRMStoCMS = null;      // RMS Relay Stations and their Winlink CMSs
        private Dictionary<string, List<string>> m_dicMPS = null;     // Dictionary of MPS service code Sling character lists indexed by Catalog code

        private Dictionary<string, List<string>> m_dicSupplementalMPS = null;    // Not standard Winlink Hybrid Network MPS feature
        private Dictionary<string, List<string>> m_dicAllowedFrequency = null;   // Non-standard Winlink Hybrid Network optional "Allow Freq" command parameter
        private Dictionary<string, List<string>> m_dicBlockedFrequency = null;   // Non-standard Winlink Hybrid Network command mode "ExFreq" and mailbox Exclude frequency parameters
        private Dictionary<string, List<string>> m_dicP3Frequency = null;        // Non-standard Winlink Hybrid Network optional mailbox P3Freq parameters
        private Dictionary<string, List<string>> m_dicBlockedRMS = null;         // Non-standard Winlink Hybrid Network command mode "ExRMS" and mailbox "ExRMS" exclude RMS relay parameters
        private Dictionary<string, PathQualityClass> m_dicMinReqPath = null;             // Non-standard Winlink Hybrid Network command mode "MinReqPath" parameters
        private Dictionary<string, ForwardingProtocols> m_dicForwardingProtocols = null; // Non-standard Winlink Hybrid Network command mode "ForwardingProtocols" parameters
        private Dictionary<string, PactorForwardingLevels> m_dicPactorForwardingLevels = null; // Non-standrad Winlink Hybrid Network command mode "PactorForwardingLevels" parameters
        private Dictionary<string, string> m_dicForwardingHours = null;    // Non-standard Winlink Hybrid Network command mode "ForwardingHours" parameters
        private Dictionary<string, List<string>> m_dicCoLocatedRMS = null; // Non-standard Winlink Hybrid Network command mode "CoLocatedRMS" parameters
        private Dictionary<string,PropOverride[]> m_dicPropOverride = null;    // Non-standard Winlink Hybrid Network HF Propagation overrides
        private Dictionary<string, RoutingParamClass> m_dicRoutingParam = null;  // Analog of .SYS , VOACAP.REF, etc.

        private List<string> m_lstServiceCodes = null;
        private List<string> m_lstGlobalBlockRMS = null;
        private List<string> m_lstRMStoCMS = null;
        private List<string> m_lstChans = null;        // List of channels for summary file

        private int m_intMinAutoPathQuality = 160;                         // (Imported to VB) User Settings

        private int m_intMinAutoPathReliability = 50;                      // (Imported to VB)(via PathQualityClass{dbl)
        private int m_intMaxHops = 2;               // Default Max Hops
        private double m_dblMaxTransitHours = 12;     // Default Max Transit
        private bool m_blnAutomaticPathAdjustment = false;
        private bool m_blnUseSupplementalMPS = false;
        private double m_dblHopDelayAuto = 60;        // Minutes
        private double m_dblHopDelayManual = 10;      // Minutes
        private double m_dblHopDelayCoLocated = 5;    // Minutes
        private double m_dblHopDelayExtra = 0;        // Minutes
        private double m_dblHopDelayPreviousPath = 0; // Minutes, from command mode (Imported to VB)
        private double m_dblAltPathDelay = 0;         // Minutes, from command mode (Imported to VB)
        private double m_dblVaraSpeedFactor = 2.0;    // Winlink Hybrid Network routing: VARA speed factor


        private int m_intMinPactorMode = 3;           // VOACAP mode number
        private int m_intMaxPactorMode = 4;           // VOACAP mode number
        private int m_intMaxMPS = -1;                 // Maximum Minutes per Station, -1 = unlimited
        private Object m_MPSlock = new Object();      // Used to serialize shared access to MPS variables

        WinlinkInterop.WinlinkInterop m_objWL2KInterop = null;
        RMSDatabaseLib.RMSDatabaseLib m_objSQLdatabase = null;
        #endregion

        #region *** PUBLIC METHODS ***

        #region *** CALL HISTORY METHODS ***
        /// <summary>
        /// Loads call history file into memory as a Dictionary of ChannelStats objects keyed by strCallsign
        /// </summary>
        /// <returns></returns>
        public int LoadCallHistory()
        {
            dicHistory = new Dictionary<string, ChannelStats>();

            //--- Read call history records from the database

            List<string> lstCallHistory = m_objSQLdatabase.GetCallHistory();
            if (lstCallHistory == null)
            {
                return 0;
            }

            //--- Parse each line holding serialized object

            foreach (string strSerializedObject in lstCallHistory)
            {
                if (strSerializedObject != null && strSerializedObject != "")
                {
                    ChannelStats objChannelStats = WinlinkInterop.JsonSerializer<ChannelStats>.DeSerialize(strSerializedObject);
                    if (objChannelStats != null && objChannelStats.strCallsign != null && objChannelStats.strCallsign != "")
                    {
                        if (objChannelStats.GetLastCall() != DateTime.MinValue)
                        {
                            dicHistory.Add(objChannelStats.strCallsign, objChannelStats);
                        }
                    }
                }
            }

            return dicHistory.Count;
        }
        /// <summary>
        /// Returns all channel stats records as a list of ChannelStats object
        /// </summary>
        /// <returns></returns>
        public List<ChannelStats> GetCallHistory()
        {
            List<ChannelStats> lstCalls = new List<ChannelStats>();

            //--- Read call history records from the database

            List<string> lstCallHistory = m_objSQLdatabase.GetCallHistory();
            if (lstCallHistory == null)
            {
                return lstCalls;
            }

            //--- Parse each line holding serialized object

            foreach (string strSerializedObject in lstCallHistory)
            {
                if (strSerializedObject != null && strSerializedObject != "")
                {
                    ChannelStats objChannelStats = WinlinkInterop.JsonSerializer<ChannelStats>.DeSerialize(strSerializedObject);
                    if (objChannelStats != null && objChannelStats.strCallsign != null && objChannelStats.strCallsign != "")
                    {
                        if (objChannelStats.GetLastCall() != DateTime.MinValue)
                        {
                            lstCalls.Add(objChannelStats);
                        }
                    }
                }
            }

            //--- Return call records sorted alphabetically by call
            var lstCopy = lstCalls;
            try
            {
                lstCalls.Sort(delegate (ChannelStats p, ChannelStats q) { return p.strCallsign.CompareTo(q.strCallsign); });
            }
            catch
            {
                lstCalls = lstCopy;
            }
            return lstCalls;
        }
        /// <summary>
        /// Returns a connection bias based on historical success and failure rate.
        /// Bias ranges from -m_intMaxCallHistoryBias to +m_intMaxCallHistoryBias
        /// The bias is decayed linearly from its full value at the time of the last call 
        /// to zero at intExpirationDays days since the last call.
        /// </summary>
        /// <param name="Callsign"></param>
        public int HistoryAdjustment(string Callsign)
        {
            if (!dicHistory.ContainsKey(Callsign))
            {
                return 0;
            }

            ChannelStats objChan = dicHistory[Callsign];

            return ConnectionBias(objChan);
        }
        /// <summary>
        /// Returns a HISTORY-BASED % connection bias.
        /// </summary>
        /// <param name="objChan"></param>
        /// <returns></returns>
        public int ConnectionBias(ChannelStats objChan)
        {
            // Logarithmic bias based on success and failures

            double dblBias;
            if (objChan.intNumSuccess >= 5 && objChan.intNumFail >= 5)
            {
                dblBias = (double)10 * Math.Log10((double)objChan.intNumSuccess / (double)objChan.intNumFail);
            }
            else
            {
                dblBias = objChan.intNumSuccess - objChan.intNumFail;
            }

            // Counter the success/fail bias with the age of the last success, fail
            // The full bias is assigned if the last success and fail are recent.
            // The bias is linearly reduced to 0 by intExpirationDays days from now.

            double dblDecay = (DateTime.Now - objChan.GetLastCall()).TotalDays;
            double dblAdj = 1 - (dblDecay / intExpirationDays);   // # of days full ranges from 1.0 to zero
            if (dblAdj < 0.01)
            {
                dblAdj = 0.01;
            }

            int intBias = (int)Math.Round(dblBias * dblAdj);
            return LimitBias(intBias);
        }
        private int LimitBias(int Bias)
        {
            // Keep within range of -m_intMaxCallHistoryBias ... +m_intMaxCallHistoryBias
            if (Bias < -m_intMaxCallHistoryBias) { Bias = -m_intMaxCallHistoryBias; }
            else if (Bias > m_intMaxCallHistoryBias) { Bias = m_intMaxCallHistoryBias; }

            return Bias;
        }
        /// <summary>
        /// Adds a successful call to a channel's statistics
        /// Creates the statistics object if the call is not found
        /// </summary>
        /// <param name="Callsign"></param>
        /// <param name="Incoming"></param>
        public void NoteGoodConnection(string Callsign, bool Incoming = false)
        {
            // Examine channel call history
            ChannelStats objChan = GetChannelStats(Callsign);
            if (objChan != null && objChan.strCallsign != "")
            {
                objChan.intNumSuccess++;
            }
            else
            {
                objChan = new ChannelStats();
                objChan.strCallsign = Callsign;
                objChan.intNumSuccess = 1;
            }
            if (Incoming) { objChan.intNumIncoming++; }
            objChan.SetLastSuccess(DateTime.Now);
            objChan.SetLastCall(DateTime.Now);

            StoreChannelStats(objChan);     // Store to SQL database

            if (dicHistory.ContainsKey(Callsign))
            {
                dicHistory[Callsign] = objChan;
            }
            else
            {
                dicHistory.Add(Callsign, objChan);
            }
        }
        /// <summary>
        /// Adds a failed connection attempt to a channel station's call statistics
        /// Creates the channel history record if it is missing
        /// </summary>
        /// <param name="Callsign"></param>
        public void NoteFailedConnection(string Callsign)
        {
            ChannelStats objChan = GetChannelStats(Callsign);
            if (objChan != null)
            {
                objChan.intNumFail++;
            }
            else
            {
                objChan = new ChannelStats();
                objChan.strCallsign = Callsign;
                objChan.intNumFail = 1;
            }
            objChan.SetLastFail(DateTime.Now);
            objChan.SetLastCall(DateTime.Now);

            StoreChannelStats(objChan);

            if (dicHistory.ContainsKey(Callsign))
            {
                dicHistory[Callsign] = objChan;
            }
            else
            {
                dicHistory.Add(Callsign, objChan);
            }
        }
        /// <summary>
        /// Removes records with last call date older than intExpirationDays from the routing location
        /// Both dictionary variable dicHistory and the call history records in the database are affected
        /// </summary>
        /// <returns></returns>
        public bool ExpireCallHistory()
        {
            // Call the SQL database to remove expired call records
            bool blnBack = m_objSQLdatabase.CallHistoryExpire(intExpirationDays);

            //--- Copy unexpired channel stat records to a list

            List<ChannelStats> lstKeepers = new List<ChannelStats>();
            foreach (KeyValuePair<string, ChannelStats> objCall in dicHistory)
            {
                if ((DateTime.Now - objCall.Value.GetLastCall()).TotalDays < intExpirationDays)
                {
                    lstKeepers.Add(objCall.Value);
                }
            }

            //--- Clear the dictionary and rebuild

            dicHistory.Clear();
            foreach (ChannelStats objNew in lstKeepers)
            {
                dicHistory.Add(objNew.strCallsign, objNew);
            }

            return blnBack;
        }
        /// <summary>
        /// Stores test call statistics and reads them back for software testing purposes.
        /// </summary>
        /// <returns></returns>
        public int TestCallHistory()
        {
            ChannelStats objChan = new ChannelStats();
            objChan.strCallsign = "N0CALL";
            objChan.intNumFail = 1;
            objChan.intNumSuccess = 3;
            objChan.SetLastCall(DateTime.Now);
            objChan.SetLastFail(DateTime.Now);
            bool blnStore = StoreChannelStats(objChan);
            phs(blnStore.ToString());

            ChannelStats objB = GetChannelStats("N0CALL");

            blnStore = StoreChannelStats(objChan);
            phs(blnStore.ToString());

            return objB.intNumSuccess;
        }
        private ChannelStats GetChannelStats(string Callsign)
        {
            string strChan = m_objSQLdatabase.CallHistoryFind(Callsign);
            if (strChan == null || strChan == "")
            {
                return null;
            }

            ChannelStats objBack = WinlinkInterop.JsonSerializer<ChannelStats>.DeSerialize(strChan);
            return objBack;
        }
        private bool StoreChannelStats(ChannelStats objChannel)
        {
            if (objChannel.strCallsign == "")
            {
                return false;
            }

            // Get JSON serialized text representation of the ChannelStats object
            string strChan = WinlinkInterop.JsonSerializer<ChannelStats>.Serialize(objChannel);
            if (strChan == null || strChan == "")
            {
                return false;
            }

            // Store to SQL database
            bool blnBack = m_objSQLdatabase.CallHistoryStore(objChannel.strCallsign, strChan);
            return blnBack;
        }
        #endregion

        #region *** ROUTING PARAMETER METHODS ***

        public void SetWebServiceKey(string strKey)
        {
            strWebServiceKey = strKey;
            if (m_objWL2KInterop != null)
            {
                m_objWL2KInterop.SetWebServiceKey(strKey);
            }
        }
        public void SetMPSAccessCode(string strAccessCode)
        {
            strMPSAccessCode = strAccessCode;
            if (m_objWL2KInterop != null)
            {
                m_objWL2KInterop.SetMPSAccessCode(strAccessCode);
            }
        }
        public void SetAccountAccessCode(string strAccessCode)
        {
            strAccountAccessCode = strAccessCode;
            if (m_objWL2KInterop != null)
            {
                m_objWL2KInterop.SetAccountAccessCode(strAccessCode);
            }
        }
        public void SetPasswordAccessCode(string strAccessCode)
        {
            strPasswordAccessCode = strAccessCode;
            if (m_objWL2KInterop != null)
            {
                m_objWL2KInterop.SetPasswordAccessCode(strAccessCode);
            }
        }
        public void SetMessageAccessCode(string strAccessCode)
        {
            strMessageAccessCode = strAccessCode;
            if (m_objWL2KInterop != null)
            {
                m_objWL2KInterop.SetMessageAccessCode(strAccessCode);
            }
        }
        public void SetUseOldVoacap(bool blnUseOld)
        {
        }
        public void ForceRmsRouting(string strRMS)
        {
            strForceRmsRouting = strRMS;
        }

        /// <summary>
        /// Test forced override propagation in hybrid routing
        /// </summary>
        /// <param name="blnOverride"></param>
        public void SetOverridePropagation(bool blnOverride)
        {
            blnOverridePropagation = blnOverride;
        }

        /// <summary>
        /// Used for software debugging
        /// </summary>
        /// <param name="blnDebug"></param>
        public void SetDebugMode(bool blnDebug)
        {
            blnDebugMode = blnDebug;
        }

        public bool SetIntParameter(string strParameter, int intValue)
        {
            switch (strParameter.ToUpper())
            {
                case "SFI": m_dblSFI = intValue; break;
                case "RF POWER": m_intRFpower = intValue; break;
                case "REQUIRED SNR": m_intRequiredSNR = intValue; break;
                case "MAX DELAY HOURS": m_intMaxDelayHours = intValue; break;
                case "MIN AUTO PATH QUALITY": m_intMinAutoPathQuality = intValue; break;
                case "MIN AUTO PATH RELIABILITY": m_intMinAutoPathReliability = intValue; break;
                case "MAX HOPS": m_intMaxHops = intValue; break;
                case "MAX_TRANSIT_HOURS": m_dblMaxTransitHours = intValue; break;
                case "MIN PACTOR MODE": m_intMinPactorMode = intValue; break;
                case "MAX PACTOR MODE": m_intMaxPactorMode = intValue; break;
                case "MAX MPS": m_intMaxMPS = intValue; break;
                case "PROPAGATION SLEEP": m_intPropagationSleep = intValue; break;
                case "MAX CALL HISTORY BIAS": m_intMaxCallHistoryBias = intValue; break;
                default: return false;
            }

            return true;
        }
        public bool SetDoubleParameter(string strParameter, double dblValue)
        {
            switch (strParameter.ToUpper())
            {
                case "SFI": m_dblSFI = dblValue; break;
                case "SFI PROPORTION": m_dblSFIproportion = dblValue; break;
                case "MULTIPATH TOLERANCE": m_dblMultipathTolerance = dblValue; break;
                case "MULTIPATH DELAY": m_dblMultipathDelay = dblValue; break;
                case "HOP DELAY AUTO": m_dblHopDelayAuto = dblValue; break;
                case "HOP DELAY MANUAL": m_dblHopDelayManual = dblValue; break;
                case "HOP DELAY COLOCATED": m_dblHopDelayCoLocated = dblValue; break;
                case "HOP DELAY PREVIOUS PATH": m_dblHopDelayPreviousPath = dblValue; break;
                case "HOP DELAY EXTRA": dblHopDelayExtra = dblValue; break;
                case "ALT PATH DELAY": m_dblAltPathDelay = dblValue; break;
                case "VARA SPEED FACTOR": m_dblVaraSpeedFactor = dblValue; break;
                default: return false;
            }

            return true;
        }
        public bool SetBoolParameter(string strParameter, bool blnValue)
        {
            switch (strParameter.ToUpper())
            {
                case "AUTOMATIC PATH ADJUSTMENT": m_blnAutomaticPathAdjustment = blnValue; break;
                case "USE SUPPLEMENTAL MPS": m_blnUseSupplementalMPS = blnValue; break;
                case "USE OLD VOACAP":
                    break;   // No effect
                default: return false;
            }
            return true;
        }
        public bool SetStringParameter(string strParameter, string strValue)
        {
            switch (strParameter.ToUpper())
            {
                case "SITE CALLSIGN":
                    m_strSiteCallsign = strValue;
                    break;
                case "PROGRAM FOLDER":
                    m_strProgramDirectory = strValue; break;
                case "DATA FOLDER":
                    m_strDataDirectory = strValue; break;
                case "LOGS FOLDER":
                    m_strLogsDirectory = strValue; break;
                case "ITSHFBC FOLDER":
                    m_strITSHFBCDirectory = strValue; break;
                case "RADIO FORWARDING HOURS":
                    m_strRadioForwardingHours = strValue; break;
                case "COLOCATED RMS":
                    //--- CoLocated relay stations go here for Winlink Hybrid Network
                    m_strCoLocatedRMS = strValue;
                    if (m_strSiteCallsign != "" && m_dicCoLocatedRMS != null)
                    {
                        if (m_dicCoLocatedRMS.ContainsKey(m_strSiteCallsign))
                        {
                            m_dicCoLocatedRMS.Remove(m_strSiteCallsign);
                        }
                        if (strValue != "")
                        {
                            List<string> lstRMS = new List<string>();
                            var parts = strValue.Split(new char[] { ';' });

                            foreach (string strRMS in parts)
                            {
                                if (strRMS != "")
                                {
                                    lstRMS.Add(strRMS);
                                }
                            }
                            if (lstRMS.Count > 0)
                            {
                                m_dicCoLocatedRMS.Add(m_strSiteCallsign, lstRMS);
                            }
                        }
                    }

                    break;

                default: return false;
            }

            return true;
        }
        public int GetIntParameter(string strParameter)
        {
            int intBack;
            switch (strParameter.ToUpper())
            {
                case "SFI": intBack = (int)m_dblSFI; break;
                case "RF POWER": intBack = m_intRFpower; break;
                case "REQUIRED SNR": intBack = m_intRequiredSNR; break;
                case "MAX DELAY HOURS": intBack = m_intMaxDelayHours; break;
                case "MIN AUTO PATH QUALITY": intBack = m_intMinAutoPathQuality; break;
                case "MIN AUTO PATH RELIABILITY": intBack = m_intMinAutoPathReliability; break;
                case "MAX HOPS": intBack = m_intMaxHops; break;
                case "MAX_TRANSIT_HOURS": intBack = Convert.ToInt32(m_dblMaxTransitHours); break;
                case "MIN PACTOR MODE": intBack = m_intMinPactorMode; break;
                case "MAX PACTOR MODE": intBack = m_intMaxPactorMode; break;
                case "MAX MPS": intBack = m_intMaxMPS; break;
                default: intBack = -1; break;
            }

            return intBack;
        }
        public double GetDoubleParameter(string strParameter)
        {
            double dblBack;
            switch (strParameter.ToUpper())
            {
                case "SFI": dblBack = m_dblSFI; break;
                case "SFI PROPORTION": dblBack = m_dblSFIproportion; break;
                case "MULTIPATH TOLERANCE": dblBack = m_dblMultipathTolerance; break;
                case "MULTIPATH DELAY": dblBack = m_dblMultipathDelay; break;
                case "HOP DELAY AUTO": dblBack = m_dblHopDelayAuto; break;
                case "HOP DELAY MANUAL": dblBack = m_dblHopDelayManual; break;
                case "HOP DELAY COLOCATED": dblBack = m_dblHopDelayCoLocated; break;
                case "HOP DELAY PREVIOUS PATH": dblBack = m_dblHopDelayPreviousPath; break;
                case "HOP DELAY EXTRA": dblBack = dblHopDelayExtra; break;
                case "ALT PATH DELAY": dblBack = m_dblAltPathDelay; break;
                case "VARA SPEED FACTOR": dblBack = m_dblVaraSpeedFactor; break;
                default: dblBack = -1; break;
            }

            return dblBack;
        }
        public bool GetBoolParameter(string strParameter)
        {
            bool blnBack;
            switch (strParameter.ToUpper())
            {
                case "AUTOMATIC PATH ADJUSTMENT": blnBack = m_blnAutomaticPathAdjustment; break;
                case "USE SUPPLEMENTAL MPS": blnBack = m_blnUseSupplementalMPS; break;
                case "USE OLD VOACAP": blnBack = false; break;
                default: blnBack = false; break;
            }
            return blnBack;
        }
        public string GetStringParameter(string strParameter)
        {
            string strBack;
            switch (strParameter.ToUpper())
            {
                case "PROGRAM FOLDER": strBack = m_strProgramDirectory; break;
                case "DATA FOLDER": strBack = m_strDataDirectory; break;
                case "LOGS FOLDER": strBack = m_strLogsDirectory; break;
                case "ITSHFBC FOLDER": strBack = m_strITSHFBCDirectory; break;
                default: strBack = ""; break;
            }

            return strBack;
        }

        public void SetProgramFolder(string strProgramFolder)
        {
            m_strProgramDirectory = strProgramFolder;
        }
        #endregion

        #region *** Propagation Matrix Methods ***

        /// <summary>
        /// Locates the folder holding the propagation and supporting data
        /// </summary>
        /// <param name="strDataFolder"></param>
        public void SetDataFolder(string strDataFolder)
        {
            m_strDataDirectory = strDataFolder;
            if (!Directory.Exists(m_strDataDirectory))
            {
                Directory.CreateDirectory(m_strDataDirectory);
            }
        }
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
        /// Returns standardized UTC date text based on local clock at remote site that is robust to compare
        /// </summary>
        /// <param name="dttDate"></param>
        /// <returns></returns>
        public string FormatStandardDate(DateTime dttDate)
        {
            string strDate = dttDate.ToString("yyyy-MM-dd-HH:mm:ss");

            // This expression should be unnecessary since Winlink mailbox filenames only use ':'
            strDate = strDate.Replace('.', ':');

            return strDate;
        }
        /// <summary>
        /// Registers an RMS Relay (Hybrid Network) station by serializing the inputs,
        /// adding a UTC timestamp stating the current date & time of the local machine,
        /// and submitting the result as a network parameter to the designated Client callsign.
        /// </summary>
        /// <param name="strCallsign"></param>
        /// <param name="strVersion"></param>
        /// <param name="strOptions"></param>
        /// <param name="strServiceCodes"></param>
        /// <param name="strGridSquare"></param>
        /// <returns></returns>
        public string RegisterRMSRelay(string strCallsign, string strPassword, string strVersion, string strOptions, string strServiceCodes, string strGridSquare)
        {
            if (strCallsign == "" || strVersion == "" || strOptions == "" || strServiceCodes == "")
            {
                return "Error: Some parameter values are missing";
            }

            strServiceCodes = strServiceCodes.Replace("ROUTINGTEST", "").Trim();
            string strValue = FormatStandardDate(DateTime.UtcNow)
                            + "|" + strVersion
                            + "|" + strOptions
                            + "|" + strServiceCodes
                            + "|" + strGridSquare;

            string strBack = SetNetworkParameter(strCallsign, strPassword, "RMSRelayVersion", strValue);
            return strBack;
        }
        /// <summary>
        /// Registers the allowed frequencies of a callsign as a network parameter
        /// </summary>
        /// <param name="strCallsign"></param>
        /// <param name="strFrequencies"></param>
        /// <returns></returns>
        public string RegisterAllowedFrequencies(string strCallsign, string strPassword, string strFrequencies)
        {
            string strBack = "";

            strBack = SetNetworkParameter(strCallsign, strPassword, "AllowFreq", strFrequencies);
            return strBack;
        }
        /// <summary>
        /// Registers the excluded frequencies of a callsign as a network parameter
        /// </summary>
        /// <param name="strCallsign"></param>
        /// <param name="strFrequencies"></param>
        /// <returns></returns>
        public string RegisterExcludedFrequencies(string strCallsign, string strPassword, string strFrequencies)
        {
            string strBack = "";

            // Register callsign frequency exclusions with Clients even if through CMS web service

            strBack = SetNetworkParameter(strCallsign, strPassword, "ExFreq", strFrequencies);
            return strBack;
        }
        /// <summary>
        /// Registers the Pactor 3 frequencies of a callsign as a network parameter
        /// </summary>
        /// <param name="strCallsign"></param>
        /// <param name="strFrequencies"></param>
        /// <returns></returns>
        public string RegisterP3Frequencies(string strCallsign, string strPassword, string strFrequencies)
        {
            string strBack = "";

            strBack = SetNetworkParameter(strCallsign, strPassword, "P3Freq", strFrequencies);
            return strBack;
        }
        /// <summary>
        /// Registers the excluded RMS callsigns of a callsign as a network parameter
        /// </summary>
        /// <param name="strCallsign"></param>
        /// <param name="strRMS"></param>
        /// <returns></returns>
        public string RegisterExcludedRMS(string strCallsign, string strPassword, string strRMS)
        {
            string strBack = "";

            strBack = SetNetworkParameter(strCallsign, strPassword, "ExRMS", strRMS);
            return strBack;
        }
        /// <summary>
        /// Registers network parameter to Client for Hybrid Network Routing
        /// </summary>
        /// <param name="strCallsign"></param>
        /// <param name="strPassword"></param>
        /// <param name="strParam"></param>
        /// <param name="strValue"></param>
        /// <returns></returns>
        public string SetNetworkParameter(string strCallsign, string strPassword,string strParam, string strValue)
        {
            if (m_blnUseLocalDatabase)
            {
                m_objSQLdatabase.SetNetworkParameter(strCallsign, strParam, strValue);
            }

            bool blnRetVal = m_objWL2KInterop.SetNetworkParameter(strCallsign, strPassword,
                strParam, strValue);
            
            if (!blnRetVal)
            {
                return "Error setting network parameter";
            }

            return "";
        }
        /// <summary>
        /// Returns all registered RMS Relay programs and the last registration date seen
        /// to allow members of the Hybrid Network to verify program version installation.
        /// Key is RMS Relay callsign
        /// </summary>
        /// <param name="strSiteCallsign"></param>
        /// <returns></returns>
        public SortedDictionary<string, clsRMSRelayVersion> GetRMSRelayVersions(string strSiteCallsign)
        {
            clsRMSRelayVersion objNew = null;
            List<WinlinkServiceClasses.ParamRecord> rgParams;

            if (m_blnUseLocalDatabase)
            {
                rgParams = m_objSQLdatabase.GetAllNetworkParameters();
            }
            else
            {
                rgParams = m_objWL2KInterop.GetAllNetworkParameters();
            }
            if (rgParams == null)
            {
                return null;
            }

            SortedDictionary<string, clsRMSRelayVersion> dicBack
                = new SortedDictionary<string, clsRMSRelayVersion>();

            string strSid = "";
            string[] parts;
            foreach (WinlinkServiceClasses.ParamRecord objRec in rgParams)
            {
                if (objRec.Param == "RMSRelayVersion")
                {
                    strSid = objRec.Callsign;
                    parts = objRec.Value.Split(new char[] { '|' });
                    if (parts.Count() >= 4 && !dicBack.ContainsKey(strSid))
                    {
                        objNew = new clsRMSRelayVersion();
                        objNew.m_strCallsign = strSid;
                        objNew.m_dttLastTime = objRec.Timestamp;
                        objNew.m_strVersion = parts[1];
                        objNew.m_strOptions = parts[2];
                        objNew.m_strServiceCodes = parts[3];
                        dicBack.Add(strSid, objNew);
                    }
                }
            }

            return dicBack;

        }

        /// <summary>
        /// Makes the network parameters and program versions files.
        /// </summary>
        /// <param name="strSiteCallsign"></param>
        /// <param name="blnIncludeRMSRelayVersion"></param>
        /// <returns></returns>
        public string MakeNetworkParametersFile(string strSiteCallsign, bool blnIncludeRMSRelayVersion = false)
        {
            MatrixLog("Begin making network parameters file");
            m_blnMakingPropagationFiles = true;
            MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles.ToString());

            string strSid;
            string[] parts;
            double dblAgeDays;
            DateTime dttTimestamp;
            List<WinlinkServiceClasses.ParamRecord> rgParams;
            if (m_blnUseLocalDatabase)
            {
                rgParams = m_objSQLdatabase.GetAllNetworkParameters();
            }
            else
            {
                rgParams = m_objWL2KInterop.GetAllNetworkParameters();
            }
            if (rgParams == null)
            {
                m_blnMakingPropagationFiles = false;
                MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles.ToString());
                MatrixLog("Unable to connect to CMS");
                return "Unable to access a CMS";
            }

            if (!m_blnUseLocalDatabase && m_objSQLdatabase != null)
            {
                //--- Clear notification flags in case we re-see a client message not acquired
                m_objSQLdatabase.DeleteNetworkParameter("*", "PendingMessageNotification");
            }


            //--- Save copy of .ALLNETPARAM
            lstAllNetParam = new List<string>();

            //--Create StringBuilders for AllNetParam.dat, NetworkParameters.dat and ProgramVersions.dat
            StringBuilder sbALLNETPARAM = new StringBuilder();
            StringBuilder sb = new StringBuilder();
            StringBuilder sbPV = new StringBuilder();
            foreach (WinlinkServiceClasses.ParamRecord objRec in rgParams)
            {
                sbALLNETPARAM.AppendLine(objRec.Callsign + "^" + objRec.Param + "^" + objRec.Value);

                lstAllNetParam.Add(objRec.Callsign + "^" + objRec.Param + "^" + objRec.Value);
            }
            try
            {
                File.WriteAllText(m_strDataDirectory + "AllNetParam.dat", sbALLNETPARAM.ToString());
            }
            catch
            {
                MatrixLog("Unable to create AllNetParam.dat file");
            }

            //--- Build Versions DB
            dicRelayProgramVersions = new SortedDictionary<string, string>();

            foreach (WinlinkServiceClasses.ParamRecord objRec in rgParams)
            {
                if (objRec.Param == "RMSRelayVersion" && !blnIncludeRMSRelayVersion)  // Optionally exclude RMS Relay Version from network parameter file
                {
                    dttTimestamp = objRec.Timestamp;
                    strSid = objRec.Callsign;
                    parts = objRec.Value.Split(new char[] { '|' });
                    if (parts.Count() >= 3)
                    {
                        string strOptions = parts[2];
                        dblAgeDays = (DateTime.UtcNow.Subtract(dttTimestamp)).TotalDays;

                        if (!dicRelayProgramVersions.ContainsKey(strSid))
                        {
                            dicRelayProgramVersions.Add(strSid, objRec.Value);
                        }

                        if (dblAgeDays < intRMSExpirationDays     // Relay registration is not expired for routing messages
                            && strOptions.Length >= 2
                            && !strSid.Contains('-')    // Do not include SSID RMS Relay
                            && strOptions[0] == '*'   // RMS is publicly available
                            && strOptions[1] != 'C')  // RMS is not dedicated for client CMS access
                        {
                            //--- Remove added SMTP test RMS options so that network behaves as if they went away
                            string strParam = objRec.Value.Replace("ROUTINGTEST", "").Trim();
                            sbPV.AppendLine(objRec.Callsign + "$" + objRec.Param + "$" + strParam.Replace('|', ';'));
                        }
                    }
                }
                else if (objRec.Param == "PendingMessageNotification" && !m_blnUseLocalDatabase)
                {
                    m_objSQLdatabase.RegisterPendingMessageNotification(objRec.Callsign, objRec.Value);
                }
                else
                {
                    sb.AppendLine(objRec.Callsign + "$" + objRec.Param + "$" + objRec.Value.Replace('|', ';'));
                }
            }

            MatrixLog("Write NetworkParameters.dat file");

            //--- Write to file, OPTIONALLY FILTERED

            string strFilePath = m_strDataDirectory + "NetworkParameters.dat";
            try
            {
                if (File.Exists(strFilePath))
                {
                    File.Delete(strFilePath);
                }
                File.WriteAllText(strFilePath, sb.ToString());
            }
            catch  //--- Failure probably because file is in use due to write interleave
            {
                m_blnMakingPropagationFiles = false;
                MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles.ToString());
                MatrixLog("Unable to create NetworkParameters.dat file");

                return "Unable to create " + strFilePath;
            }

            MatrixLog("Write ProgramVersions.dat file");

            //--- Write to file
            strFilePath = m_strDataDirectory + "ProgramVersions.dat";
            try
            {
                if (File.Exists(strFilePath))
                {
                    File.Delete(strFilePath);
                }
                File.WriteAllText(strFilePath, sbPV.ToString());
            }
            catch //--- Failure probably because file is in use due to write interleave
            {
                m_blnMakingPropagationFiles = false;
                MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles.ToString());
                MatrixLog("Unable to write ProgramVersions.dat file");

                return "Unable to create " + strFilePath;
            }

            MatrixLog("Finished making network parameters files");

            m_blnMakingPropagationFiles = false;
            MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles.ToString());

            return "";
        }

        /// <summary>
        /// Gets list of RMSs for hybrid network RMS
        /// </summary>
        /// <param name="strSiteCallsign"></param>
        /// <returns></returns>
        public Dictionary<string, string> GetHybridRMSList(string strSiteCallsign)
        {
            List<WinlinkServiceClasses.ParamRecord> rgParams;

            if (m_blnUseLocalDatabase)
            {
                rgParams = m_objSQLdatabase.GetAllNetworkParameters();
            }
            else
            {
                rgParams = m_objWL2KInterop.GetAllNetworkParameters();
            }
            if (rgParams == null)
            {
                return null;
            }

            Dictionary<string, string> dicBack = new Dictionary<string, string>();
            string strParam;
            string strCallsign;
            string strOptions;
            DateTime dttTimestamp;
            double dblAgeDays;
            string[] parts;
            var USCulture = CultureInfo.InvariantCulture;
            foreach (WinlinkServiceClasses.ParamRecord objRec in rgParams)
            {
                strParam = objRec.Param;
                if (strParam == "RMSRelayVersion")
                {
                    parts = objRec.Value.Split(new char[] { '|' });
                    if (parts.Count() >= 3)
                    {
                        dttTimestamp = objRec.Timestamp;
                        strCallsign = objRec.Callsign;
                        string strVersion = parts[1];
                        strOptions = parts[2];
                        dblAgeDays = (DateTime.UtcNow.Subtract(dttTimestamp)).TotalDays;

                        if (dblAgeDays < intRMSExpirationDays     // Relay registration is not expired for client machine hybrid routing
                            && strOptions.Length >= 2
                            && !strCallsign.Contains('-')    // Don't include SSID RMS  Relay
                            && strOptions[0] == '*'   // RMS is publicly available
                            && strOptions[1] != 'C'   // RMS is not dedicated for client CMS access
                            && !dicBack.ContainsKey(strCallsign))
                        {
                            dicBack.Add(strCallsign, strOptions.Substring(1));
                        }
                    }
                }
            }

            return dicBack;
        }
        #endregion

        #endregion

        #endregion
    }
}
