/*
 * Turns channel and forwarding settings into routing tables for one gateway site.
 * LoadRMSForwarding and LoadChannelList read the forwarding-protocol and channel files into shared
 * lists and dictionaries. MakeRMStoCMS then filters those channels, predicts hourly path quality
 * and reliability for each one, and writes RMStoCMSchannels.txt and RMStoCMSpropagation.dat. Each
 * prediction goes through GetPathQualityIndicesFast, which gives short paths a fixed value or
 * sends a JSON query from CreateDVOACapQuery to the engine and parses its SNR and REL lines into a
 * 24-hour table. LoadChannelList must run before MakeRMStoCMS, which consumes m_lstRMStoCMS and
 * sets it to null, and m_dicForwardingProtocols must be loaded before GetRMSProtocols is called.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Diagnostics;
using System.Threading;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        /// <summary>
        /// Decides whether two stations can share a Pactor level on one frequency and logs the
        /// reason when they cannot. Station 1's range comes from its stored forwarding levels,
        /// station 2's from the channel's Pactor mode, and each is capped by FreqPactorMode for
        /// that station and frequency. Example: station 1 has min 3 and max 4, and station 2 has
        /// mode max 4 but a frequency level of 2, so intMaxFreq2 = 2; since 3 &gt; 2 the first
        /// check returns false.
        /// </summary>
        private bool MatchPactorLevels(string strRMS1, string strRMS2, double dblFreq, int intPactorMode2)
        {
            int intMin1 = GetRMSMinPactorFwdLevel(strRMS1);
            int intMax1 = GetRMSMaxPactorFwdLevel(strRMS1);
            // Both the minimum and the maximum are capped by the frequency-limited level, so a low
            // frequency limit pulls the whole usable range down.
            int intMinFreq1 = Math.Min(intMin1, FreqPactorMode(strRMS1, dblFreq));
            int intMaxFreq1 = Math.Min(intMax1, FreqPactorMode(strRMS1, dblFreq));

            int intMin2 = GetMinPactorLevel(intPactorMode2);
            int intMax2 = GetMaxPactorLevel(intPactorMode2);
            int intMinFreq2 = Math.Min(intMin2, FreqPactorMode(strRMS2, dblFreq));
            int intMaxFreq2 = Math.Min(intMax2, FreqPactorMode(strRMS2, dblFreq));

            // Station 1's unrestricted minimum must not exceed the highest level station 2 can
            // reach on this frequency.
            if( intMin1 > intMaxFreq2)
            {
                MatrixLog("     --  " + strRMS1 + " Pactor level minimum (" + intMin1.ToString() + ") not compatible with frequency range restrictions for " + strRMS2 + " (" + intMaxFreq2.ToString() + ")");
                MatrixLog("         " + strRMS1 + " min pactor = " + intMin1.ToString() + " max = " + intMax1.ToString() + " Freq limited pactor mode = " + intMaxFreq1.ToString());
                MatrixLog("         " + strRMS2 + " min pactor = " + intMin2.ToString() + " max = " + intMax2.ToString() + " Freq limited pactor mode = " + intMaxFreq2.ToString());

                return false;
            }

            // Mirror of the previous check, with the two stations swapped.
            if (intMin2 > intMaxFreq1)
            {
                MatrixLog("     --  " + strRMS2 + " Pactor level minimum (" + intMin2.ToString() + ") not compatible with frequency range restrictions for " + strRMS1 + " (" + intMaxFreq1.ToString() + ")");
                MatrixLog("         " + strRMS1 + " min pactor = " + intMin1.ToString() + " max = " + intMax1.ToString() + " Freq limited pactor mode = " + intMaxFreq1.ToString());
                MatrixLog("         " + strRMS2 + " min pactor = " + intMin2.ToString() + " max = " + intMax2.ToString() + " Freq limited pactor mode = " + intMaxFreq2.ToString());

                return false;
            }

            // The frequency-capped ranges must still overlap. The first two checks use
            // unrestricted minimums and this one uses capped minimums, so all three can reject on
            // different inputs.
            if (intMinFreq1 > intMaxFreq2)
            {
                MatrixLog("     --  " + strRMS1 + " Pactor min/max (" + intMinFreq1.ToString() + "," + intMaxFreq1.ToString() + ") not compatible with " + strRMS2 + " (" + intMinFreq2.ToString() + "," + intMaxFreq2.ToString() + ")");
                MatrixLog("         " + strRMS1 + " min pactor = " + intMin1.ToString() + " max = " + intMax1.ToString() + " Freq limited pactor mode = " + intMinFreq1.ToString());
                MatrixLog("         " + strRMS2 + " min pactor = " + intMin2.ToString() + " max = " + intMax2.ToString() + " Freq limited pactor mode = " + intMinFreq2.ToString());

                return false;
            }

            return true;
        }

        /// <summary>
        /// Runs in two steps and returns "" on success or an error message. Step 1 filters
        /// m_lstRMStoCMS down to channels the site can use, keyed by callsign, frequency and mode,
        /// and writes them to the channels file. Step 2 predicts 24 hours of quality and
        /// reliability for each kept channel and writes one propagation line per destination
        /// station. Then it reloads that file through LoadRMStoCMS. The site's own entry must be in
        /// the list, because the site grid square comes from it.
        /// </summary>
        private string MakeRMStoCMS(string strSiteCallsign, string strSiteServiceCodes)
        {
            int intPactorMode, intProtocol;
            int intPathQuality;
            int intPathReliability;

            string strFromCallsign;
            string strToCallsign;
            string strFromGridsquare;
            string strFrequency;
            string strHours;
            string strOptions;
            string strSiteGridSquare = "";
            string strError;
            double dblFrequency;
            string strFrequencyCompare;
            string strServiceCodes;
            string[] strArray;

            PropOverride[] lstPropOverride = null;
            PropOverride sPropOverride;

            // Keys have the form CALL@FREQUENCY@MODE, so a repeated channel is kept only once.
            // Because the sorted keys begin with the callsign, one station's channels stay
            // together, and step 2 relies on that to build one line per destination.
            SortedDictionary<string, ReceivingChannel> dicCMSRcvLnk = new SortedDictionary<string, ReceivingChannel>();

            //Erase old files
            string strRMStoCMSchannelsFilename = m_strDataDirectory + "RMStoCMSchannels.txt";
            string strRMStoCMSpropagationFilename = m_strDataDirectory + "RMStoCMSpropagation.dat";

            // Both output files are removed before any work starts, so a failure later in the run
            // leaves no stale table behind. Delete errors are ignored here.
            try
            {
                if (File.Exists(strRMStoCMSchannelsFilename))
                {
                    File.Delete(strRMStoCMSchannelsFilename);
                }
                if (File.Exists(strRMStoCMSpropagationFilename))
                {
                    File.Delete(strRMStoCMSpropagationFilename);
                }
            }
            catch { }
             
            //Step 1: Update the RMS to Winlink CMS channel options file based on our protocols forward allowed

            int intChannelCnt = 0;
            StringBuilder sb = new StringBuilder();
            // Each entry is a '|' separated record. Records with fewer than seven fields are
            // skipped without a message.
            foreach (string strRMStoCMSoption in m_lstRMStoCMS)
            {
                // Don't bail if no RMStoCMS entries qualify - that is OK

                string[] aOption = strRMStoCMSoption.Split('|');

            // Field indexes
            //  0 - site callsign
            //  1 - site gridsquare
            //  2 - frequency
            //  3 - pactormode
            //  4 - promgrammed rx start-end hours (24 style)
            //  5 - service codes
            //  6 - rms data

                if (aOption.Length >= 7)
                    {
                        strFromCallsign = aOption[0];
                        strFromGridsquare = aOption[1];
                        strFrequency = aOption[2];
                        strServiceCodes = aOption[5];
                        // A mode field that is not an integer throws here, and nothing in this
                        // method catches it.
                        intPactorMode = System.Convert.ToInt32(aOption[3]);


                        // The site's grid square is taken from its own channel record. If that
                        // record is filtered out later, the grid square is still recorded.
                        if( strFromCallsign == strSiteCallsign)
                        {
                            strSiteGridSquare = strFromGridsquare;
                        }

                        intProtocol = ChannelModeToProtocol(intPactorMode);

                        // Both conditions must hold: the channel's protocol bit must be among
                        // intSupportedProtocols, and the service codes must match the site's.
                        if (((intProtocol & intSupportedProtocols) != 0) && MatchServiceCodes(strSiteServiceCodes, strServiceCodes))
                        {
                            //Skip frequencies that we did not license

                            double dblSignalWidth = GetModeSignalWidth(intPactorMode);
                            // RMSFrequencyOK returns an empty string when the site may use this
                            // frequency with the mode's signal width.
                            if (RMSFrequencyOK(strSiteCallsign, strFrequency, dblSignalWidth) == "")
                            {
                               
                                {
                                        // Only the site-to-station direction is tested here. Step
                                        // 2 tests both directions again before predicting.
                                        if (RMScanConnect(strSiteCallsign, strFromCallsign))
                                        {
                                            strHours = aOption[4];
                                            strOptions = aOption[6];

                                            // The dedupe key is built as CALL@FREQUENCY@MODE. Step
                                            // 2 splits it on '@' to recover the callsign and the
                                            // frequency.
                                            strFrequencyCompare = strFromCallsign + "@" + strFrequency + "@" + intPactorMode.ToString();
                                            if (!dicCMSRcvLnk.ContainsKey(strFrequencyCompare))
                                            {
                                                ReceivingChannel DIC = new ReceivingChannel();
                                                DIC.intPactorMode = intPactorMode;
                                                DIC.strGridsquare = strFromGridsquare;
                                                // Commas are stripped from the hours, so a value
                                                // such as "08-17," becomes "08-17" in the form
                                                // CheckHours expects.
                                                DIC.strHours = strHours.Trim().Replace(",", "");
                                                DIC.strOptions = strOptions;

                                                dicCMSRcvLnk.Add(strFrequencyCompare, DIC);

                                                // The channels file gets the original record text of
                                                // every accepted channel, one per line.
                                                sb.AppendLine(strRMStoCMSoption);

                                                intChannelCnt++;
                                            }
                                        }
                                    
                                }
                            }
                        }
                    }
                }
            // The list is released once step 1 is done. A second call needs LoadChannelList to
            // rebuild it first, or the foreach above fails on null.
            m_lstRMStoCMS = null;

            // Purge and write the file
            try
            {
                // The file is deleted and rewritten even when no channel qualified, so an empty
                // file means no usable channels.
                if (File.Exists(strRMStoCMSchannelsFilename))
                {
                    File.Delete(strRMStoCMSchannelsFilename);
                }
                File.WriteAllText(strRMStoCMSchannelsFilename, sb.ToString());

            }
            catch (Exception Ex)
            {
                MatrixLog("[MakeRMStoCMS] Cannot create " + strRMStoCMSchannelsFilename + "  (" + Ex.Message + ")");
                return "[MakeRMStoCMS] Cannot create " + strRMStoCMSchannelsFilename;
            }

            // Trim the protocols we scan for to those the site can forward with
            int intForwardingProtocols = GetRMSProtocols(strSiteCallsign);

            //Step 2: Compute propagation from origin to all the channel destinations

            if (strSiteGridSquare == "")
            {
                // The channels file has already been written by this point, so only the
                // propagation table is missing when this returns.
                return "[MakeRMStoCMS] Cannot find propgation information for our station";
            }

            //Check to see if we have the prediction engine - if not then exit

            if (!File.Exists(m_strProgramDirectory + "dvoa.dll"))
            {
                // The engine library is only checked for here. The call itself goes through
                // PredictFunction inside GetPathQualityIndicesFast.
                return "[MakeRMStoCMS] Cannot locate dvoa.dll propagation prediction engine";
            }

            // sbHourlyPropagation holds the line for the current destination, and sbFromTo
            // collects the finished lines.
            StringBuilder sbHourlyPropagation = new StringBuilder();             // For the Propagation File
            StringBuilder sbFromTo = new StringBuilder();

            // From here on strFromCallsign tracks the destination of the line being built. An
            // empty value means no line has started yet.
            strFromCallsign = "";

            // The keys are visited in sorted order, so all channels of one station arrive one
            // after another.
            foreach (string strRMStoCMSChannel in (dicCMSRcvLnk.Keys))
            {
                ReceivingChannel DIC = dicCMSRcvLnk[strRMStoCMSChannel];

                strArray = strRMStoCMSChannel.Split('@');
                strToCallsign = strArray[0];

                //Don't bother computing route to self
                if( strToCallsign == strSiteCallsign)
                {
                    continue;
                }

                strFrequency = strArray[1];

                // Both stations must be allowed to connect to each other. If either direction is
                // refused, the channel produces no output.
                if (!RMScanConnect(strSiteCallsign, strToCallsign))
                {
                    continue;
                }
                if (!RMScanConnect(strToCallsign, strSiteCallsign))
                {
                    continue;
                }

                int receiverMode = DIC.intPactorMode;
                // The site's licence is checked again for this frequency, using the signal width
                // of the receiving station's mode.
                double rcvDurGuardTime = GetModeSignalWidth(receiverMode);
                if(RMSFrequencyOK(strSiteCallsign, strFrequency, rcvDurGuardTime) != "")
                {
                    continue;
                }

                intPactorMode = DIC.intPactorMode;       

                intProtocol = ChannelModeToProtocol(intPactorMode);
                strFromGridsquare = DIC.strGridsquare;
                strHours = DIC.strHours;
                strOptions = DIC.strOptions;
                int sendMin = GetMinPactorLevel(intPactorMode);
                int sendMax = GetMaxPactorLevel(intPactorMode);

                // The key text is divided by 1000. For example "14105000" becomes 14105.0, which
                // then feeds the Pactor lookups and the engine.
                dblFrequency =  ConvertStringToDouble(strFrequency) / 1000.00;
                // The reformatted text, here "14105.000", is what override frequencies are
                // compared against below.
                strArray[1] = dblFrequency.ToString("0.000");

                int intPactorForward = Math.Min(FreqPactorMode(strSiteCallsign, dblFrequency), FreqPactorMode(strToCallsign, dblFrequency));
                
                int intPactorForwardMode = Math.Min(m_intMaxPactorMode, intPactorForward);

                //**** Check for Pactor forwarding limitations

                if( (intForwardingProtocols & intProtocol) != 0)
                {
                    int intEffectiveSendLevel;

                    //If this is a Pactor send make sure we can support that
                    //Pactor protocol is explicitly 1

                    if ((intProtocol & 1) != 0 )
                    {
                        // The four checks drop channels where the levels cannot meet. Example:
                        // site level 4, destination level 3, so intPactorForward = 3; with
                        // m_intMaxPactorMode 4 the forward mode is 3, and with sendMin 2 and
                        // sendMax 4 none of the checks rejects.
                        if (m_intMinPactorMode > intPactorForward)
                        {
                            continue;
                        }

                        if (sendMin > intPactorForward)
                        {
                            continue;
                        }

                        if (m_intMinPactorMode > sendMax)
                        {
                            continue;
                        }

                        if (intPactorForwardMode < sendMin)
                        {
                            continue;
                        }

                        // In that example the effective level is min(3, 4) = 3, and it is written
                        // into both the line header and the channel segment.
                        intEffectiveSendLevel = Math.Min(intPactorForwardMode, sendMax);
                    }
                    else
                    {
                        // Channels that are not Pactor carry a fixed level of 9 in the output.
                        intEffectiveSendLevel = 9;
                    }

                    // If destination changed, start a new chain
                    if (strToCallsign != strFromCallsign)
                    {
                        // Terminate last chain and begin a new one
                        if (strFromCallsign != "")
                        {
                            // The finished line for the previous destination is stored, and the
                            // buffer is cleared for the next one.
                            sbFromTo.AppendLine(sbHourlyPropagation.ToString());
                            sbHourlyPropagation.Length = 0;
                        }

                        // The header reads SITE/DEST!options!minQ;minR:level. The options and
                        // level come from the destination's first channel in key order.
                        sbHourlyPropagation.Append(strSiteCallsign + "/" + strToCallsign + "!" + strOptions + "!" + MinLinkPath(strSiteCallsign, strToCallsign) + ":" + intEffectiveSendLevel.ToString());

                        strFromCallsign = strToCallsign;

                        // Station specific override propagation

                        if (m_dicPropOverride.ContainsKey(strSiteCallsign + "/" + strToCallsign))
                        {
                            // Overrides are looked up once per destination and then used for all
                            // of that destination's channels.
                            lstPropOverride = m_dicPropOverride[strSiteCallsign + "/" + strToCallsign];
                        }
                        else
                        {
                            lstPropOverride = null;
                        }
                    }

                    // The grid squares of both ends and the channel's hours window decide what the
                    // 24 entries contain.
                    string[] strPropagation = ComputeHourlyPropagation(strSiteGridSquare, strFromGridsquare, dblFrequency, strHours, out strError);
               
                    // Any prediction error ends the whole run, and no propagation file is written
                    // because it was deleted at the start.
                    if (strError != "")
                    {
                        return "[MakeRMStoCMS] " + strError;
                    }

                    // Each channel adds a segment of the form @FREQUENCY#level= followed by 24
                    // "quality;reliability" values separated by '|'.
                    sbHourlyPropagation.Append("@" + strFrequency + "#" + intEffectiveSendLevel.ToString() + "=");

                    if (lstPropOverride != null)
                    {
                        // The override array is indexed by hour 0–23 and must hold at least 24
                        // entries.
                        for (int iPropHr = 0; iPropHr < 24; ++iPropHr)
                        {
                            sPropOverride = lstPropOverride[iPropHr];
                            string strOut = strPropagation[iPropHr];

                            // "Block" forces zero for that hour. "Auto" keeps the prediction. Any
                            // other value names the one frequency allowed for that hour.
                            if (sPropOverride.strFrequency == "Block")
                            {
                                strOut = "0;0";
                            }
                            else if (sPropOverride.strFrequency != "Auto")
                            {

                                // The match is a text comparison with the "0.000" form set above.
                                // An override of "14105.000" matches only that exact text and
                                // replaces the prediction with the override quality and the
                                // reliability estimated from it.
                                if (strArray[1] == sPropOverride.strFrequency)
                                {
                                    intPathQuality = sPropOverride.intPathQuality;
                                    intPathReliability = EstimatePathReliabilityFromQuality(intPathQuality);
                                    strOut = intPathQuality.ToString() + ";" + intPathReliability.ToString();
                                }
                                else
                                {
                                    strOut = "0;0";
                                }
                            }

                            // The '|' separator goes before every hour except hour 0, so each
                            // segment has exactly 24 values.
                            if (iPropHr > 0)
                            {
                                sbHourlyPropagation.Append("|");
                            }

                            sbHourlyPropagation.Append(strOut);
                        }
                    }
                    else
                    {
                        // Without an override the 24 predicted values are copied unchanged.
                        for (int iPropHr = 0; iPropHr < 24; ++iPropHr)
                        {
                            if (iPropHr > 0)
                            {
                                sbHourlyPropagation.Append("|");
                            }

                            sbHourlyPropagation.Append(strPropagation[iPropHr]);
                        }
                    }
                }
            }

            //Terminate the last from-to propagation entry
            if (sbHourlyPropagation.Length > 0)
            {
                // The loop only stores a line when the destination changes, so the last
                // destination's line is added here.
                sbFromTo.AppendLine(sbHourlyPropagation.ToString());
            }


            //Write the propagation table
            // Purge any existing RMStoCMSpropagation.dat file first
            try
            {
                if (File.Exists(strRMStoCMSpropagationFilename))
                {
                    File.Delete(strRMStoCMSpropagationFilename);
                }
                // The table is reloaded right after writing, so the in-memory routes match the new
                // file.
                File.WriteAllText(strRMStoCMSpropagationFilename, sbFromTo.ToString());
                // An exception from LoadRMStoCMS is reported by the catch below as a failure to
                // create the file.
                LoadRMStoCMS();
            }
            catch
            {
                MatrixLog("[MakeRMStoCMS] Unable to create " + strRMStoCMSpropagationFilename);
                return "[MakeRMStoCMS] Unable to create " + strRMStoCMSpropagationFilename;
            }

            // An empty string is the success result that callers test for.
            return "";
        }

        // Load Forward Protocols Allowed
        private string LoadRMSForwarding()
        {
            // Reads RMSForwarding.txt, whose lines have the form callsign|specified|channel
            // letters|allowed letters|optional registered flag. Each line becomes protocol bit
            // masks, with P = 1 and V = 16. Returns "" on success or an error message when the
            // file is missing or unreadable.
            string[] strOptions;

            string strRMSForwardingFilename = m_strDataDirectory + "RMSForwarding.txt";

            try
            {
                if (!File.Exists(strRMSForwardingFilename))
                {
                    return "Unable to open " + strRMSForwardingFilename;
                }
                strOptions = File.ReadAllLines(strRMSForwardingFilename);
            }
            catch
            {
                MatrixLog("Unable to open " + strRMSForwardingFilename);
                return "Unable to open " + strRMSForwardingFilename;
            }

            // The dictionary is created only once and is never cleared, so calling this again adds
            // no new values for a callsign it already holds. Within one file the first line for a
            // callsign wins.
            if (m_dicForwardingProtocols == null)
            {
                m_dicForwardingProtocols = new Dictionary<string, ForwardingProtocols>();
            }
            foreach (string strData in strOptions)
            {
                string[] aData = strData.Split('|');
                if ((aData.Length >= 4) && (!m_dicForwardingProtocols.ContainsKey(aData[0])))
                {
                    ForwardingProtocols FP = new ForwardingProtocols();
                    // A field that is not "true" or "false" makes Convert.ToBoolean throw, and
                    // nothing here catches it.
                    FP.m_AllowedProtocolsSpecified = System.Convert.ToBoolean(aData[1]);

                    // The letters are tested anywhere in the field. For example "PV" sets 1 | 16 =
                    // 17, and text with neither letter leaves 0.
                    if (aData[2].Contains('P')) FP.m_ProtocolChannels |= 1;
                    if (aData[2].Contains('V')) FP.m_ProtocolChannels |= 16;

                    if (aData[3].Contains('P')) FP.m_ProtocolsAllowed |= 1;
                    if (aData[3].Contains('V')) FP.m_ProtocolsAllowed |= 16;

                    // The fifth field is optional. Without it m_VaraRegistered keeps its default
                    // value.
                    if ( aData.Length >= 5)
                    {
                        FP.m_VaraRegistered = System.Convert.ToBoolean(aData[4]);
                    }

                    m_dicForwardingProtocols.Add(aData[0], FP);
                }
            }
            return "";
        }

        // Load the Communications Channels file with all the Winlink CMS  channels and delete all channels that don't help us
        private string LoadChannelList(string strSiteCallsign)
        {
            // Loads AllChannels.dat unchanged into lstAllChannels, then parses Channels.txt into
            // two filtered lists. m_lstRMStoCMS feeds MakeRMStoCMS, and m_lstChans holds the
            // limited channel set. Each kept record is rebuilt as
            // callsign|frequency|access|mode|hours|service|RMS data. Returns "" or an error
            // message.
            lstAllChannels = new List<string>();

            string strCallsign;
            string strBaseCallsign;
            string strAccessMode;
            string strFrequency;
            string strHours;
            string strService;
            string[] strArray;
            int intChannelMode;

            string strAllChannelsFilename = m_strDataDirectory + "AllChannels.dat";

            try
            {
                if (!File.Exists(strAllChannelsFilename))
                {
                    return "Unable to open " + strAllChannelsFilename;
                }
                strArray = File.ReadAllLines(strAllChannelsFilename);
                foreach( string strEntry in strArray)
                {
                    // Lines are stored exactly as read, with no parsing or filtering.
                    lstAllChannels.Add(strEntry);
                }
            }
            catch
            {
                MatrixLog("Unable to open " + strAllChannelsFilename);
                return "Unable to read " + strAllChannelsFilename;
            }

            string strCMSchannelFilename = m_strDataDirectory + "Channels.txt";

            try
            {
                if (!File.Exists(strCMSchannelFilename))
                {
                    return "Unable to open " + strCMSchannelFilename;
                }
                strArray = File.ReadAllLines(strCMSchannelFilename);
            }
            catch
            {
                MatrixLog("Unable to open " + strCMSchannelFilename);
                return "Unable to open " + strCMSchannelFilename;
            }

            // Both lists are replaced on every call, so results from an earlier call are
            // discarded.
            m_lstRMStoCMS = new List<string>();             // All the RMS to Winlink CMS channel options that can talk to each other
            m_lstChans = new List<string>();        // Limited channel list

            foreach (string strdata in strArray)
            {
                string[] aData = strdata.Split('|');
                // A line needs at least six '|' fields: callsign, frequency, access mode, mode,
                // hours and service. Shorter lines are skipped.
                if (aData.Count() >= 6)
                {
                    strCallsign = aData[0];
                    strFrequency = aData[1];
                    strAccessMode = aData[2];
                    string strMode = aData[3];
                    strHours = aData[4];
                    strService = aData[5];

                    // RMS data is keyed by the callsign without its SSID, so all SSIDs of one
                    // station share the same data.
                    strBaseCallsign = BaseCallsign(strCallsign);

                    try
                    {
                        // A mode that is not numeric becomes 0 and then goes through the protocol
                        // filter like any other mode.
                        intChannelMode = System.Convert.ToInt32(strMode);
                    }
                    catch
                    {
                        intChannelMode = 0;
                    }

                    // Mode is a number - change this to be the protocol enumeration
                    int intProtocol = ChannelModeToProtocol(intChannelMode);

                    // Channels whose protocol is outside intSupportedProtocols go into neither
                    // list.
                    if ((intProtocol & intSupportedProtocols) != 0)
                    {

                        string strRMSdata;

                        if(m_dicRMS.ContainsKey(strBaseCallsign))
                        {
                            strRMSdata = m_dicRMS[strBaseCallsign];
                        }
                        else
                        {
                            // Stations with no RMS data get this default string. Its first
                            // character passes the test on the next line.
                            strRMSdata = "NNNINNN";
                        }

                        // At least four characters are needed, because index 3 is read below.
                        if( strRMSdata.Length >= 4)
                        {
                            // A channel joins the RMS-to-CMS list when character 0 is N, H or R,
                            // or character 3 is I, or when it is the site's own full callsign.
                            // This way the site's grid square is always there for MakeRMStoCMS.
                            // "24/7" is rewritten as "00-23", which CheckHours accepts without
                            // parsing.
                            if( (strRMSdata[0] == 'N') || (strRMSdata[0] == 'H') || (strRMSdata[0] == 'R') || (strRMSdata[3] == 'I') || (strCallsign == strSiteCallsign))
                            {
                                //Save all RMS to RMS Channels
                                m_lstRMStoCMS.Add(strCallsign + "|" + strFrequency + "|" + strAccessMode + "|" + strMode + "|" + strHours.Replace("24/7", "00-23") + "|" + strService + "|" + strRMSdata);
                            }

                            //Save a limited selection of channels

                            if (strRMSdata[0] == 'L' || strRMSdata[0] == 'H' || strRMSdata[0] == 'R')
                            {
                                // The limited list needs character 0 to be L, H or R and character
                                // 1 to be A or M. These are separate tests, so a channel can land
                                // in both lists.
                                if (strRMSdata[1] == 'A' || strRMSdata[1] == 'M')
                                {
                                    // Only in this list are commas in the access mode turned into
                                    // dots, and the station's service code is registered for every
                                    // channel added here.
                                    m_lstChans.Add(strCallsign + "|" + strFrequency + "|" + strAccessMode.Replace(',', '.') + "|" + strMode + "|" + strHours.Replace("24/7", "00-23") + "|" + strService + "|" + strRMSdata);
                                    AddRMSServiceCode(strCallsign, strService);
                                }
                           }
                        }
                    }
                }
            }            
            return "";
        }

        // Compute SNR and reliability for each hour
        private string[] ComputeHourlyPropagation(string strGridSquare1, string strGridSquare2, double dblFreq, string strHours, out string strError)
        {
            // Turns the engine's 24×2 table into 24 "quality;reliability" strings. Hours outside
            // the channel's window become "0;0". An engine error reaches the caller through
            // strError, and the strings are still built from whatever the table holds.
            strError = "";

            int[,] ipth = GetPathQualityIndicesFast(strGridSquare1, strGridSquare2, dblFreq, out strError);

            string[] intReturnValue = new string[24];

            for (int iHr = 0; iHr < 24; ++iHr)
            {
                // Example: with the window "22-02", hours 22, 23, 0, 1 and 2 keep their predicted
                // values and all other hours become "0;0".
                if (CheckHours(iHr, strHours))
                {
                    intReturnValue[iHr] = ipth[iHr, 0].ToString() + ";" + ipth[iHr, 1].ToString();
                }
                else
                {
                    // "0;0" marks an hour the channel does not serve.
                    intReturnValue[iHr] = "0;0";
                }
            }
            return intReturnValue;
        }

        // Returns true if Hour is in range of strHours
        private bool CheckHours(int intHour, string strHours)
        {
            // Tests whether an hour lies in an inclusive "start-end" window that may wrap past
            // midnight. Any text it cannot parse counts as open all day.
            if (strHours == "00-23")
            {
                return true;
            }

            string[] strRange = strHours.Split('-');
            // Text without exactly one '-' counts as always open. So does text whose parts are not
            // integers.
            if (strRange.Count() != 2)
            {
                return true;
            }

            if(!int.TryParse(strRange[0], out int intStart))
            {
                return true;
            }

            if (!int.TryParse(strRange[1], out int intEnd))
            {
                return true;
            }

            // Example: with "08-17", hours 8 through 17 return true, so both ends are included.
            if ( intStart <= intEnd)
            {
                return ((intHour >= intStart) && (intHour <= intEnd));
            }

            // If the period wraps midnight - then we do inversion

             if ( intHour >= intStart)
            {
                // When the window wraps, as with "22-02", start is greater than end. Hour 23
                // passes this test and hour 1 passes the next one, while hour 12 fails both.
                return true;
            }
             
            if( intHour <= intEnd)
            {
                return true;
            }

            return false;
        }

        // Compute SNR and reliability for each hour by analyzing the prediction engine output
        private int[,] GetPathQualityIndicesFast(string strFromGridSquare, string strToGridSquare, double dblFrequency, out string strError)
        {

            // Returns a [24, 2] table for each hour, where index 0 is the SNR-based quality and
            // index 1 the reliability. Short paths get a fixed value without calling the engine.
            // Other paths send a query dated now to PredictFunction and parse its text output. If
            // the engine call fails, the table is all zero and strError stays empty; any other
            // exception sets strError and returns whatever was parsed so far.
            string strOutput;
            int[,] ipth = new int[24, 2];

            string strStep = "";

            // Short distances get a fixed path quality instead of a prediction
            strError = "";

            RangeBearing rb = RangeAndBearing(strFromGridSquare, strToGridSquare);
            bool bSevere = false;

            // Below 7000 a path counts as short when its range is under intNormalPathQualityFloor.
            // At any frequency it counts as short when its range is under
            // intSevereMinimumAttempts.
            if ( dblFrequency < 7000 && rb.m_intRange < intNormalPathQualityFloor)
            {
                bSevere = true;
            }
            // assume no RF links under 10 km
            else if (rb.m_intRange < intSevereMinimumAttempts)
            {
                bSevere = true;
            }

            // Don't call the prediction engine unnecessarily on short range
            if ( bSevere)
            {

                // The fixed value drops as frequency rises, and the integer cast cuts off the
                // fraction. For example 3585 gives 101 - 2 = 99 and 14105 gives 101 - 9 = 92, used
                // for every hour in both columns.
                int iLocalValue = 101 - (int)(dblFrequency / 1500);
                for (int iHr = 0; iHr < 24; ++iHr)
                {
                    ipth[iHr, 0] = iLocalValue;
                    ipth[iHr, 1] = iLocalValue;
                }
                return ipth;
            }

        // Clear the values for hours that should not be calculated
            for (int iHr = 0; iHr < 24; ++iHr)
            {
                // Starting from zero means any hour the engine leaves out reads as "0;0".
                ipth[iHr, 0] = 0;
                ipth[iHr, 1] = 0;
            }

            strStep = "0";


            try
            {
                // strStep names the stage reached, so the error message at the end shows where an
                // exception came from.
                strStep = "Create DVOACap Query 1";
                string q = CreateDVOACapQuery(strFromGridSquare, strToGridSquare, dblFrequency, System.DateTime.UtcNow);
                      
                // An empty query comes from a grid-square error or an exception inside
                // CreateDVOACapQuery.
                if (q == "")
                {
                    strError = "[CreateDVOACapQuery] did not generate input parameters";
                    return ipth;
                }

                strStep = "Create DVOACap Query 2";
                IntPtr IpFunc;
                try
                {
                    // If the engine call throws, the method returns an all-zero table without
                    // setting strError, so the caller keeps going with zero values.
                    IpFunc = PredictFunction.Invoke(q);
                }
                catch
                {
                    strStep = "Create DVOACap Query 3";
                    for (int iHr = 0; iHr < 24; ++iHr)
                    {
                        ipth[iHr, 0] = 0;
                        ipth[iHr, 1] = 0;
                    }
                    return ipth;
                }

                strStep = "Create DVOACap Query 4";
                // The engine's result pointer is read as an ANSI string.
                strOutput = Marshal.PtrToStringAnsi(IpFunc);

                strStep = "Create DVOACap Query 5";
                StringReader strReader = new StringReader(strOutput);

                strStep = "Create DVOACap Query 6";

                // Parsing starts at slot 1 because the query asks for hours 1 to 24. The 24th
                // result wraps around to slot 0.
                int iHr2 = 1;
                string strLine;

                while ((strLine = strReader.ReadLine()) != null)
                {
                    strStep = "Parse line SNR";
                    // An SNR line writes the quality for the current slot. It must come before
                    // that hour's REL line, because only REL lines move to the next slot.
                    if (strLine.EndsWith("SNR"))
                    {
                        try
                        {
                           // The value is read from columns 11 to 15. Negative values become 0,
                           // and text that does not parse gives 0.
                           ipth[iHr2, 0] = Math.Max(0, System.Convert.ToInt32(strLine.Substring(11, 5).Trim()));
                        }
                        catch
                        {
                            ipth[iHr2, 0] = 0;
                        }
                    }
                    else if (strLine.EndsWith("REL"))
                    {
                        strStep = "Scan line with REL";

                        // REL lines use the same fixed columns as SNR lines.
                        string strPath = strLine.Substring(11, 5).Trim();
                        // The second character is removed before parsing. For example "0.85"
                        // becomes "085", which parses as 85, so reliability is stored as a
                        // whole-number percentage.
                        strPath = strPath.Remove(1, 1);

                        try
                        {
                            ipth[iHr2, 1] = Math.Max(0, Convert.ToInt32(strPath));
                        }
                        catch
                        {
                            ipth[iHr2, 1] = 0;
                        }

                        // Only REL lines move to the next hour. After slot 23 the index goes back
                        // to 0, so the output fills slots 1–23 and then 0.
                        iHr2++;
                        if (iHr2 > 23)
                        {
                            iHr2 = 0;
                        }
                    }
                }

                strStep = "Finished";
            }
            catch( Exception exc)
            {
                // Commas in the frequency become dots, so the message looks the same under any
                // number format.
                strError = exc.Message + " (" + strStep + ") From " + strFromGridSquare + " to " + strToGridSquare + " Freq = " + dblFrequency.ToString().Replace(',','.');
            }

            return ipth;
        }

        // The program will crash if we restart VOACAP before it has completed the previous session!
        private void WaitForVoacap()
        {
            // Polls every 100 ms, for up to 10 seconds, until no process named Voacapw is running.
            // It returns after the time limit even if the process is still there.
            DateTime dttVoacap = DateTime.UtcNow;

            while ( (DateTime.UtcNow - dttVoacap).TotalSeconds < 10)
            {
                Process[] aprocesses;
                aprocesses = Process.GetProcessesByName("Voacapw");
                if (aprocesses == null ||  aprocesses.Length == 0)
                {
                    return;
                }

                System.Threading.Thread.Sleep(100);
            }
        }

        // Stop the Voacap engine if it's running
        private void StopVocap()
        {
            // Kills every process named Voacapw, in at most two passes. The second pass runs after
            // a 200 ms pause, and only when the last kill in the first pass threw. All exceptions
            // are swallowed, and tryCount is counted but never read.
            string strErr = "";
            int tryCount = 0;
            try
            {
                for (int i = 0; i < 2; i++)
                {
                    strErr = "";
                    Process[] Processes;
                    Processes = Process.GetProcessesByName("Voacapw");
                    if (Processes != null && Processes.Length != 0)
                    {
                        for (int j = 0; j < Processes.Length; j++)
                        {
                            strErr = "";
                            try
                            {
                                Processes[j].Kill();

                            }
                            catch (Exception exc)
                            {
                                strErr = exc.Message;
                            }
                        }
                    }

                    // An empty strErr also covers the case where no process was found, so the loop
                    // ends after one pass.
                    if (strErr == "")
                    {
                        break;
                    }

                    tryCount++;
                    System.Threading.Thread.Sleep(200);
                }
            }
            catch { }
        }

        // Delete the ITS HF BC output file to make sure there is no previous run
        private bool DeleteOldRMSPropout()
        {
            // Makes up to 10 attempts to remove run\RMSProp.out under m_strITSHFBCDirectory.
            // Returns true once a pass finds no file, and each delete failure is recorded through
            // phs.
            bool bSuccess = true;

            for (int ii = 0; ii < 10; ++ii)
            {
                bSuccess = true;

                if (File.Exists(m_strITSHFBCDirectory + @"run\RMSProp.out"))
                {
                    // A pass that finds the file counts as failed even when the delete works, so
                    // the next pass checks that the file is really gone.
                    bSuccess = false;
                    try
                    {
                        File.Delete(m_strITSHFBCDirectory + @"run\RMSProp.out");
                    }
                    catch (Exception exc)
                    {
                        phs(exc.Message);
                    }
                }
                if (bSuccess)
                {
                    break;
                }

                // There is no pause between the first and second attempts. Later attempts wait one
                // second, so 10 attempts take about 8 seconds at most.
                if (ii > 0)
                {
                    System.Threading.Thread.Sleep(1000);
                }
            }
            return bSuccess;
        }

        // Creates the prediction engine query for the run
        // Inputs include power, required SNR, multipath, grid squares, etc
        private string CreateDVOACapQuery(string strGSTran, string strGSRcv, double dblFrequency, DateTime dttDate)
        {
            // Builds the JSON request for the engine: one receiver, hours 1 to 24 in one-hour
            // steps, one frequency, and SNR and REL output in "voa" format. It takes the
            // calculation month from dttDate and the power, required SNR and delay from the class
            // fields. Both grid squares are converted to decimal degrees first.
            try
            {
                int intMonth = dttDate.Month;

                // Convert Transmit Grid Square to digital latitude and longitude
                if (!GridSquareToDecimalDegrees(strGSTran, out string strLatTran, out string strLongTran, false, true))
                {
                    // A grid-square error returns "", so the caller's empty check reports it.
                    return "";
                }

                if (!GridSquareToDecimalDegrees(strGSRcv, out string strLatRcv, out string strLongRcv, false, true))
                {
                    return "";
                }

                // The frequency is divided by 1000 again. For example 14105 is sent as 14.105.
                string strFreq = FormatDouble((dblFrequency / 1000), 5, 2, false);
                string strTXpower = FormatDouble(m_intRFpower, 6, 4, false);
                string strRevSigStr = FormatDouble(m_intRequiredSNR, 4, 1, false);
                string strMultipath = FormatDouble(m_dblMultipathTolerance, 5, 2, false);
                string strMultDelay = FormatDouble(m_dblMultipathDelay, 5, 2, false);

                // The first part lists the receiver location, the 24 hours, the single frequency,
                // and asks for the maximum usable frequency as well.
                string strQry1 = "{\"Arguments\": {\"RxLocations\": [{\"Lat\": " + strLatRcv + ", \"Lon\": " + strLongRcv + ", \"Label\": \"Receiver\"}],\"Hours\": {\"Start\": 1, \"Step\": 1, \"Count\": 24},\"Freqs\": [" + strFreq + "],\"IncludeMuf\": true},";
                // The reliability target, minimum angle, noise level and short-path setting are
                // fixed. Sunspot number, month, required SNR, multipath tolerance and delay,
                // transmitter location and power come from the inputs.
                string strQry2 = "\"Params\": {  \"RequiredReliability\": 0.9,  \"MultipathPowerTolerance\": " + strMultipath + ",  \"Ssn\": " + m_dblSunSpotNumber.ToString(System.Globalization.CultureInfo.InvariantCulture) + ",  \"MinAngle\": 15.0,  \"ManMadeNoiseAt3MHz\": 145,  \"LongPath\": false,  \"Month\": " + intMonth.ToString() + ",  \"RequiredSnr\": " + strRevSigStr + ",  \"MaxTolerableDelay\": " + strMultDelay + ",  \"TxLoc\": {\"Lat\": " + strLatTran + ", \"Lon\": "+ strLongTran + ", \"Label\": \"Transmitter\"},  \"TxPower\": "+ strTXpower + "},\"Outputs\": [ \"SNR\", \"REL\"],\"OutputFormat\": \"voa\"}";

                return strQry1 + strQry2;
            }
            catch
            {
                // Any exception while building the query gives "", which GetPathQualityIndicesFast
                // reports as an error.
                return "";
            }
        }


        //Compute minimum advised path quality and reliability between two stations
        // Currently uses the higher of the two settings
        private PathQualityClass MinAllowablePathQuality(string strSource, string strDest)
        {
            // Takes the stricter of the two stations' minimums, using the defaults for a station
            // with no entry, and never returns a value below intSevereMinimumAttempts. Example:
            // source 50;60 and destination 40;80 give 50;80.
            PathQualityClass ret = new PathQualityClass();

            if (m_dicMinReqPath.ContainsKey(strSource))
            {
                ret.m_intMinPathQuality = m_dicMinReqPath[strSource].m_intMinPathQuality;
                ret.m_intMinPathReliability = m_dicMinReqPath[strSource].m_intMinPathReliability;
            }
            else
            {
                ret.m_intMinPathQuality = intDefMinPathQuality;
                ret.m_intMinPathReliability = intDefMinPathReliability;
            }

            int intDestMinQ = intDefMinPathQuality;
            int intDestMinR = intDefMinPathReliability;

            if (m_dicMinReqPath.ContainsKey(strDest))
            {
                intDestMinQ = m_dicMinReqPath[strDest].m_intMinPathQuality;
                intDestMinR = m_dicMinReqPath[strDest].m_intMinPathReliability;
            }

            // Quality and reliability are maximised separately, so the result can mix the two
            // stations' settings.
            ret.m_intMinPathQuality = Math.Max(ret.m_intMinPathQuality, intDestMinQ);
            ret.m_intMinPathReliability = Math.Max(ret.m_intMinPathReliability, intDestMinR);

            // Never go below the floor, otherwise a station may become impossible to reach

            if (ret.m_intMinPathQuality < intSevereMinimumAttempts)
            {
                // The floor is applied to both values after the maximum is taken.
                ret.m_intMinPathQuality = intSevereMinimumAttempts;
            }
            if (ret.m_intMinPathReliability < intSevereMinimumAttempts)
            {
                ret.m_intMinPathReliability = intSevereMinimumAttempts;
            }

            return ret;
        }

        /// <summary>
        /// Formats the minimums as "quality;reliability" for the header of each propagation line.
        /// </summary>
        private string MinLinkPath(string strSource, string strDest)
        {
            PathQualityClass pqt = MinAllowablePathQuality(strSource, strDest);

            return pqt.m_intMinPathQuality.ToString() + ";" + pqt.m_intMinPathReliability.ToString();
        }

        //Store the maximum and minimum pactor level
        private void SetRMSPactorLevels(string strCallsign, int intMinPactorLevel, int intMaxPactorLevel)
        {
            // Stores a station's Pactor forwarding range, with the minimum raised to at least 2. A
            // new station simply gets the given range. An existing entry whose m_HavePactorLevels
            // is set is left unchanged.
            if (intMinPactorLevel < 2)
            {
                intMinPactorLevel = 2;
            }

            if (m_dicPactorForwardingLevels.ContainsKey(strCallsign))
            {
                PactorForwardingLevels pfl = m_dicPactorForwardingLevels[strCallsign];

                // Don't override host given floor with seeded value
                if (!pfl.m_HavePactorLevels)
                {
                    // Without host-given levels, the existing range can only get narrower: the
                    // minimum goes up and the maximum goes down. Example: stored 2..4 with new
                    // values 3..3 becomes 3..3.
                    if (intMinPactorLevel > pfl.m_MinFwdPactorLevel)
                    {
                        pfl.m_MinFwdPactorLevel = intMinPactorLevel;
                    }

                    if (intMaxPactorLevel < pfl.m_MaxFwdPactorLevel)
                    {
                        pfl.m_MaxFwdPactorLevel = intMaxPactorLevel;
                    }
                }
            }
            else
            {
                // This is the first range for the station. m_HavePactorLevels is not set here.
                PactorForwardingLevels pfl = new PactorForwardingLevels();
                pfl.m_MinFwdPactorLevel = intMinPactorLevel;
                pfl.m_MaxFwdPactorLevel = intMaxPactorLevel;

                m_dicPactorForwardingLevels.Add(strCallsign, pfl);
            }
        }

        // Returns the protocols a given RMS can forward with

        private int GetRMSProtocols(string strCallsign)
        {
            // Returns the protocol bits a station may forward with, or 0 for an unknown callsign.
            // m_dicForwardingProtocols must already be loaded, or this throws on null.
            int ret = 0;

            if (m_dicForwardingProtocols.ContainsKey(strCallsign))
            {
                if (m_dicForwardingProtocols[strCallsign].m_AllowedProtocolsSpecified)
                {
                    // Example: channels 17 and allowed 16 give 16, and the Vara mask below clears
                    // that to 0 when the station is not registered.
                    ret = m_dicForwardingProtocols[strCallsign].m_ProtocolsAllowed & m_dicForwardingProtocols[strCallsign].m_ProtocolChannels;

                    // Don't negotiate Vara if the station has not registered it
                    if (!m_dicForwardingProtocols[strCallsign].m_VaraRegistered)
                    {
                        ret &= ~16;
                    }
                }
                else
                {
                    // With no allowed list given, only the Pactor bit of the station's channels
                    // can remain, so the Vara mask after this has no effect.
                    ret = 1 & m_dicForwardingProtocols[strCallsign].m_ProtocolChannels;

                    // Don't negotiate Vara if the station has not registered it
                    if (!m_dicForwardingProtocols[strCallsign].m_VaraRegistered)
                    {
                        ret &= ~16;
                    }
                }
            }

            return ret;
        }

        // Converts protocol flags to display names
        private string ProtocolFlagsToNames(int intProtocolFlags)
        {
            // Example: 17 gives "Pactor,Vara", 16 gives "Vara", and 0 or any other bits alone give
            // "(none)".
            string strRetValue = "";

            if ((intProtocolFlags & 1) != 0)
            {
                strRetValue = "Pactor";
            }
            if ((intProtocolFlags & 16) != 0)
            {
                if (strRetValue != "")
                {
                    strRetValue += ",";
                }
                strRetValue += "Vara";
            }

            if (strRetValue == "")
            {
                strRetValue = "(none)";
            }

            return strRetValue;
        }

        // Returns min Pactor Forwarding level for a given RMS
        // Returns 2 if no level is known

        private int GetRMSMinPactorFwdLevel(string strCallsign)
        {
            // The key is the exact callsign passed in, so a callsign with an SSID does not find an
            // entry stored under the base callsign.
            if (m_dicPactorForwardingLevels.ContainsKey(strCallsign))
            {
                return m_dicPactorForwardingLevels[strCallsign].m_MinFwdPactorLevel;
            }

            return 2;
        }

        // Returns max Pactor Forwarding level for a given RMS
        // Returns 4 if no level is known
        private int GetRMSMaxPactorFwdLevel(string strCallsign)
        {
            // The key is the exact callsign here too. The default of 4 applies only when no entry
            // exists at all.
            if (m_dicPactorForwardingLevels.ContainsKey(strCallsign))
            {
                return m_dicPactorForwardingLevels[strCallsign].m_MaxFwdPactorLevel;
            }

            return 4;
        }

        // Call sign may carry an SSID - if so we need to strip that off
        private string BaseCallsign(string strCallsign)
        {
            // Everything from the first '-' on is dropped. Split always returns at least one
            // element, so a callsign without '-' comes back unchanged.
            string[] strArray = strCallsign.Split('-');
            return strArray[0];
        }

        // Compute Sunspot number from SFI

        public double SFItoSSN(double dblSFI)
        {
            // Example: an SFI of 100 gives 33.52 × √185.12 − 408.99 ≈ 47.08.
            double dblSSN = 33.52 * Math.Sqrt(85.12 + dblSFI) - 408.99;
            return dblSSN;
        }
        // Compute SFI from Sunspot number
        private double SSNtoSFI(double dblSSN)
        {
            // Inverse of SFItoSSN. Example: an SSN of 47.08 gives (456.07 / 33.52)² − 85.12 ≈ 100.
            double dblSFI = 0;
                dblSFI = (dblSSN + 408.99) / 33.52;
                dblSFI = (dblSFI * dblSFI) - 85.12;

                return dblSFI;
        }


        // Compute the range (km) and bearing (degrees) between transmit and receive grid squares

        RangeBearing RangeAndBearing(string strFromGridSquare, string strToGridSquare)
        {
            // Finds the great-circle range in km and the initial bearing in degrees from the
            // centres of two grid squares. If either square fails to convert, it returns range
            // 1000 and bearing 0. If the maths throws, it returns 0 and 0.
            double dblLatitudeTransmitter = 0;          //Latitude of the transmitter - degrees
            double dblLongitudeTransmitter = 0;         //Longitude of the transmitter - degrees
            double dblLatitudeTarget = 0;               //Latitude of the target - degress
            double dblLongitudeTarget = 0;              //Longitude of the target - degrees

            double dblRootValue;
            double dblRangeDegrees;

            double dblRange;

            RangeBearing sRetStruct;

            // The 1000 km default keeps a bad grid square out of the short-path rules in
            // GetPathQualityIndicesFast.
            sRetStruct.m_intRange = 1000;
            sRetStruct.m_intBearing = 0;

            if (!GridSquareToLatitudeLongitude(strFromGridSquare, ref dblLatitudeTransmitter, ref dblLongitudeTransmitter))
            {
                return sRetStruct;
            }

            if (!GridSquareToLatitudeLongitude(strToGridSquare, ref dblLatitudeTarget, ref dblLongitudeTarget))
            {
                return sRetStruct;
            }

            try
            {
                // Use the shorter path
                double dblDiffLon = dblLongitudeTarget - dblLongitudeTransmitter;
                // The longitude difference is wrapped into the range −180 to 180, so the shorter
                // way round is used.
                if (dblDiffLon < -180)
                {
                    dblDiffLon += 360;
                }
                else if (dblDiffLon > 180)
                {
                    dblDiffLon -= 360;
                }

                double dblDeg2Rad = Math.PI / 180;
                // This is the cosine of the central angle, by the spherical law of cosines.
                dblRootValue = Math.Sin(dblLatitudeTransmitter * dblDeg2Rad) * Math.Sin(dblLatitudeTarget * dblDeg2Rad);
                dblRootValue += (Math.Cos(dblLatitudeTransmitter * dblDeg2Rad) * Math.Cos(dblLatitudeTarget * dblDeg2Rad) * Math.Cos(dblDiffLon * dblDeg2Rad));

                double dblDistanceScalar = 1.0 - (dblRootValue * dblRootValue);

                // The arctangent gives the angle for paths under 90°. The other branch handles
                // paths whose cosine is zero or negative, meaning 90° or more. The result is
                // multiplied by 60 to get nautical miles.
                if (dblRootValue > 0)
                {
                    dblRangeDegrees = 60 * 180 / Math.PI * Math.Atan(Math.Sqrt(dblDistanceScalar) / dblRootValue);
                }
                else
                {
                    dblRangeDegrees = 60 * (90 + 180 / Math.PI * (Math.PI / 2 - Math.Atan(Math.Sqrt(dblDistanceScalar) / (-(dblRootValue)))));
                }

                //Convert nautical miles to kilometers
                dblRange = 1.8515 * dblRangeDegrees;

                // The bearing is the initial great-circle heading, measured clockwise from north.
                double dblBearingNumerator = Math.Cos(dblLatitudeTransmitter * dblDeg2Rad) * Math.Tan(dblLatitudeTarget * dblDeg2Rad);
                dblBearingNumerator -= (Math.Sin(dblLatitudeTransmitter * dblDeg2Rad) * Math.Cos(dblDiffLon * dblDeg2Rad));

                double dblBearingIndegrees = 180 / Math.PI * Math.Atan2(Math.Sin(dblDiffLon * dblDeg2Rad), dblBearingNumerator);
                // Negative results are moved into 0–360. For example −90 becomes 270.
                if (dblBearingIndegrees < 0)
                {
                    dblBearingIndegrees = 360 + dblBearingIndegrees;
                }

                // Example: two points 1° apart on one meridian give 60 nautical miles × 1.8515 ≈
                // 111 km, and a bearing of 0 when the target is to the north.
                sRetStruct.m_intRange = System.Convert.ToInt32(dblRange);
                sRetStruct.m_intBearing = System.Convert.ToInt32(dblBearingIndegrees);
            }
            catch
            {
                sRetStruct.m_intBearing = 0;
                sRetStruct.m_intRange = 0;
            }

            return sRetStruct;
        }

        // Add-in the ability to ccompute accurate distances based on 6-digit grid squares

        private bool GridSquareToLatitudeLongitude(string strGridSquare, ref double dblLatitude, ref double dblLongitude)
        {
            // Converts a 4- or 6-character grid square to a latitude and longitude in degrees. A
            // 4-character square gives the square's centre, and a 6-character square gives the
            // centre of its subsquare. Returns false only when the length or the validation is
            // wrong.
            const string strLetters = "ABCDEFGHIJKLMNOPQRSTUVWX";

            dblLatitude = 0;
            dblLongitude = 0;

            string strMyGridSquare = strGridSquare.Trim().ToUpper();

            // Grid squares should be exactly 4- or 6- digit
            if ((strMyGridSquare.Length != 4) && (strMyGridSquare.Length != 6))
            {
                // Input is trimmed and upper-cased first, so " fn42 " counts as 4 characters.
                return false;
            }

            // Validation runs before any indexing, so the letter and digit lookups below see
            // well-formed text.
            string strBad = ValidateGridSquare(strMyGridSquare);
            if (strBad != "")
            {
                return false;
            }

            // Just in case - wrap this - should never get here
            try
            {
                // Example: for "FN42", N is index 13, so latitude = −100 + 10 × 14 + 2 = 42.
                dblLatitude = -100 + (10 * (1 + strLetters.IndexOf(strMyGridSquare.Substring(1, 1))) + System.Convert.ToInt32(strMyGridSquare.Substring(3, 1)));

                // Both branches give the same value. For "FN42", F is index 5, so longitude = −200
                // + 20 × 6 + 2 × 4 = −72.
                if (strLetters.IndexOf(strMyGridSquare.Substring(0, 1)) < 9)
                {
                    dblLongitude = -200 + (20 * (1 + strLetters.IndexOf(strMyGridSquare.Substring(0, 1))) + 2 * System.Convert.ToInt32(strMyGridSquare.Substring(2, 1)));
                }
                else
                {
                    dblLongitude = 20 * (1 + strLetters.IndexOf(strMyGridSquare.Substring(0, 1))) - 200 + 2 * System.Convert.ToInt32(strMyGridSquare.Substring(2, 1));
                }

                // Use the center of the square
                if (strMyGridSquare.Length != 6)
                {
                    // Adding half a square, 0.5° of latitude and 1° of longitude, moves "FN42" to
                    // its centre at 42.5, −71.
                    dblLatitude += 0.5;
                    dblLongitude += 1;
                }
                else
                {
                    // The subsquare letters add 2.5-minute latitude steps and 5-minute longitude
                    // steps, and land on the cell centre. For example "AA" adds 1.25/60° of
                    // latitude and 2.5/60° of longitude.
                    dblLatitude += ((2.5 * (1 + strLetters.IndexOf(strMyGridSquare.Substring(5, 1)))) - 1.25) / 60.0;
                    dblLongitude += (-2.5 + (5 * (1 + strLetters.IndexOf(strMyGridSquare.Substring(4, 1))))) / 60.0;
                }

            }
            catch
            {
                // If parsing throws, the coordinates are 0,0 and the method still returns true.
                dblLatitude = 0;
                dblLongitude = 0;
            }
            return true;
        }

        // Records the last checkpoint value

        private void phs(string arg = "")
        {
            // Also increments PhsCount on every call, so the count shows how many checkpoints have
            // been reached.
            strLastPhsValue = arg;

            PhsCount++;
        }

    }
}
