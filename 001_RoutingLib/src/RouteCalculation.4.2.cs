/*
 * Builds propagation tables between RMS stations, and from this site to the RMS-to-CMS channel
 * list, and turns a Relay options string into status text. MakePropagationMatrix first loads
 * network parameters, program versions, forwarding settings and the channel list. It then filters
 * channel pairs by protocol, blocking, frequency limits, service codes and Pactor levels, and
 * collects 24 hourly quality;reliability entries per channel from ComputeHourlyPropagation. It
 * calls MakeRMStoCMS after loading the dvoa library and before freeing it, then writes
 * PropagationMatrix.dat and RMSForwarding.txt. LoadRMSForwarding reads that forwarding format back
 * into m_dicForwardingProtocols, and m_blnMakingPropagationMatrix stays set for the whole build.
 */
using System;
using System.IO;
using System.Text;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Linq;


namespace RoutingLib
{
    public partial class RouteCalculation
    {
        #region Relay Options

        /// <summary>
        /// Appends a readable description of a Relay options string to sbStatus, one indented line
        /// per character position. Nothing at all is appended unless the string starts with '*' and
        /// has at least two characters. Letters the switches do not know are echoed as they are.
        /// Example: "*NACMNNN" gives Normal - Require Internet, Automatic HF forwarding, Forward to
        /// a CMS, Manual, No. It skips the primary/secondary lines because positions 6 and 7 are
        /// 'N', and reports synchronization as No because there is no ninth character.
        /// </summary>
        private void InterpretRelayOptions(StringBuilder sbStatus, string strOptions)
        {
            if (strOptions.Length >= 2 && strOptions[0] == '*')
            {
                // A 'C' in position 1 means closed, and only that one sentence is written. It uses
                // Append, not AppendLine, so no newline follows it.
                if (strOptions[1] == 'C')
                {
                    sbStatus.Append("     RMS Relay is not running (closed).");
                }
                else
                {
                    // An open Relay whose string is shorter than eight characters produces no
                    // output, because the switches below index positions 1 through 7 directly.
                    if (strOptions.Length >= 8)
                    {
                        // Decipher the options field of Relay
                        sbStatus.Append("     Operating mode: ");
                        // Position 1 holds the operating mode letter.
                        switch (strOptions[1])
                        {
                            case 'N':
                                sbStatus.AppendLine("Normal - Require Internet");
                                break;
                            case 'L':
                                sbStatus.AppendLine("Radio-only local message hub");
                                break;
                            case 'H':
                                sbStatus.AppendLine("Hold in local database until Internet is available");
                                break;
                            case 'R':
                                sbStatus.AppendLine("Only accept radio-only connections if no Internet");
                                break;
                            case 'P':
                                sbStatus.AppendLine("Network post office");
                                break;
                            default:
                                sbStatus.AppendLine(strOptions[1] + "");
                                break;
                        }

                        sbStatus.Append("     HF Message Forwarding: ");
                        // Position 2 holds the HF forwarding letter. 'N' here means something
                        // different from 'N' in position 1.
                        switch (strOptions[2])
                        {
                            case 'A':
                                sbStatus.AppendLine("Hybrid network - Automatic forwarding");
                                break;
                            case 'M':
                                sbStatus.AppendLine("Hybrid network - Manual forwarding");
                                break;
                            case 'N':
                                sbStatus.AppendLine("Do not forward via HF");
                                break;
                            default:
                                sbStatus.AppendLine(strOptions[2] + "");
                                break;
                        }

                        sbStatus.Append("     Message forwarding: ");
                        // Position 3 holds the general message forwarding letter.
                        switch (strOptions[3])
                        {
                            case 'N':
                                sbStatus.AppendLine("No forwarding");
                                break;
                            case 'C':
                                sbStatus.AppendLine("Forward to a CMS");
                                break;
                            case 'R':
                                sbStatus.AppendLine("Forward through Hybrid Network");
                                break;
                            default:
                                sbStatus.AppendLine(strOptions[3] + "");
                                break;
                        }

                        sbStatus.Append("     Enable forwarding to a CMS: ");
                        // Position 4 holds the CMS forwarding enable letter, as Automatic, Manual
                        // or No.
                        switch (strOptions[4])
                        {
                            case 'A':
                                sbStatus.AppendLine("Automatic");
                                break;
                            case 'M':
                                sbStatus.AppendLine("Manual");
                                break;
                            case 'N':
                                sbStatus.AppendLine("No");
                                break;
                            default:
                                sbStatus.AppendLine(strOptions[4] + "");
                                break;
                        }

                        sbStatus.Append("     Download messages from a CMS via radio for local users: ");
                        // Position 5 holds the letter for downloading CMS messages by radio for
                        // local users.
                        switch (strOptions[5])
                        {
                            case 'A':
                                sbStatus.AppendLine("Automatic");
                                break;
                            case 'M':
                                sbStatus.AppendLine("Manual");
                                break;
                            case 'N':
                                sbStatus.AppendLine("No");
                                break;
                            default:
                                sbStatus.AppendLine(strOptions[5] + "");
                                break;
                        }

                        // This operating mode is no longer used by Relay
                        if (strOptions[6] == 'P' || strOptions[7] == 'S')
                        {
                            // This block runs only when position 6 is 'P' or position 7 is 'S'.
                            // Once it runs, both positions are printed, including a value that is
                            // 'N'. These two lines are appended without the five-space indent that
                            // the other lines use.
                            sbStatus.Append("Primary RMS in radio-only mode: ");
                            switch (strOptions[6])
                            {
                                case 'N':
                                    sbStatus.AppendLine("No");
                                    break;
                                case 'P':
                                    sbStatus.AppendLine("Yes");
                                    break;
                                default:
                                    sbStatus.AppendLine(strOptions[6] + "");
                                    break;
                            }
                            sbStatus.Append("Secondary RMS in radio-only mode: ");
                            switch (strOptions[7])
                            {
                                case 'N':
                                    sbStatus.AppendLine("No");
                                    break;
                                case 'S':
                                    sbStatus.AppendLine("Yes");
                                    break;
                                default:
                                    sbStatus.AppendLine(strOptions[7] + "");
                                    break;
                            }
                        }

                        // This crazy logic is necessary because some RMS options display is missing characters at end
                        sbStatus.Append("     Synchronize LAN/MESH networked RMS: ");
                        // Position 8 is optional. When the string is exactly eight characters
                        // long, synchronization is reported as No.
                        if (strOptions.Length >= 9)
                        {
                            switch (strOptions[8])
                            {
                                case 'N':
                                    sbStatus.AppendLine("No");
                                    break;
                                case 'Z':
                                    sbStatus.AppendLine("Yes");
                                    break;
                                default:
                                    sbStatus.AppendLine(strOptions[8] + "");
                                    break;
                            }

                        }
                        else
                        {
                            sbStatus.AppendLine("No");
                        }

                    }
                }
            }
        }
        #endregion

        #region Make Propagation Matrix

        // This computes the propagation matrix between RMS stations after loading the network parameters,
        // program versions, forwarding protocols and channel list.

        public string MakePropagationMatrix(string strSiteCallsign, string strServiceCodes, string strSiteOptions)
        {
            // Each counter records how many channel checks were excluded for one reason. The
            // counters are only logged as statistics at the end and do not affect the output.
            int intBlockCount = 0;
            int intFreqBlockCount = 0;
            int intServiceCodeCount = 0;
            int intProtocolCount = 0;
            int intPactorFreqCount = 0;
            int intMinPropCount = 0;
            int intProtocolFlags = 0;
            int intSendingRMSsupportedProtocols = 0;
            string strSendingService;
            string strReceiveService;
            string strRetval;
            string strErrorMessage;
            string strLogDebug;
            string[] strFields;
            PropOverride[] objPropOverride = null;
            PropOverride objPO;

            // chanInfo maps "service@frequency@mode" to the channel's grid square, hours, options
            // and service code. For example, "RMS1@7103500@3" is one channel. rmsInfo below maps
            // each service name to its grid square.
            SortedDictionary<string, ReceivingChannel> chanInfo = new SortedDictionary<string, ReceivingChannel>();  // Using a sorted dictionary, messed up some later queries
            SortedDictionary<string, ReceivingRMS> rmsInfo = new SortedDictionary<string, ReceivingRMS>();

            // Starts a fresh matrix log for this run. Every later MatrixLog call writes to it.
            NewMatrixLog();
            MatrixLog("");
            MatrixLog("---------------------------------------------------------------------------");
            MatrixLog("----  Begin making the propagation matrix for " + strSiteCallsign + " at " + FormatStandardDate(DateTime.UtcNow) + " UTC  ----");

            // Verify the existence of the required DLL
            strSendingService = m_strProgramDirectory + "dvoa.dll";
            // The dvoa.dll check happens before m_blnMakingPropagationMatrix is set, so these
            // early returns have no flag to reset.
            try
            {
                if (!File.Exists(strSendingService))
                {
                    MatrixLog("Error: The dvoa.dll propagation prediction engine is not installed in " + strSendingService);
                    return "The dvoa.dll propagation prediction engine is not installed in " + strSendingService;
                }
            }
            catch (Exception ex)
            {
                MatrixLog("Exception finding dvoa.dll: " + ex.Message);
                return "The dvoa.dll propagation prediction engine is not installed in " + strSendingService;
            }

            // The build is refused while the input files are still being created. This return also
            // comes before this method sets its own flag.
            if (m_blnMakingPropagationFiles)
            {
                MatrixLog("The files needed for the propagation matrix are currently being created");
                return "The files needed for the propagation matrix are currently being created";
            }

            // Each return from here on first sets the flag back to false. The success path also
            // clears it before reloading the matrix.
            m_blnMakingPropagationMatrix = true;   // This function takes several minutes to execute. Set indicator to keep all threads from using the data files
            MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix);

            MatrixLog("Loading network parameters");
            // Failures loading network parameters, program versions or the channel list end the
            // build with a bracketed prefix that names the step that failed.
            strRetval = LoadNetworkParameters(strSiteCallsign, strSiteOptions, "");
            if (strRetval != "")
            {
                m_blnMakingPropagationMatrix = false;
                MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix);
                return "[LoadNetworkParameters] " + strRetval;
            }
            MatrixLog("Load ProgramVersions.dat file");
            strRetval = LoadProgramVersions(strSiteCallsign, strSiteOptions, strServiceCodes);
            if (strRetval != "")
            {
                MatrixLog("Error loading ProgramVersons.dat: " + strRetval);
                m_blnMakingPropagationMatrix = false;  // This function takes several minutes to execute. Set indicator to keep all threads from using the data files
                MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix);
                return "[LoadProgramVersions] " + strRetval;
            }
            MatrixLog("Load RMSForwarding.txt file");
            // A failure here is only logged. Any entries already in m_dicForwardingProtocols are
            // kept, and the channel loop below adds to them.
            strRetval = LoadRMSForwarding();
            if (strRetval != "")
            {
                MatrixLog("Error loading RMSForwarding file: " + strRetval);
            }
            MatrixLog("Load Channels.txt file");
            // On success this fills m_lstChans, which the next loop reads and then discards.
            strRetval = LoadChannelList(strSiteCallsign);              // This has the final list of channels after removing bad ones (in AllChannels.dat)
            if (strRetval != "")
            {
                MatrixLog("Error loading AllChannels.dat file: " + strRetval);
                m_blnMakingPropagationMatrix = false;  // This function takes several minutes to execute. Set indicator to keep all threads from using the data files
                MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix);
                return "[LoadChannelList] " + strRetval;
            }

            // Build the send receive matrix for the RMS stations by looking for every channel we can use and adding it to one of two
            // sorted structures.

            MatrixLog("Build a dictionary for channels");

            // Each channel line is pipe-separated as service|grid|frequency|mode|hours|service
            // code|options. Lines with fewer than seven fields are skipped. A non-numeric mode
            // field makes Convert.ToInt32 throw.
            foreach (string strLine in m_lstChans)
            {
                string[] strFlds = strLine.Split('|');
                if (strFlds.Length >= 7)
                {
                    strReceiveService = strFlds[0];
                    string strGridsquare = strFlds[1];
                    string strFreqString = strFlds[2];
                    int intProtocolMode = Convert.ToInt32(strFlds[3]);
                    int intProtocols = ChannelModeToProtocol(intProtocolMode);
                    // A channel whose protocol bits have no overlap with intSupportedProtocols is
                    // dropped completely. It also adds nothing to the forwarding protocol flags.
                    if ((intProtocols & intSupportedProtocols) != 0)  // We can call this RMS service
                    {
                        int intPactorMode = intProtocolMode;

                        string strHours = strFlds[4];
                        string strServiceCodeX = strFlds[5];
                        string strOptions = strFlds[6];

                        // If the same service, frequency and mode appear more than once, only the
                        // first line's grid, hours, options and service code are kept. The hours
                        // text is trimmed and its commas are removed before it is stored.
                        string strIndex = strReceiveService + "@" + strFreqString + "@" + intPactorMode;
                        if (!chanInfo.ContainsKey(strIndex))
                        {
                            ReceivingChannel objChannel = new ReceivingChannel();
                            objChannel.intPactorMode = intPactorMode;
                            objChannel.strGridsquare = strGridsquare;
                            objChannel.strHours = strHours.Trim().Replace(",", "");
                            objChannel.strOptions = strOptions;
                            objChannel.strServiceCode = strServiceCodeX;

                            chanInfo.Add(strIndex, objChannel);
                        }

                        // The protocol bits are ORed per service. For example, a Pactor channel
                        // (1) followed by a VARA channel (16) leaves m_ProtocolChannels at 17.
                        if (m_dicForwardingProtocols.ContainsKey(strReceiveService) == true)
                        {
                            ForwardingProtocols objFP = m_dicForwardingProtocols[strReceiveService];
                            objFP.m_ProtocolChannels |= intProtocols;   // Indicate the presence of a channel for this protocol at this RMS
                        }
                        else
                        {
                            ForwardingProtocols objFP = new ForwardingProtocols();
                            objFP.m_ProtocolChannels = intProtocols;
                            m_dicForwardingProtocols.Add(strReceiveService, objFP);
                        }
                    }
                }
            }
            // The raw list is released once chanInfo and the forwarding flags hold everything that
            // is needed.
            m_lstChans = null;   // Discard the list, no longer needed

            MatrixLog("Create a dictionary of RMS");

            // Builds one ReceivingRMS per distinct service in chanInfo. Its grid square comes from
            // the first key, in sort order, for that service.
            foreach (String strIndex in chanInfo.Keys)  // This is just a list of stations we can receive
            {
                strFields = strIndex.Split('@');
                strReceiveService = strFields[0];
                string strGridsquare = chanInfo[strIndex].strGridsquare;
                if (rmsInfo.ContainsKey(strReceiveService) == false)
                {
                    ReceivingRMS objRMS = new ReceivingRMS();
                    objRMS.strGridsquare = strGridsquare;
                    rmsInfo.Add(strReceiveService, objRMS);
                }
            }

            // Initialize the Dvoa prediction tool
            pDll = LoadLibrary(m_strProgramDirectory + "dvoa.dll");
            // pDll holds the handle from LoadLibrary until it is freed after the loop or on a
            // prediction error. The exported Predict entry point is wrapped in the Predict
            // delegate.
            pAddressOfFunctionToCall = GetProcAddress(pDll, "Predict");
            PredictFunction = (Predict)Marshal.GetDelegateForFunctionPointer(pAddressOfFunctionToCall, typeof(Predict));
            // The sunspot number is derived from the stored solar flux values before any
            // prediction is made.
            m_dblSunSpotNumber = m_objWL2KInterop.GetSSN(m_dblSFI, m_dblSFIproportion);

            MatrixLog("Call MakeRMStoCMS");

            // MakeRMStoCMS runs while the dvoa library is loaded. Its failure is only logged, and
            // the RMS-to-RMS matrix is still built.
            strRetval = MakeRMStoCMS(strSiteCallsign, strServiceCodes);
            if (strRetval != "")
            {
                MatrixLog("MakeRMStoCMS error: " + strRetval);
            }

            MatrixLog("Start computing propagation estimates between RMS");
            // Now start computing propagation between RMS
            StringBuilder sbTextOut = new StringBuilder();
            // sbTmp holds the single output line being assembled for the current receiver/sender
            // pair. strSendingService2 names the sender of that line, and is empty when no line is
            // open.
            StringBuilder sbTmp = new StringBuilder();
            string strSendingService2 = "";
            // The outer loop visits each receiving RMS in sorted order. intProtocolFlags and the
            // maximum Pactor level are looked up once per receiver.
            foreach (string strRMSService in rmsInfo.Keys)   // This is a receiving RMS service name
            {
                intProtocolFlags = GetRMSProtocols(strRMSService);
                int intThisRMSmaxPactorFwd = GetRMSMaxPactorFwdLevel(strRMSService);

                ReceivingRMS objR = rmsInfo[strRMSService];
                string strReceiverGridsquare = objR.strGridsquare;

                // Run through the entire list of channels where we can receive as the physical path
                bool blnPassFail = false; // Assume foward propagation is not possible
                // strPrevService is used only to write one log header each time the sending
                // service changes.
                string strPrevService = "";
                // The inner loop walks every channel in sorted key order. It relies on that order
                // to visit a sending service's channels one after another, so that one line per
                // pair can be built.
                foreach (string strKey in chanInfo.Keys)
                {
                    ReceivingChannel objC = chanInfo[strKey];
                    strFields = strKey.Split('@');
                    strSendingService = strFields[0];

                    // A station's own channels are never paired with itself.
                    if (strRMSService != strSendingService)
                    {
                        if (strSendingService != strPrevService)
                        {
                            MatrixLog("   " + strRMSService + " --> " + strSendingService);
                            strPrevService = strSendingService;
                        }

                        string strFreqString = strFields[1];
                        // The frequency string is divided by 1000 and formatted with three
                        // decimals, so "7103500" becomes "7103.500". That text is what gets
                        // compared with override frequencies later.
                        double dblFC = (ConvertStringToDouble(strFreqString) / 1000.0);
                        strLogDebug = dblFC.ToString("0.000");

                        // Blocking is checked in both directions. A pair blocked either way is
                        // counted once and skips all later tests.
                        if (RMScanConnect(strRMSService, strSendingService) == false)
                        {
                            MatrixLog("     --  " + strRMSService + " Blocks " + strSendingService);
                            intBlockCount = intBlockCount + 1;
                        }
                        else if (RMScanConnect(strSendingService, strRMSService) == false)
                        {
                            MatrixLog("     --  " + strSendingService + " Blocks " + strRMSService);
                            intBlockCount = intBlockCount + 1;
                        }
                        else
                        {
                            // Check if this channel is inside a do-not-use region for the receiving RMS
                            int intModeTmp = objC.intPactorMode;
                            // The mode's signal width is passed to the frequency restriction
                            // check. Both the receiver and then the sender must return an empty
                            // message for the channel to continue.
                            double dblReceiveSignalWidth = GetModeSignalWidth(intModeTmp);
                            strErrorMessage = RMSFrequencyOK(strRMSService, strFreqString, dblReceiveSignalWidth);
                            if (strErrorMessage != "")
                            {
                                MatrixLog("     --  Blocked frequency " + strLogDebug + " due to frequency restrictions by " + strRMSService + "  (" + strErrorMessage + ")");
                                intFreqBlockCount = intFreqBlockCount + 1;
                            }
                            else
                            {
                                // Check if this channel is inside a do-not-use region for the sending RMS
                                strErrorMessage = RMSFrequencyOK(strSendingService, strFreqString, dblReceiveSignalWidth);
                                if (strErrorMessage != "")
                                {
                                    MatrixLog("     --  Blocked frequency " + strLogDebug + " due to frequency restrictions by " + strSendingService + "  (" + strErrorMessage + ")");
                                    intFreqBlockCount = intFreqBlockCount + 1;
                                }
                                else
                                {
                                    string strF1 = objC.strGridsquare;
                                    int intPactorMode = objC.intPactorMode;

                                    string strHours = objC.strHours;
                                    string strOptions = objC.strOptions;
                                    string strServiceCode = objC.strServiceCode;

                                    dblFC = (ConvertStringToDouble(strFreqString) / 1000.0);
                                    strLogDebug = dblFC.ToString("0.000");

                                    // The channel's service code must match the receiving RMS's
                                    // service codes.
                                    if (RMSServiceCodeMatch(strRMSService, strServiceCode) == false)
                                    {
                                        MatrixLog("     --  " + strRMSService + " service codes (" + GetRMSServiceCodes(strRMSService) + ") do not match " + strSendingService + "-" + strLogDebug + " (" + strServiceCode + ")");
                                        intServiceCodeCount = intServiceCodeCount + 1;  // Statistics
                                    }
                                    else
                                    {
                                        // The channel's mode is converted to protocol bits, and
                                        // these must overlap the receiving RMS's allowed
                                        // protocols.
                                        intSendingRMSsupportedProtocols = ChannelModeToProtocol(intPactorMode);
                                        if ((intProtocolFlags & intSendingRMSsupportedProtocols) == 0)
                                        {
                                            intProtocolCount = intProtocolCount + 1;  // Statistics
                                            MatrixLog("     --  " + strRMSService + " allowed Relay protocol(s) " + ProtocolFlagsToNames(intProtocolFlags) + " does not match channel protocol " + strSendingService + "-" + strLogDebug + " " + ProtocolFlagsToNames(intSendingRMSsupportedProtocols));
                                        }
                                        else if (((intSendingRMSsupportedProtocols & 1) != 0) && MatchPactorLevels(strRMSService, strSendingService, dblFC, intPactorMode) == false)
                                        {
                                            // Input and output protocols are instead checked inside MatchPactorLevels
                                            intPactorFreqCount = intPactorFreqCount + 1;  // Statistics
                                        }
                                        else
                                        {
                                            // Minimum allowable path quality and reliability between these stations
                                            PathQualityClass objPQ;
                                            // The pair's minimum path quality and reliability
                                            // become the "quality;reliability" text in the line
                                            // header. The quality also sets the pass threshold
                                            // below.
                                            objPQ = MinAllowablePathQuality(strRMSService, strSendingService);
                                            string strLELtext = objPQ.m_intMinPathQuality.ToString() + ";" + objPQ.m_intMinPathReliability.ToString();  // Add reliability

                                            // Pactor negotiation level for these two stations at this frequency
                                            int intML;
                                            // For Pactor, the level is the smallest of each
                                            // station's maximum forwarding level and its
                                            // frequency-limited mode. Example: receiver max 4 with
                                            // frequency limit 3 gives 3, sender max 4 with limit 4
                                            // gives 4, so intML is 3.
                                            if ((intSendingRMSsupportedProtocols & 1) != 0)   // Pactor
                                            {
                                                int intCLmax = Math.Min(intThisRMSmaxPactorFwd, FreqPactorMode(strRMSService, dblFC));
                                                int intSendmax = Math.Min(GetRMSMaxPactorFwdLevel(strSendingService), FreqPactorMode(strSendingService, dblFC));
                                                intML = Math.Min(intCLmax, intSendmax);
                                            }
                                            else  // ARDOP and VARA don't have an equivalent to Pactor I,II,III or IV
                                            {
                                                intML = 9;
                                            }

                                            // When the first qualifying channel of a new sender
                                            // arrives, the previous pair's line is written only if
                                            // some hour passed. After that a new header is started
                                            // and the pass flag is reset.
                                            if (strSendingService != strSendingService2)
                                            {
                                                if (strSendingService2 != "")
                                                {
                                                    // Only add a send/receive to the list if we can get there
                                                    if (blnPassFail && sbTmp.Length > 0)
                                                    {
                                                        sbTextOut.AppendLine(sbTmp.ToString());
                                                    }
                                                    else
                                                    {
                                                        MatrixLog("     --  " + strRMSService + " no viable channels to get to " + strSendingService2);
                                                        intMinPropCount = intMinPropCount + 1;
                                                    }
                                                }

                                                sbTmp.Length = 0;
                                                // Header format is
                                                // receiver/sender!options!quality;reliability:level.
                                                // The options and level come from the first
                                                // qualifying channel of this sender.
                                                sbTmp.Append(strRMSService + "/" + strSendingService + "!" + strOptions + "!" + strLELtext + ":" + intML);
                                                strSendingService2 = strSendingService;
                                                blnPassFail = false;  // Assume foward propagation is not possible

                                                // Get any propagation overrides between this pair of stations
                                                if (m_dicPropOverride.ContainsKey(strRMSService + "/" + strSendingService))
                                                {
                                                    // The override array is indexed by hour, 0 to 23,
                                                    // and applies to every channel of this pair.
                                                    objPropOverride = m_dicPropOverride[strRMSService + "/" + strSendingService];
                                                }
                                                else
                                                {
                                                    objPropOverride = null;
                                                }
                                            }

                                            // Make the prediction call for this path between RMS stations
                                            string[] strArray = ComputeHourlyPropagation(strReceiverGridsquare, strF1, dblFC, strHours, out strErrorMessage);
                                            // A prediction error stops the whole build. The flag
                                            // is cleared and the library freed first, and nothing
                                            // is written to PropagationMatrix.dat.
                                            if (strErrorMessage != "")
                                            {
                                                m_blnMakingPropagationMatrix = false;  // This function takes several minutes to execute. Set indicator to keep all threads from using the data files
                                                MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix);
                                                if (pDll != IntPtr.Zero)
                                                {
                                                    FreeLibrary(pDll);
                                                    pDll = IntPtr.Zero;
                                                }
                                                return "[ComputeHourlyPropagation] " + strErrorMessage;
                                            }
                                            // Each channel adds the segment "@frequency#level="
                                            // followed by 24 hourly "quality;reliability" entries
                                            // separated by '|'.
                                            sbTmp.Append("@" + strFreqString + "#" + intML + "=");
                                            if (objPropOverride != null)
                                            {
                                                // Per hour, "Block" forces 0;0 and "Auto" keeps the
                                                // prediction. A frequency matching this channel's
                                                // formatted frequency replaces the prediction with
                                                // the override quality and an estimated reliability.
                                                // Any other frequency gives 0;0, so an override
                                                // confines that hour to one channel.
                                                for (int intX = 0; intX < 24; intX++)
                                                {
                                                    objPO = objPropOverride[intX];
                                                    string strTmp = strArray[intX];
                                                    if (objPO.strFrequency == "Block")
                                                    {
                                                        strTmp = "0;0";
                                                    }
                                                    else if (objPO.strFrequency == "Auto")
                                                    {
                                                        // Do nothing just leave the predicted value alone
                                                    }
                                                    else if (strLogDebug == objPO.strFrequency)
                                                    {
                                                        int intPathQuality = objPO.intPathQuality;
                                                        int intPathReliability = EstimatePathReliabilityFromQuality(intPathQuality);
                                                        strTmp = intPathQuality.ToString() + ";" + intPathReliability.ToString();
                                                    }
                                                    else
                                                    {
                                                        strTmp = "0;0";
                                                    }
                                                    string[] strHrly = strTmp.Split(';');
                                                    int intPQ = Convert.ToInt32(strHrly[0]);
                                                    // The pair passes if any hour, on any channel,
                                                    // reaches both the minimum quality less 5 and
                                                    // m_intMinAutoPathQuality. Example: with minimum 50
                                                    // and auto minimum 40, an hour at 46 passes and an
                                                    // hour at 44 does not.
                                                    if ((intPQ >= (objPQ.m_intMinPathQuality - 5)) && (intPQ >= m_intMinAutoPathQuality))
                                                    {
                                                        blnPassFail = true;
                                                    }
                                                    if (intX > 0)
                                                    {
                                                        sbTmp.Append("|");
                                                    }
                                                    sbTmp.Append(strTmp);
                                                }
                                            }
                                            else
                                            {
                                                // With no overrides the 24 predicted entries are
                                                // used as they are. The same pass test applies.
                                                for (int intX = 0; intX < 24; intX++)
                                                {
                                                    string strTmp = strArray[intX];
                                                    string[] strHrly = strTmp.Split(';');
                                                    int intPQ = Convert.ToInt32(strHrly[0]);
                                                    if ((intPQ >= (objPQ.m_intMinPathQuality - 5)) && (intPQ >= m_intMinAutoPathQuality))
                                                    {
                                                        blnPassFail = true;
                                                    }
                                                    if (intX > 0)
                                                    {
                                                        sbTmp.Append("|");
                                                    }
                                                    sbTmp.Append(strTmp);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                // Only add a send/receive to the list if we can get there
                if (strSendingService2 != "")
                {
                    // Writes the last open pair for this receiver, because the inner loop flushes
                    // a line only when it meets a new sender.
                    if (blnPassFail && sbTmp.Length > 0)
                    {
                        sbTextOut.AppendLine(sbTmp.ToString());
                    }
                    else
                    {
                        MatrixLog("     --  " + strRMSService + " no viable channels to get to " + strSendingService2);
                        intMinPropCount = intMinPropCount + 1;
                    }
                }

                // Resets the line buffer, pass flag and current sender so that nothing carries
                // over to the next receiver.
                sbTmp.Length = 0;
                blnPassFail = false;  // Assume foward propagation is not possible
                strSendingService2 = "";

                //End of This RMS service, on to the next one
            }

            // Logs how many checks were excluded at each filter stage.
            MatrixLog("Exclude due to blocking = " + intBlockCount);
            MatrixLog("Exclude due to frequency = " + intFreqBlockCount);
            MatrixLog("Exclude due to service codes = " + intServiceCodeCount);
            MatrixLog("Exclude due to protocol mismatch = " + intProtocolCount);
            MatrixLog("Exclude due to Pactor levels = " + intPactorFreqCount);
            MatrixLog("Exclude due to minimum propagation = " + intMinPropCount);

            MatrixLog("Write the propagation matrix to a file");

            // Give up the dvoa resource
            if (pDll != System.IntPtr.Zero)
            {
                // The library is freed before the files are written. It is no longer needed once
                // all predictions are made.
                FreeLibrary(pDll);
                pDll = System.IntPtr.Zero;
            }

            // Save the propagation matrix
            string strOutFile = m_strDataDirectory + "PropagationMatrix.dat";
            // Any old file is deleted before the new one is written. Failure ends the build, and
            // RMSForwarding.txt is then not rewritten.
            try
            {
                if (File.Exists(strOutFile) == true)
                {
                    File.Delete(strOutFile);
                }
                File.WriteAllText(strOutFile, sbTextOut.ToString());
            }
            catch
            {
                m_blnMakingPropagationMatrix = false;  // This function takes several minutes to execute. Set indicator to keep all threads from using the data files
                MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix);
                MatrixLog("Unable to create " + strOutFile);
                return "Unable to create " + strOutFile;
            }

            // Write RMSForwarding File
            StringBuilder sbOut = new StringBuilder();

            // Each line is written as service|AllowedProtocolsSpecified|channel letters|allowed
            // letters|VaraRegistered, the same layout that LoadRMSForwarding parses. Only bits 1
            // (P) and 16 (V) are written, so any other protocol bits are not saved.
            foreach (KeyValuePair<string, ForwardingProtocols> kvp in m_dicForwardingProtocols)
            {
                ForwardingProtocols objFP = kvp.Value;
                sbOut.Append(kvp.Key + "|" + objFP.m_AllowedProtocolsSpecified.ToString() + "|");
                if ((objFP.m_ProtocolChannels & 1) != 0)   // Pactor
                {
                    sbOut.Append("P");
                }
                if ((objFP.m_ProtocolChannels & 16) != 0)  // VARA
                {
                    sbOut.Append("V");
                }
                sbOut.Append("|");
                if ((objFP.m_ProtocolsAllowed & 1) != 0)
                {
                    sbOut.Append("P");
                }
                if ((objFP.m_ProtocolsAllowed & 16) != 0)
                {
                    sbOut.Append("V");
                }
                sbOut.Append("|" + objFP.m_VaraRegistered.ToString());
                sbOut.AppendLine();
            }
            strOutFile = m_strDataDirectory + "RMSForwarding.txt";
            try
            {
                if (File.Exists(strOutFile) == true)
                {
                    File.Delete(strOutFile);
                }
                File.WriteAllText(strOutFile, sbOut.ToString());
            }
            catch
            {
                m_blnMakingPropagationMatrix = false;  // This function takes several minutes to execute. Set indicator to keep all threads from using the data files
                MatrixLog("Set MakingPropagationMatrix = Writing forwarding propagation file");
                MatrixLog("Unable to create " + strOutFile);
                return "Unable to create " + strOutFile;
            }

            MatrixLog("----  Finished making the propagation matrix  ----");

            m_blnMakingPropagationMatrix = false;  // This function takes several minutes to execute. Set indicator to keep all threads from using the data files
            MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix);

            // Need to reload the propagation matrix in memory now or Relay will not know about certain recently added channels
            MatrixLog("Load the propagation matrix that was just created");
            // The new matrix is loaded into memory after the flag is cleared. A load failure is
            // returned as an error even though both files were already written.
            strRetval = LoadPropagationMatrix(strSiteCallsign, strServiceCodes, strSiteOptions);
            if (strRetval != "")
            {
                MatrixLog("Error loading propagation matrix: " + strRetval);
                return "[LoadPropagationMatrix] " + strRetval;
            }

            MatrixLog("Returning from MakePropagationMatrix");
            return "";
        }
        /// <summary>
        /// Returns true when the Pactor level ranges of strRMS1 and the sending channel, each
        /// capped by its own station's frequency-limited mode, can meet at this frequency. The
        /// first false result is logged with both stations' levels. strRMS1's range comes from its
        /// settings, while strRMS2's range comes from the channel mode intPactorMode2.
        /// </summary>
        private bool MatchPactorLevels(string strRMS1, string strRMS2, double dblFreq, int intPactorMode2)
        {
            // strRMS2  is the call of station operating the sending mode of a send-receive pair
            int intMinPactorFwdLevel1 = GetRMSMinPactorFwdLevel(strRMS1);
            int intMaxPactorFwdLevel1 = GetRMSMaxPactorFwdLevel(strRMS1);
            // Capping with Math.Min only lowers levels. For example, a station with max 4 that is
            // limited to 3 at this frequency gets a limited max of 3.
            int intMinPactorFwdLevel1Limited = Math.Min(intMinPactorFwdLevel1, FreqPactorMode(strRMS1, dblFreq));
            int intMaxPactorFwdLevel1Limited = Math.Min(intMaxPactorFwdLevel1, FreqPactorMode(strRMS1, dblFreq));

            int intMinPactorFwdLevel2 = GetMinPactorLevel(intPactorMode2);
            int intMaxPactorFwdLevel2 = GetMaxPactorLevel(intPactorMode2);
            int intMinPactorFwdLevel2Limited = Math.Min(intMinPactorFwdLevel2, FreqPactorMode(strRMS2, dblFreq));
            int intMaxPactorFwdLevel2Limited = Math.Min(intMaxPactorFwdLevel2, FreqPactorMode(strRMS2, dblFreq));

            // First test: strRMS1's uncapped minimum must not exceed the sender's capped maximum.
            // Example: minimum 3 against a sender capped at 2 fails.
            if (intMinPactorFwdLevel1 > intMaxPactorFwdLevel2Limited)
            {
                MatrixLog("     --  " + strRMS1 + " Pactor level minimum (" + intMinPactorFwdLevel1 + ") not compatible with frequency range restrictions for " + strRMS2 + " (" + intMaxPactorFwdLevel2Limited + ")");
                MatrixLog("         " + strRMS1 + " min pactor = " + intMinPactorFwdLevel1 + " max = " + intMaxPactorFwdLevel1 + " Freq limited pactor mode = " + intMaxPactorFwdLevel1Limited);
                MatrixLog("         " + strRMS2 + " min pactor = " + intMinPactorFwdLevel2 + " max = " + intMaxPactorFwdLevel2 + " Freq limited pactor mode = " + intMaxPactorFwdLevel2Limited);
                return false;
            }
            else if (intMinPactorFwdLevel2 > intMaxPactorFwdLevel1Limited)
            {
                // Second test, the mirror of the first: the channel mode's uncapped minimum must
                // not exceed strRMS1's capped maximum.
                MatrixLog("     --  " + strRMS2 + " Pactor level minimum (" + intMinPactorFwdLevel2 + ") not compatible with frequency range restrictions for " + strRMS1 + " (" + intMaxPactorFwdLevel1Limited + ")");
                MatrixLog("         " + strRMS1 + " min pactor = " + intMinPactorFwdLevel1 + " max = " + intMaxPactorFwdLevel1 + " Freq limited pactor mode = " + intMaxPactorFwdLevel1Limited);
                MatrixLog("         " + strRMS2 + " min pactor = " + intMinPactorFwdLevel2 + " max = " + intMaxPactorFwdLevel2 + " Freq limited pactor mode = " + intMaxPactorFwdLevel2Limited);
                return false;
            }
            else if (intMinPactorFwdLevel1Limited > intMaxPactorFwdLevel2Limited || intMinPactorFwdLevel2Limited > intMaxPactorFwdLevel1Limited)
            {
                // Third test: the two capped ranges must overlap. Each capped minimum must be no
                // greater than the other side's capped maximum.
                MatrixLog("     --  " + strRMS1 + " Pactor min/max (" + intMinPactorFwdLevel1Limited + "," + intMaxPactorFwdLevel1Limited + ") not compatible with " + strRMS2 + " (" + intMinPactorFwdLevel2Limited + "," + intMaxPactorFwdLevel2Limited + ")");
                MatrixLog("         " + strRMS1 + " min pactor = " + intMinPactorFwdLevel1 + " max = " + intMaxPactorFwdLevel1 + " Freq limited pactor mode = " + intMinPactorFwdLevel1Limited);
                MatrixLog("         " + strRMS2 + " min pactor = " + intMinPactorFwdLevel2 + " max = " + intMaxPactorFwdLevel2 + " Freq limited pactor mode = " + intMinPactorFwdLevel2Limited);
                return false;
            }
            // True only when none of the three tests rejected the pair.
            return true;
        }
        /// <summary>
        /// Returns an empty string on success, or a bracketed error. MakePropagationMatrix calls it
        /// after the dvoa library is loaded and after m_lstRMStoCMS and m_dicPropOverride are
        /// populated. It writes RMStoCMSchannels.txt with the accepted raw lines, and
        /// RMStoCMSpropagation.dat with one line per remote service in the same format as the RMS
        /// matrix, then calls LoadRMStoCMS.
        /// </summary>
        private string MakeRMStoCMS(string strSiteCallsign, string strSiteServiceCodes)
        {
            // Computes propagation between this station and the stations in the RMS to CMS channel list, writes
            // the channel and propagation files, then reloads the list into memory.

            int intML = 0;
            int intProtocolFlags;
            string strErrorMessage;
            string strRMScallsign;
            string[] strTokens;
            string strServiceName;
            string strFreqString;
            string[] strArray;
            string strTmp;
            string strLELtext;
            StringBuilder sbTextOut;
            StringBuilder sbTmp;
            PropOverride[] objPropOverride = null;
            PropOverride objPO;

            SortedDictionary<string, ReceivingChannel> chanInfo = new SortedDictionary<string, ReceivingChannel>();  // Using a sorted dictionary, messed up some later queries

            // Delete the existing channel and propagation files
            string strOutFile = m_strDataDirectory + "RMStoCMSchannels.txt";
            // Both output files are deleted first, and delete errors are ignored. A failure later
            // in the method therefore leaves no propagation file on disk.
            try
            {
                if (File.Exists(strOutFile) == true)
                {
                    File.Delete(strOutFile);
                }
                if (File.Exists(m_strDataDirectory + "RMStoCMSpropagation.dat") == true)
                {
                    File.Delete(m_strDataDirectory + "RMStoCMSpropagation.dat");
                }
            }
            catch
            {
            }

            // Build the list of channels we can use
            string strCmsGridsquare = "";

            StringBuilder sbChanOut = new StringBuilder();

            // Each line has the same seven-field pipe layout as the channel list. Lines with fewer
            // fields are skipped.
            foreach (string line in m_lstRMStoCMS)
            {
                string[] strFlds = line.Split('|');
                if (strFlds.Length >= 7)
                {
                    strRMScallsign = strFlds[0];
                    string strGridsquare = strFlds[1];
                    string strFreqStringLocal = strFlds[2];

                    // The line whose callsign equals this site supplies the site's own grid
                    // square. That grid is then the origin for every prediction below.
                    if (strRMScallsign == strSiteCallsign)
                    {
                        strCmsGridsquare = strGridsquare;
                    }
                    int intProtocolMode = Convert.ToInt32(strFlds[3]);
                    int intProtocols = ChannelModeToProtocol(intProtocolMode);
                    // A channel is accepted only if its protocol is supported, its service code
                    // matches the site's codes, the frequency passes the site's restrictions, and
                    // the site is not blocked from the remote station.
                    if ((intProtocols & intSupportedProtocols) != 0) // Send/Receive channel of a mode we can operate
                    {
                        int intPactorMode = intProtocolMode;

                        if (MatchServiceCodes(strSiteServiceCodes, strFlds[5]) == true)
                        {
                            double dblReceiveSignalWidth = GetModeSignalWidth(intPactorMode);
                            strErrorMessage = RMSFrequencyOK(strSiteCallsign, strFreqStringLocal, dblReceiveSignalWidth);
                            if (strErrorMessage == "")
                            {
                                // Check if the sending or receiving RMS are blocked from connecting up
                                if (RMScanConnect(strSiteCallsign, strRMScallsign) == true)
                                {
                                    string strHours = strFlds[4];
                                    string strOptions = strFlds[6];
                                    strServiceName = strRMScallsign + "@" + strFreqStringLocal + "@" + intPactorMode;
                                    // A repeated service, frequency and mode keeps the first line.
                                    // Only that first line is copied to the channel file.
                                    if (!chanInfo.ContainsKey(strServiceName))
                                    {
                                        ReceivingChannel objChannel = new ReceivingChannel();
                                        objChannel.intPactorMode = intPactorMode;
                                        objChannel.strGridsquare = strGridsquare;
                                        objChannel.strHours = strHours.Trim().Replace(",", "");
                                        objChannel.strOptions = strOptions;

                                        chanInfo.Add(strServiceName, objChannel);

                                        // Output the line to the file of good ones
                                        sbChanOut.AppendLine(line);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // The list is released here, so the raw RMS-to-CMS lines are no longer available after
            // this call.
            m_lstRMStoCMS = null;  // Discard the list, no longer needed as of now.

            try
            {
                if (File.Exists(strOutFile) == true)
                {
                    File.Delete(strOutFile);
                }
                File.WriteAllText(strOutFile, sbChanOut.ToString());
            }
            catch (Exception ex)
            {
                MatrixLog("[MakeRMStoCMS] Cannot create " + strOutFile + "  (" + ex.Message + ")");
                return "[MakeRMStoCMS] Cannot create " + strOutFile;
            }

            // Protocols are limited to those this site allows. The list read above was only
            // limited to protocols the program supports.
            intProtocolFlags = GetRMSProtocols(strSiteCallsign);   // Need to limit to protocols that our site can use, not the whole kit and caboodle
            // Without the site's own grid square no prediction can be made. The channel file has
            // already been written by this point.
            if (strCmsGridsquare == "")
            {
                return "[MakeRMStoCMS] Cannot find propgation information for our station";
            }
            if (File.Exists(m_strProgramDirectory + "dvoa.dll") == false)
            {
                return "[MakeRMStoCMS] Cannot locate dvoa.dll propagation prediction engine";
            }

            // Now start computing propagation between RMS
            sbTextOut = new StringBuilder();
            sbTmp = new StringBuilder();
            string strPrevCMS = "";
            // The sorted key order puts each service's channels together, which lets one output
            // line per service be built.
            foreach (string strKey in chanInfo.Keys)
            {
                ReceivingChannel objC = chanInfo[strKey];
                strTokens = strKey.Split('@');
                strServiceName = strTokens[0];
                // The site's own channels are skipped.
                if (strSiteCallsign != strServiceName)
                {
                    strFreqString = strTokens[1];
                    // Blocking is checked in both directions here, while the filtering loop above
                    // checked only site-to-remote.
                    if (RMScanConnect(strSiteCallsign, strServiceName) == true && RMScanConnect(strServiceName, strSiteCallsign) == true)
                    {
                        int intMode = objC.intPactorMode;
                        double dblReceiveSignalWidth = GetModeSignalWidth(intMode);
                        strErrorMessage = RMSFrequencyOK(strSiteCallsign, strFreqString, dblReceiveSignalWidth);

                        if (strErrorMessage == "")
                        {
                            string strF1 = objC.strGridsquare;
                            int intPactorMode = objC.intPactorMode;
                            string strHours = objC.strHours;
                            string strOptions = objC.strOptions;

                            int intSendingRMSsupportedProtocols = ChannelModeToProtocol(intPactorMode);
                            // The channel's protocol must overlap this site's allowed protocols.
                            if ((intProtocolFlags & intSendingRMSsupportedProtocols) != 0)
                            {
                                int intMinPactorLevel = GetMinPactorLevel(intPactorMode);
                                int intMaxPactorLevel = GetMaxPactorLevel(intPactorMode);
                                double dblFreq = (ConvertStringToDouble(strFreqString) / 1000.0);
                                string strLogDebug = dblFreq.ToString("0.000");
                                // Example: site frequency mode 4 and remote mode 3 give intMLout
                                // 3. With m_intMaxPactorMode 4, intMaxPactor is 3. A channel with
                                // min 1 and max 3 and a site minimum of 2 passes every test, and
                                // intML becomes min(3,3) = 3.
                                int intMLout = Math.Min(FreqPactorMode(strSiteCallsign, dblFreq), FreqPactorMode(strServiceName, dblFreq));
                                int intMaxPactor = Math.Min(m_intMaxPactorMode, intMLout);

                                bool blnUsePactorMode = true;
                                if (((intSendingRMSsupportedProtocols & 1) != 0))   // Pactor
                                {
                                    // The Pactor channel is skipped if the site's minimum or the
                                    // channel's minimum exceeds the frequency limit, if the site's
                                    // minimum exceeds the channel's maximum, or if the capped
                                    // maximum is below the channel's minimum.
                                    if ((m_intMinPactorMode > intMLout) || (intMinPactorLevel > intMLout) || (m_intMinPactorMode > intMaxPactorLevel) || (intMaxPactor < intMinPactorLevel))
                                    {
                                        blnUsePactorMode = false;
                                    }
                                    else
                                    {
                                        intML = Math.Min(intMaxPactor, intMaxPactorLevel);
                                    }
                                }
                                else  // ARDOP and VARA don't have an equivalent to Pactor I,II,III or IV, so pass any negotiation rates
                                {
                                    // Non-Pactor channels always use 9 as their level.
                                    intML = 9;
                                }

                                if (blnUsePactorMode)
                                {
                                    // MinLinkPath returns the quality;reliability header text
                                    // directly, where the RMS matrix builds it from a
                                    // PathQualityClass.
                                    strLELtext = MinLinkPath(strSiteCallsign, strServiceName);

                                    // Unlike the RMS matrix, there is no pass test here. Every
                                    // service with a usable channel gets a line, even if every
                                    // hour predicts 0;0.
                                    if (strServiceName != strPrevCMS)
                                    {
                                        // Close the previous line
                                        if (strPrevCMS != "")
                                        {
                                            sbTextOut.AppendLine(sbTmp.ToString());
                                        }

                                        // Start a new line
                                        sbTmp.Length = 0;
                                        sbTmp.Append(strSiteCallsign + "/" + strServiceName + "!" + strOptions + "!" + strLELtext + ":" + intML);
                                        strPrevCMS = strServiceName;

                                        // Get any propagation overrides between this pair of stations
                                        if (m_dicPropOverride.ContainsKey(strSiteCallsign + "/" + strServiceName))
                                        {
                                            objPropOverride = m_dicPropOverride[strSiteCallsign + "/" + strServiceName];
                                        }
                                        else
                                        {
                                            objPropOverride = null;
                                        }
                                    }

                                    // Make the prediction call for this path between RMS/CMS stations
                                    strArray = ComputeHourlyPropagation(strCmsGridsquare, strF1, dblFreq, strHours, out strErrorMessage);
                                    // A prediction error returns at once and nothing is saved. The
                                    // caller only logs it and later frees the library itself.
                                    if (strErrorMessage != "")
                                    {
                                        return "[MakeRMStoCMS] " + strErrorMessage;
                                    }
                                    sbTmp.Append("@" + strFreqString + "#" + intML + "=");

                                    if (objPropOverride != null)
                                    {
                                        // Include temporary overrides when needed
                                        for (int intX = 0; intX < 24; intX++)
                                        {
                                            // Overrides follow the same rules as the RMS matrix:
                                            // "Block" gives 0;0, "Auto" keeps the prediction, a
                                            // matching frequency gives the override quality with
                                            // estimated reliability, and any other frequency gives
                                            // 0;0.
                                            objPO = objPropOverride[intX];
                                            strTmp = strArray[intX];
                                            if (objPO.strFrequency == "Block")
                                            {
                                                strTmp = "0;0";
                                            }
                                            else if (objPO.strFrequency == "Auto")
                                            {
                                                // Do nothing just leave the predicted value alone
                                            }
                                            else if (strLogDebug == objPO.strFrequency)
                                            {
                                                int intPathQuality = objPO.intPathQuality;
                                                int intPathReliability = EstimatePathReliabilityFromQuality(intPathQuality);
                                                strTmp = intPathQuality.ToString() + ";" + intPathReliability.ToString();
                                            }
                                            else
                                            {
                                                strTmp = "0;0";
                                            }
                                            if (intX > 0)
                                            {
                                                sbTmp.Append("|");
                                            }
                                            sbTmp.Append(strTmp);
                                        }
                                    }
                                    else
                                    {
                                        // No overrides, just add the 24 predictions
                                        for (int intX = 0; intX < 24; intX++)
                                        {
                                            // Without overrides the 24 predicted entries are
                                            // copied unchanged, separated by '|'.
                                            if (intX > 0)
                                            {
                                                sbTmp.Append("|");
                                            }
                                            sbTmp.Append(strArray[intX]);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // Writes the last service's line, which the loop never closes itself.
            if (sbTmp.Length > 0)
            {
                sbTextOut.AppendLine(sbTmp.ToString());
            }

            // Save the output
            strOutFile = m_strDataDirectory + "RMStoCMSpropagation.dat";
            try
            {
                if (File.Exists(strOutFile) == true)
                {
                    File.Delete(strOutFile);
                }
                // The file is written and then reloaded into memory. An exception from
                // LoadRMStoCMS is reported as the same "Unable to create" error.
                File.WriteAllText(strOutFile, sbTextOut.ToString());
                LoadRMStoCMS();
            }
            catch
            {
                MatrixLog("[MakeRMStoCMS] Unable to create " + strOutFile);
                return "[MakeRMStoCMS] Unable to create " + strOutFile;
            }
            return "";
        }
        #endregion

        #region Load Data Files
        /// <summary>
        /// Reads RMSForwarding.txt into m_dicForwardingProtocols and returns an empty string on
        /// success. A missing file returns an error without logging, while a read exception is
        /// logged.
        /// </summary>
        private string LoadRMSForwarding()
        {
            string[] strLines;
            string strOutFile = m_strDataDirectory + "RMSForwarding.txt";
            try
            {
                if (File.Exists(strOutFile) == false)
                {
                    return "Unable to open " + strOutFile;
                }
                strLines = File.ReadAllLines(strOutFile);
            }
            catch
            {
                MatrixLog("Unable to open " + strOutFile);
                return "Unable to open " + strOutFile;
            }

            // The dictionary is created only if it does not exist yet, so entries added earlier
            // stay in place.
            if (m_dicForwardingProtocols == null)
            {
                m_dicForwardingProtocols = new Dictionary<string, ForwardingProtocols>();
            }

            string[] strFields;
            foreach (string strLine in strLines)
            {
                strFields = strLine.Split('|');
                // Lines with fewer than four fields are skipped. A service that is already present
                // is neither replaced nor merged, so the first entry wins. Field 1 is parsed with
                // Convert.ToBoolean, matching the "True" or "False" text the writer produces.
                if (strFields.Length >= 4 && m_dicForwardingProtocols.ContainsKey(strFields[0]) == false)
                {
                    ForwardingProtocols objFP = new ForwardingProtocols();
                    objFP.m_AllowedProtocolsSpecified = Convert.ToBoolean(strFields[1]);
                    // The letter tests use the LINQ Contains on the string's characters. P sets
                    // bit 1 and V sets bit 16, in both the channel and the allowed fields.
                    if (strFields[2].Contains('P'))   // Pactor
                    {
                        objFP.m_ProtocolChannels |= 1;
                    }
                    if (strFields[2].Contains('V'))   // VARA
                    {
                        objFP.m_ProtocolChannels |= 16;
                    }
                    if (strFields[3].Contains('P'))
                    {
                        objFP.m_ProtocolsAllowed |= 1;
                    }
                    if (strFields[3].Contains('V'))
                    {
                        objFP.m_ProtocolsAllowed |= 16;
                    }
                    // The fifth field is optional. Without it, m_VaraRegistered keeps whatever
                    // value a new ForwardingProtocols has.
                    if (strFields.Length >= 5)
                    {
                        objFP.m_VaraRegistered = Convert.ToBoolean(strFields[4]);
                    }
                    m_dicForwardingProtocols.Add(strFields[0], objFP);
                }
            }
            return "";
        }
        #endregion
    }
}
