/*
 * Loads propagation, RMS-to-CMS and channel tables from text files in the data directory into the
 * class's shared dictionaries, then answers lookups against them: per-hour path quality, station
 * flags for auto-forwarding and CMS forwarding, forwarding hours and co-located stations.
 * LoadPropagationMatrix must run before the lookups. It calls the other loaders in a fixed order
 * and refuses to run while either "making" flag is set. The unpack methods take network and
 * station parameter XML and write Channels.txt, AllChannels.dat, NetworkParameters.dat and
 * ProgramVersions.dat. They hold m_blnMakingPropagationFiles true while writing, so a load started
 * meanwhile backs off. SummarizePath folds a multi-hop node list into one RouteHop.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using XMLlib;
using WinlinkInterop;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        //========================================
        public PathQualityClass GetPropagationQuality(string strSource, 
            string strDestinaton, int intFreqHz, int intHour = -1)
        {
            // Looks up the channel list stored for "source/destination" and returns the quality
            // and reliability for one frequency and hour. It returns null when the pair, the
            // frequency or a well-formed entry is missing. Any parse failure is swallowed and also
            // gives null, including an hour above 23 that indexes past the 24 slots.
            try
            {
                // A negative hour, the default, means the current UTC hour.
                if (intHour < 0)
                {
                    DateTime dtm = DateTime.UtcNow;
                    intHour = dtm.Hour;
                }

                string strKey = strSource + "/" + strDestinaton;
                if (m_dicPropagation.ContainsKey(strKey) == false)
                    return null;
                string strP = m_dicPropagation[strKey];
                // Each '@' item has the form "freqHz#mode=q;r|q;r|..." with 24 hour slots. For
                // example, "7100000#3=50;90|..." asked for 7100000 at hour 0 gives quality 50 and
                // reliability 90.
                string[] arrProp = strP.Split('@');
                int intCount = arrProp.Length;
                for (int i = 0; i < intCount; i++)
                {
                    string[] arrStrFreq = arrProp[i].Split('=');
                    string[] arrFreq = arrStrFreq[0].Split('#');
                    // An item without the '#' mode part is skipped in favour of the next item.
                    if (arrFreq.Length < 2)
                        continue;
                    int intFHz = Convert.ToInt32(arrFreq[0]);
                    if (intFHz != intFreqHz)
                        continue;

                    string[] arrHours = arrStrFreq[1].Split('|');
                    // A wrong slot count on the matching frequency also returns null, so later
                    // items with the same frequency are never tried.
                    if (arrHours.Count() != 24)
                        return null;

                    string[] arrHourVals = arrHours[intHour].Split(';');
                    if (arrHourVals.Count() != 2)
                        return null;

                    PathQualityClass pq = new PathQualityClass();
                    pq.m_intMinPathQuality = Convert.ToInt32(arrHourVals[0]);
                    pq.m_intMinPathReliability = Convert.ToInt32(arrHourVals[1]);
                    return pq;
                }
            }
            catch { }
            return null;
        }
        //========================================
        public string LoadPropagationMatrix(string strSiteCallsign, 
            string strServiceCodes, string strSiteOptions)
        {
            // Returns "" on success and an error text otherwise. The unpack methods set
            // m_blnMakingPropagationFiles while they rewrite the data files, so loading is refused
            // while that flag or m_blnMakingPropagationMatrix is set.
            if (m_blnMakingPropagationMatrix)
                return "The propagation matrix cannot be loaded, " + 
                    "because it is currently being created";
            if (m_blnMakingPropagationFiles)
                return "The propagation matrix cannot be loaded, " +
                    "because the network files are currently being created";
            string strMsg;
            // strRead names the current stage and is appended to the message in the final catch,
            // so an exception reports where loading stopped.
            string strRead = "Starting";
            try
            {
                strRead = "LoadNetworkParameters";
                // The helper loaders run before the matrix is parsed. A message from network
                // parameters, program versions or channels stops the load and is returned; a
                // message from LoadRMSForwarding or LoadRMStoCMS does not stop it.
                strMsg = LoadRMSForwarding();
                
                strRead = "LoadNetworkParameters";
                strMsg = LoadNetworkParameters(strSiteCallsign, strSiteOptions, 
                    strServiceCodes);
                if (strMsg != "")
                    return strMsg;

                strRead = "LoadProgramVersions";
                strMsg = LoadProgramVersions(strSiteCallsign, strSiteOptions, 
                    strServiceCodes);
                if (strMsg != "")
                    return strMsg;

                strRead = "LoadAllChannels";
                strMsg = LoadAllChannels(strServiceCodes);
                if (strMsg != "")
                    return strMsg;

                // LoadRMStoCMS fills m_dicRMSChannels for CMS-path targets before the matrix lines
                // are read. AddRMSChannel skips callsigns already present, so those tables take
                // precedence over matrix channels for the same station.
                strRead = "LoadRMStoCMS";
                strMsg = LoadRMStoCMS();

                strRead = "Read PropagationMatrix.dat";
                string strFname = "PropagationMatrix.dat";
                string strTxt;
                try
                {
                    if (File.Exists(m_strDataDirectory + strFname) == false)
                        return ("Unable to open " + m_strDataDirectory + strFname);
                    strTxt = File.ReadAllText(m_strDataDirectory + strFname);
                }
                catch
                {
                    return ("Unable to open " + m_strDataDirectory + strFname);
                }

                strRead = "Parse PropagationMatrix.dat 1";
                StringReader srdProp = new StringReader(strTxt);
                string[] arrKeyVal;
                int intCount = 0;
                // m_dicPropagation and m_dicRMS are cleared in place and m_dicMinReqPath is
                // replaced with a new dictionary; m_dicRMSChannels is not cleared in this method.
                m_dicPropagation.Clear();
                m_dicRMS.Clear();
                m_dicMinReqPath = new Dictionary<string, PathQualityClass>();

                while (true)
                {
                    strRead = "Parse PropagationMatrix.dat 2";
                    string strLine = srdProp.ReadLine();
                    if (strLine == null)
                        break;
                    // Blank lines and lines starting with '!' or an apostrophe are skipped.
                    if (strLine == "")
                        continue;
                    if (strLine[0] == '!')
                        continue;
                    if (strLine[0] == '\'')
                        continue;
                    
                    PathQualityClass pq = new PathQualityClass();
                    // A line reads "SRC/DEST!flags!q;r:N@item@item...". The part before ':' holds
                    // the key, the optional flags and the optional minimum quality. The part after
                    // ':' holds the channel items in the form GetPropagationQuality parses.
                    arrKeyVal = strLine.Split(':');
                    if (arrKeyVal.Length < 2)
                        continue;

                    string[] arrDirFlags = arrKeyVal[0].Split('!');
                    if (arrDirFlags.Length < 1)
                        continue;

                    string strKey = arrDirFlags[0];

                    string strFlags = "";
                    // With flags plus a "q;r" third segment, that pair becomes the minimum
                    // required path. With flags only, intDefMinPathQuality and
                    // intDefMinPathReliability are used.
                    if (arrDirFlags.Count() >= 2)
                    {
                        strRead = "Parse PropagationMatrix.dat 3";
                        strFlags = arrDirFlags[1];

                        if (arrDirFlags.Count() >= 3)
                        {
                            // Here a line whose key has no '/' destination part is dropped.
                            string[] arrSrcDest = strKey.Split('/');
                            if (arrSrcDest.Length < 2)
                                continue;
                            string strSrcCall = arrSrcDest[0];

                            string[] arrQuality = arrDirFlags[2].Split(';');
                            pq.m_intMinPathQuality = Convert.ToInt32(arrQuality[0]);
                            pq.m_intMinPathReliability = Convert.ToInt32(arrQuality[1]);
                        }
                        else
                        {
                            pq.m_intMinPathQuality = intDefMinPathQuality;
                            pq.m_intMinPathReliability = intDefMinPathReliability;
                        }
                    }
                    else
                    {
                        // With no '!' segment, the flags are strDefaultRelayFlags minus its first
                        // character, and pq's minimum fields are not set here.
                        strFlags = strDefaultRelayFlags.Substring(1);
                    }

                    strRead = "Parse PropagationMatrix.dat 4";
                    string[] arrCountChannels = arrKeyVal[1].Split('@');
                    // The number before the first '@' is parsed. The channel text kept is
                    // everything after the first '@' of the value, which for "3@..." removes
                    // "3@".
                    intCount = Convert.ToInt32(arrCountChannels[0]);
                    string strChannels = arrKeyVal[1].Substring(arrCountChannels[0].Length + 1);

                    // On a repeated key, the first line's channels and minimum path are kept.
                    if (m_dicPropagation.ContainsKey(strKey) == false)
                        m_dicPropagation.Add(strKey,strChannels);
                    if (m_dicMinReqPath.ContainsKey(strKey) == false)
                        m_dicMinReqPath.Add(strKey, pq);

                    strRead = "Parse PropagationMatrix.dat 5";
                    arrKeyVal = strKey.Split('/');
                    if (arrKeyVal.Length >= 2)
                    {
                        string strSrc = arrKeyVal[0];
                        string strDest = arrKeyVal[1];

                        // Every station named becomes a key in m_dicRMS. A station seen only as a
                        // source gets empty flags. A destination gets this line's flags,
                        // overwriting earlier ones, so the last line naming a station as
                        // destination decides its flags.
                        if(m_dicRMS.ContainsKey(strSrc) == false)
                            m_dicRMS.Add(strSrc, "");
                        if (m_dicRMS.ContainsKey(strDest) == false)
                            m_dicRMS.Add(strDest, strFlags);
                        else
                            m_dicRMS[strDest] = strFlags;

                        // Only paths starting at the site's own callsign build per-station channel
                        // tables.
                        if (strSrc == strSiteCallsign)
                            this.AddRMSChannel(strDest, strChannels);

                        intCount++;
                    }//End of if(array length is at least 2
                }//**************************END of WHILE loop

                // Called once after the loop, when m_dicRMS and m_dicRMSChannels hold every line
                // of the file.
                this.PublishRMSListCache();

                strRead = "LoadMPS";
                strMsg = LoadMPS(strServiceCodes);

                strRead = "Finished";
                return "";
            }
            catch(Exception Ex)
            {
                return ("LoadPropagationMatrix exception: " +
                    "(" + strRead + ") " + Ex.Message);
            }
        }//End of LoadPropagationMatrix method
        //========================================
        private void AddRMSChannel(string strCallsign, string strChannelInfo)
        {
            // Builds a frequency-sorted channel table for one station from its '@' item list. The
            // table is stored under the callsign only if that callsign has none yet, so the first
            // table added for a station is kept.
            ChannelDescriptor cd;
            string[] arrChan = strChannelInfo.Split('@');
            int intCount = arrChan.Length;
            string[] arrKeyVal;
            string[] arrKey;
            string[] arrVals;
            string[] arrHourVals;
            SortedDictionary<double, ChannelDescriptor> dicRMSChan = new SortedDictionary<double, ChannelDescriptor>();
            double dblFreq;
            for (int i = 0; i < intCount; i++)
            {
                cd = new ChannelDescriptor();
                cd.m_strCallsign = strCallsign;
                arrKeyVal = arrChan[i].Split('=');
                arrKey = arrKeyVal[0].Split('#');
                // The Hz value is divided by 1000 and shown with three decimals, so
                // "7100000#3=..." becomes "7100.000" with mode 3. The double also serves as the
                // sort key.
                dblFreq = ConvertStringToDouble(arrKey[0])/1000.0;
                cd.m_strFrequency = dblFreq.ToString("0.000");
                cd.m_intPactorMode = Convert.ToInt32(arrKey[1]);
                arrVals = arrKeyVal[1].Split('|');
                // Exactly 24 slots are read. Fewer make the index throw, and the exception goes to
                // the caller.
                for (int j = 0; j < 24; j++)
                {
                    arrHourVals = arrVals[j].Split(';');
                    cd.m_intPathQuality[j] = Convert.ToInt32(arrHourVals[0]);
                    cd.m_intPathReliability[j] = Convert.ToInt32(arrHourVals[1]);
                }
                // Two items with the same frequency keep the first.
                if (dicRMSChan.ContainsKey(dblFreq) == false)
                    dicRMSChan.Add(dblFreq, cd);

            }
            if (m_dicRMSChannels.ContainsKey(strCallsign) == false)
                m_dicRMSChannels.Add(strCallsign, dicRMSChan);
        }
        //========================================
        public SortedDictionary<string, SortedDictionary<double, ChannelDescriptor>> GetRMSChannels()
        {
            // Returns the field itself, so changes made by the caller alter the tables this class
            // uses.
            return m_dicRMSChannels;
        }
        //========================================
        private string LoadRMStoCMS()
        {
            // Reads the RMS-to-CMS file, which uses the matrix line layout, keeping only links
            // whose flags allow them. Entries go into m_dicRMStoCMS keyed by "source/target", and
            // each source's targets are listed in m_dicCMSTargetsBySource. Returns "" on success
            // or an open error.
            string strFname = "RMStoCMSpropagation.dat";
            string strTxt;
            try
            {
                if (File.Exists(m_strDataDirectory + strFname) == false)
                    return ("Unable to open " + m_strDataDirectory + strFname);
                strTxt = File.ReadAllText(m_strDataDirectory + strFname);
            }
            catch
            {
                return ("Unable to open " + m_strDataDirectory + strFname);
            }

            StringReader srdProp = new StringReader(strTxt);
            m_dicRMStoCMS.Clear();
            m_dicCMSTargetsBySource.Clear();
            while (true)
            {
                string strLine = srdProp.ReadLine();
                if (strLine == null)
                    break;
                if (strLine == "")
                    continue;
                if (strLine[0] == '!')
                    continue;
                if (strLine[0] == '\'')
                    continue;

                string[] arrKeyVal = strLine.Split(':');
                if (arrKeyVal.Length < 2)
                    continue;
                string[] arrSrcInfo = arrKeyVal[0].Split('!');
                if (arrSrcInfo.Length < 2)
                    continue;

                string strKey = arrSrcInfo[0];
                string[] arrSrc = strKey.Split('/');
                string strFlags = arrSrcInfo[1];

                // A line needs at least four flag characters, and a fourth character of 'N' drops
                // it.
                if (strFlags.Length >= 4)
                {
                    if (strFlags[ 3] == 'N')
                        continue;
                }
                else
                {
                    continue;
                }

                // Sources with the NoCMSForwarding routing parameter contribute nothing.
                if (NoCMSForwarding(arrSrc[0]))
                    continue;

                // A repeated key keeps its first channel text and adds no second target entry.
                if (m_dicRMStoCMS.ContainsKey(strKey) == false)
                {
                    m_dicRMStoCMS.Add(strKey, arrKeyVal[1].Substring(arrKeyVal[1].Split('@')[0].Length + 1));
                    List<string> lstTargets;
                    if (m_dicCMSTargetsBySource.TryGetValue(arrSrc[0], out lstTargets) == false)
                    {
                        lstTargets = new List<string>();
                        m_dicCMSTargetsBySource.Add(arrSrc[0], lstTargets);
                    }
                    lstTargets.Add(arrSrc[1]);
                }

                // The target's channel table is requested even for a repeated key, but
                // AddRMSChannel ignores callsigns it already holds.
                arrSrcInfo = strKey.Split('/');
                if (arrSrcInfo.Count() == 2)
                {
                    AddRMSChannel(arrSrcInfo[1], arrKeyVal[1].Substring(arrKeyVal[1].Split('@')[0].Length + 1));
                }
            }

            return "";
        }
        //========================================
        private int AddHour(int intHourOfDay, int intAddHours)
        {
            // Wraps the hour into 0..23 for non-negative sums, e.g. 22 + 5 = 27 gives 3. C#'s %
            // keeps the sign, so a negative sum stays negative.
            return ((intHourOfDay + intAddHours) % 24);
        }
        //========================================
        public bool VerifyRMSCallsign(string strCallsign)
        {
            // The three special callsigns are accepted even when absent from m_dicRMS, which holds
            // every station named in the propagation matrix.
            if (strCallsign == strMasterRMS)
                return true;
            if (strCallsign == strHybridRMS)
                return true;
            if (strCallsign == strCmsRMS)
                return true;
            return (m_dicRMS.ContainsKey(strCallsign));
        }
        //========================================
        public bool CanAutoForward(string strCallsign)
        {
            // Radio-only endpoints never auto-forward. Stations missing from m_dicRMS, or whose
            // flags are shorter than two characters, default to true. Otherwise the second flag
            // decides: 'A' allows, anything else refuses.
            if (RadioOnlyEndpoint(strCallsign))
                return false;
            bool blnCanAutoFwd = true;
            if (m_dicRMS.ContainsKey(strCallsign))
            {
                string strFlags = m_dicRMS[strCallsign];
                if (strFlags.Length >= 2)
                {
                    if (strFlags[1] == 'A')
                        blnCanAutoFwd = true;
                    else
                        blnCanAutoFwd = false;
                }
            }
            return blnCanAutoFwd;
        }
        //========================================
        public double RMSHopDelayExtra(string strCallsign)
        {
            // Adds the station's hop delay and system hop delay from m_dicRoutingParam, or returns
            // 0 for a station without routing parameters.
            double dblExtra = 0;
            if (m_dicRoutingParam.ContainsKey(strCallsign))
            {
                dblExtra = m_dicRoutingParam[strCallsign].m_dblHopDelay;
                dblExtra += m_dicRoutingParam[strCallsign].m_dblSysHopDelay;
                if (m_dicRoutingParam[strCallsign].m_blnRadioOnlyEndpoint)
                    dblExtra += (4 * 24 * 60);   //Needed to get number higher
            }
            return dblExtra;
        }
        //========================================
        private double RMSHopElapsedDelay(string strCallsign)
        {
            // Same sum as RMSHopDelayExtra, without the radio-only surcharge.
            double dblExtra = 0;
            if(m_dicRoutingParam.ContainsKey(strCallsign))
            {
                dblExtra = m_dicRoutingParam[strCallsign].m_dblHopDelay;
                dblExtra += m_dicRoutingParam[strCallsign].m_dblSysHopDelay;
            }
            return dblExtra;
        }
        //========================================
        public bool RadioOnlyEndpoint(string strCallsign)
        {
            // A station without routing parameters counts as not radio-only.
            if (m_dicRoutingParam.ContainsKey(strCallsign))
                return m_dicRoutingParam[strCallsign].m_blnRadioOnlyEndpoint;
            return false;
        }
        //========================================
        public bool NoCMSForwarding(string strCallsign)
        {
            // A station without routing parameters is treated as allowing CMS forwarding.
            if (m_dicRoutingParam.ContainsKey(strCallsign))
                return m_dicRoutingParam[strCallsign].m_blnNoCMSForwarding;
            return false;
        }
        //========================================
        public bool CanAutoForwardToCMS(string strCallsign)
        {
            // A station missing from m_dicRMS, or with flags shorter than four characters, gives
            // true. With four or more flag characters, forwarding needs 'A' as the second flag and
            // no NoCMSForwarding parameter; 'M' or any other second flag gives false.
            bool blnCanAutoFwd = true;

            if (m_dicRMS.ContainsKey(strCallsign))
            {
                string strFlags = m_dicRMS[strCallsign];

                if (strFlags.Length >= 4)
                {
                    blnCanAutoFwd = false;
                    if (strFlags[1] == 'A')
                    {
                        if (NoCMSForwarding(strCallsign) == false)
                            blnCanAutoFwd = true;
                    }
                }
            }
            return blnCanAutoFwd;
        }
        //========================================
        private bool HybridWithInternet(string strCallsign)
        {
            // True only for a known station whose first flag is 'H' or 'R' and whose second is 'A'
            // or 'M'. Short flags, including the empty flags of stations seen only as sources,
            // give false.
            bool blnHybridInternet = false;

            if (m_dicRMS.ContainsKey(strCallsign))
            {
                string strFlags = m_dicRMS[strCallsign];
                if (strFlags.Length >= 2)
                {
                    if ((strFlags[0] == 'H' || strFlags[0] == 'R') &&
                        (strFlags[1] == 'A' || strFlags[1] == 'M'))
                    {
                        blnHybridInternet = true;
                    }
                }
                else
                {
                    blnHybridInternet = false;
                }
            }
            return blnHybridInternet;
        }
        //========================================
        private RouteHop SummarizePath(List<RMSnode> lstPath)
        {
            // Folds a node list into one hop, from the first node's callsign to the last node's
            // callsign. A null list or one with fewer than two nodes gives null. The first node
            // supplies only the source callsign.
            if (lstPath == null)
                return null;
            if (lstPath.Count() < 2)
                return null;

            RouteHop hop = new RouteHop("");
            // The second node seeds every figure of the hop.
            RMSnode node = lstPath[1];    //Get info from the second node. 
            hop.m_strSource = lstPath[0].m_strCallsign;
            hop.m_dblStartDelay = node.m_dblStartDelay;
            hop.m_dblTransmissionDelay = node.m_dblTransmissionDelay;
            hop.m_dblPropagationWait = node.m_dblPropagationWait;
            hop.m_dblHoldWait = node.m_dblHoldWait;
            hop.m_dblConnectionOverhead = node.m_dblConnectionOverhead;
            hop.m_dblAutomaticForwardingDelay = node.m_dblAutomaticForwardingDelay;
            hop.m_dblManualForwardingDelay = node.m_dblManualForwardingDelay;
            hop.m_dblAdditionalForwardingDelay = node.m_dblAdditionalForwardingDelay;
            hop.m_dblCoLocatedTransferDelay = node.m_dblCoLocatedTransferDelay;
            hop.m_dblDelay = node.m_dblDelay;
            // Route cost is the larger of the node's route cost and delay, e.g. 30 and 45 give 45.
            hop.m_dblRouteCost = Math.Max(node.m_dblRouteCost, node.m_dblDelay);
            hop.m_intReliabilityRisk = node.m_intReliabilityRisk;
            hop.m_intRadioHopCount = node.m_intRadioHopCount;
            hop.m_intPactorMode = node.m_intPactorMode;
            hop.m_intPathQuality = node.m_intPathQuality;
            hop.m_intPathReliability = node.m_intPathReliability;
            for (int i = 2; i < lstPath.Count(); i++)
            {
                node = lstPath[i];
                // Start delay, delay, route cost, reliability risk and radio hop count are
                // overwritten by each later node, so the last node's values stand. The separate
                // delay parts are summed across nodes.
                hop.m_dblStartDelay = node.m_dblStartDelay;
                hop.m_dblDelay = node.m_dblDelay;
                hop.m_dblRouteCost = Math.Max(node.m_dblRouteCost, node.m_dblDelay);
                hop.m_intReliabilityRisk = node.m_intReliabilityRisk;
                hop.m_intRadioHopCount = node.m_intRadioHopCount;
                hop.m_dblTransmissionDelay += node.m_dblTransmissionDelay;
                hop.m_dblPropagationWait += node.m_dblPropagationWait;
                hop.m_dblHoldWait += node.m_dblHoldWait;
                hop.m_dblConnectionOverhead += node.m_dblConnectionOverhead;
                hop.m_dblAutomaticForwardingDelay += node.m_dblAutomaticForwardingDelay;
                hop.m_dblManualForwardingDelay += node.m_dblManualForwardingDelay;
                hop.m_dblAdditionalForwardingDelay += node.m_dblAdditionalForwardingDelay;
                hop.m_dblCoLocatedTransferDelay += node.m_dblCoLocatedTransferDelay;

                // Mode, quality and reliability keep the minimum over all nodes after the first.
                // For example, nodes with quality 60 then 40 give 40, while transmission delays of
                // 10 and 5 add up to 15.
                if (node.m_intPactorMode < hop.m_intPactorMode)
                    hop.m_intPactorMode = node.m_intPactorMode;
                if(node.m_intPathQuality < hop.m_intPathQuality)
                    hop.m_intPathQuality = node.m_intPathQuality;
                if (node.m_intPathReliability < hop.m_intPathReliability)
                    hop.m_intPathReliability = node.m_intPathReliability;
            }
            node = lstPath[lstPath.Count() - 1];
            hop.m_strDest = node.m_strCallsign;
            return hop;
        }
        //========================================
        private bool IsMasterRMS(string strCallsign)
        {
            // Only membership is tested; the stored values are not read.
            return (m_dicMasterRMS.ContainsKey(strCallsign));
        }
        //========================================
        private bool IsHybridRMS(string strCallsign)
        {
            // Unlike HybridWithInternet, only the second flag counts: 'A' or 'M' makes a known
            // station hybrid.
            bool blnIsHybrid = false;
            if (m_dicRMS.ContainsKey(strCallsign))
            {
                string strFlags = m_dicRMS[strCallsign];
                if (strFlags.Length >= 2)
                {
                    if (strFlags[1] == 'A' || strFlags[1] == 'M')
                        blnIsHybrid = true;
                }
            }
            return blnIsHybrid;
        }
        //========================================
        public bool ForwardingAllowed(string strCallsign, int intHour = -1)
        {
            // A station without a forwarding-hours entry may forward at any hour. The entry is
            // read as one character per hour, and '1' at the hour's index allows forwarding; hour
            // 3 checks the fourth character. A negative hour means the current UTC hour, and hours
            // above 23 are always allowed.
            if (m_dicForwardingHours.ContainsKey(strCallsign) == false)
                return true;
            if (intHour < 0)
            {
                intHour = DateTime.UtcNow.Hour;
            }
            if (intHour > 23)
                return true;
            string strHours = m_dicForwardingHours[strCallsign];
            if (strHours[intHour] == '1')
                return true;
            return false;
        }
        //========================================
        public bool IsCoLocatedRMS(string strSource, string strDestination)
        {
            // Only the source's list is searched, so the answer is directional. B listed under A
            // does not make A co-located with B unless A is also listed under B.
            if (m_dicCoLocatedRMS.ContainsKey(strSource))
            {
                List<string> lstCall = m_dicCoLocatedRMS[strSource];
                if (lstCall.Contains(strDestination))
                    return true;
            }
            return false;
        }
        //=======================================
        public string UnpackBootstrapFiles(string strXmlNetParam, string strXmlStationParam)
        {
            // Builds the first set of data files from a network parameters XML and a station
            // parameters XML. The steps run in order: misc values, Channels.txt and
            // AllChannels.dat, NetworkParameters.dat, ProgramVersions.dat, then the minimum path
            // data. The first step that returns a message stops the run, and "" means success.
            try
            {
                XMLclass xml = new XMLclass();
                string strXml;
                string strRead = "";
                string strMsg;
                XMLelement head=null;
                try
                {
                    // One XMLclass instance parses both strings. On a parse exception, its debug
                    // text is appended to the returned message.
                    head = xml.Parse(strXmlNetParam, true);
                }
                catch (Exception Ex)
                {
                    strXml = xml.GetDebugInfo();
                    return ("Exception parsing XML string: " + Ex.Message +
                        "; xml = " + strXml);
                }
                if(head == null)
                    return "Error parsing network parameters XML file";

                XMLelement objStationHead = null;
                try
                {
                    objStationHead = xml.Parse(strXmlStationParam, true);
                }
                catch (Exception Ex)
                {
                    strXml = xml.GetDebugInfo();
                    return ("Exception parsing station parameters XML: " + 
                        Ex.Message + "; xml = " + strXml);
                }
                if(objStationHead == null)
                    return "Error parsing station parameters XML file";

                // Set only after both documents have parsed. The finally block clears it on every
                // exit, including the returns that don't clear it themselves.
                m_blnMakingPropagationFiles = true;

                XMLelement objStationMisc = null;
                try
                {
                    objStationMisc = objStationHead.Find("misc");
                }
                catch (Exception Ex)
                {
                    return ("Exception parsing misc parameters in XML file: " + 
                        Ex.Message);
                }

                if (objStationMisc == null)
                {
                    m_blnMakingPropagationFiles = false;
                    return "Cannot find misc info in station XML file";
                }

                string strStationCallsign;
                string strGridSquare;
                try
                {
                    // The station callsign is used by each unpack step to drop the station's own
                    // entries from the network lists, so the station XML's values replace them.
                    strStationCallsign = objStationMisc.ValueOf("callsign","");
                    strGridSquare = objStationMisc.ValueOf("grid_square", "");
                }
                catch (Exception Ex)
                {
                    return ("Exception finding callsign or grid square in XML file: " +
                        Ex.Message);
                }

//***************Get Net Misc parameters
                strRead = "";
                // The gateway-access text from UnpackNetMisc lands in strRead; the call also sets
                // m_dblSFI.
                strMsg = UnpackNetMisc(head, ref strRead);
                if (strMsg != "")
                {
                    m_blnMakingPropagationFiles = false;
                    return strMsg;
                }
//***************Get Channel Net parameters
                strMsg = UnpackBootstrapChannels(head, objStationHead, 
                    strStationCallsign);
                if (strMsg != "")
                {
                    m_blnMakingPropagationFiles = false;
                    return strMsg;
                }

//***************Get Network Parameters
                strMsg = UnpackBootstrapNetParameters(head, objStationHead, 
                    strStationCallsign);
                if (strMsg != "")
                {
                    m_blnMakingPropagationFiles = false;
                    return strMsg;
                }
//***************Get Program Versions
                strMsg = UnpackBootstrapProgramVersions(head, objStationHead, 
                    strStationCallsign);
                if (strMsg != "")
                {
                    m_blnMakingPropagationFiles = false;
                    return strMsg;
                }
//***************Get Minimum Path Quality
                bool blnPropagationUpdated = false;
                // blnPropagationUpdated receives UnpackNetMPS's update flag.
                strMsg = UnpackNetMPS(head, ref blnPropagationUpdated);
                if (strMsg != "")
                {
                    m_blnMakingPropagationFiles = false;
                    return strMsg;
                }
                m_blnMakingPropagationFiles = false;
                return "";
            }
            catch (Exception Ex)
            {
                return ("Exception in UnpackBootstrapFiles: " + Ex.Message);
            }
            finally
            {
                m_blnMakingPropagationFiles = false;
            }

        }//End of UnpackBootstrapFiles
        //=======================================
        private string UnpackBootstrapChannels(XMLelement objNetHead, XMLelement objStationHead, 
            string strStationCallsign)
        {
            // With no network channel list, nothing is written and success is returned. A station
            // file without a trimode section is an error.
            XMLelement objList = objNetHead.Find("rms_channels");
            if (objList == null)
                return "";

            XMLelement objTrimode = objStationHead.Find("trimode");
            if (objTrimode == null)
            {
                return "The XML file does not have a section for Trimode";
            }
            StringBuilder sbdNetChan = new StringBuilder();

            // The station's own channels from its XML are written first, in pactor, winmor, rp
            // order. Network channels follow, kept only with at least six '|' fields and a first
            // field other than this station, e.g. "CALL|grid|freq|mode|hours|code".
            UnpackBootstrapTrimodeChannels(sbdNetChan, objTrimode, "pactor_channels",
                strStationCallsign);
            UnpackBootstrapTrimodeChannels(sbdNetChan, objTrimode, "winmor_channels",
                strStationCallsign);
            UnpackBootstrapTrimodeChannels(sbdNetChan, objTrimode, "rp_channels",
                strStationCallsign);
  
            string strC;
            string[] arrC;
            foreach (XMLelement objEl in objList.Elements(""))
            {
                strC = objEl.ValueOf("","");
                arrC = strC.Split('|');
                if (arrC.Count() >= 6 && arrC[0] != strStationCallsign)
                    sbdNetChan.AppendLine(strC);
            }

            // Any existing file is deleted before writing, and a failure returns a message naming
            // the path.
            string strFname = m_strDataDirectory + "Channels.txt";
            try
            {
                if (File.Exists(strFname) == true)
                    File.Delete(strFname);

                File.WriteAllText(strFname, sbdNetChan.ToString());
            }
            catch
            {
                return "Unable to create " + strFname;
            }
            //Since this is first time for the channels,
            //  this is a copy of the original channel file
            strFname = m_strDataDirectory + "AllChannels.dat";
            // The copy overwrites any existing AllChannels.dat, so both files hold the same lines.
            try
            {
                File.Copy(m_strDataDirectory + "Channels.txt", 
                    strFname, true);
            }
            catch
            {
                return ("Unable to copy " + m_strDataDirectory + "Channels.txt to " + strFname);
            }
            return "";
        }//End of UnpackBootstrapChannels
        //=======================================
        private void UnpackBootstrapTrimodeChannels(StringBuilder sbdChan, XMLelement objTrimode,
            string strChannelType, string strStationCallsign)
        {
            // A missing section adds nothing. Each child becomes one
            // "callsign|grid|frequency|mode|hours|service_code" line with absent values left
            // empty, so every line has the six fields the network filter requires.
            XMLelement objPactorChannels = objTrimode.Find(strChannelType);
            if (objPactorChannels == null)
            {
                return;
            }
            string strCallsign;
            string strGrid;
            string strFreq;
            string strMode;
            string strHours;
            string strRMSInfo;
            string strServiceCode;
            foreach (XMLelement objEl in objPactorChannels.Elements(""))
            {
                strCallsign = objEl.ValueOf("callsign", "");
                strGrid = objEl.ValueOf("grid_square", "");
                strFreq = objEl.ValueOf("frequency", "");
                strMode = objEl.ValueOf("mode", "");
                strHours = objEl.ValueOf("hours", "");
                strServiceCode = objEl.ValueOf("service_code", "");
                strRMSInfo = strCallsign + "|" + strGrid + "|" + strFreq + "|" + 
                    strMode + "|" + strHours + "|" + strServiceCode;
                sbdChan.AppendLine(strRMSInfo);
            }
        }//End of UnpackBootstrapTrimodeChannels
        //=======================================
        public string UnpackBootstrapNetParameters(XMLelement objNetHead, XMLelement objStationHead, 
            string strStationCallsign)
        {
            // If either list is missing, "" is returned and no file is written. Station parameters
            // go first as "CALL$Tag$value" lines.
            XMLelement objNetParamList = objNetHead.Find("registered_parameters");
            if (objNetParamList == null)
                return "";
            XMLelement objStationParamList = objStationHead.Find("network_parameters");
            if (objStationParamList == null)
                return "";

            StringBuilder sbdParam = new StringBuilder();
            UnpackStationBootstrapNetParameters(sbdParam, objStationParamList, strStationCallsign);

            string strC;
            string[] arrC;
            foreach (XMLelement objEl in objNetParamList.Elements(""))
            {
                strC = objEl.ValueOf("", "");
                arrC = strC.Split('$');
                // Network entries need at least three '$' fields, e.g. "CALL$HopDelay$5". The
                // station's own entries and all RMSRelayVersion records are dropped.
                if (arrC.Count() >= 3 && arrC[0] != strStationCallsign &&
                    arrC[1] != "RMSRelayVersion")
                    sbdParam.AppendLine(strC);
            }

            string strFname = m_strDataDirectory + "NetworkParameters.dat";
            try
            {
                if (File.Exists(strFname) == true)
                    File.Delete(strFname);

                File.WriteAllText(strFname, sbdParam.ToString());
            }
            catch
            {
                return "Unable to create " + strFname;
            }

            return "";
        }//End of UnpackBootstrapNetParameters
        //=======================================
        private void UnpackStationBootstrapNetParameters(StringBuilder sbdParam, XMLelement objStationParamList,
            string strStationCallsign)
        {
            // Each non-empty XML value maps to a fixed tag, and empty or absent values are left
            // out; hopdelay "5" gives "CALL$HopDelay$5".
            string strVal = objStationParamList.ValueOf("hopdelay","");
            if (strVal != "")
                sbdParam.AppendLine(strStationCallsign + "$HopDelay$" + strVal);
            strVal = objStationParamList.ValueOf("allowed_frequencies", "");
            if (strVal != "")
                sbdParam.AppendLine(strStationCallsign + "$AllowFreq$" + strVal);
            strVal = objStationParamList.ValueOf("excluded_frequencies", "");
            if (strVal != "")
                sbdParam.AppendLine(strStationCallsign + "$ExFreq$" + strVal);
            strVal = objStationParamList.ValueOf("p3_frequencies", "");
            if (strVal != "")
                sbdParam.AppendLine(strStationCallsign + "$P3Freq$" + strVal);
            strVal = objStationParamList.ValueOf("excluded_rms", "");
            if (strVal != "")
                sbdParam.AppendLine(strStationCallsign + "$ExRMS$" + strVal);
            strVal = objStationParamList.ValueOf("min_required_path", "");
            if (strVal != "")
                sbdParam.AppendLine(strStationCallsign + "$MinReqPath$" + strVal);
            strVal = objStationParamList.ValueOf("propagation_override", "");
            if (strVal != "")
                sbdParam.AppendLine(strStationCallsign + "$PropOverride$" + strVal);
            strVal = objStationParamList.ValueOf("forwarding_hours", "");
            if (strVal != "")
                sbdParam.AppendLine(strStationCallsign + "$ForwardingHours$" + strVal);
            strVal = objStationParamList.ValueOf("colocated_rms", "");
            if (strVal != "")
                sbdParam.AppendLine(strStationCallsign + "$CoLocatedRMS$" + strVal);
        }//End of UnpackStationBootstrapNetParameters
        //=======================================
        public string UnpackBootstrapProgramVersions(XMLelement objNetHead, XMLelement objStationHead,
            string strStationCallsign)
        {
            // A missing version list, misc section, version or options returns "" without writing
            // ProgramVersions.dat.
            XMLelement objVerList = objNetHead.Find("program_versions");
            if (objVerList == null)
                return "";
            XMLelement objStationMisc = objStationHead.Find("misc");
            if (objStationMisc == null)
                return "";

            string strVersion = objStationMisc.ValueOf("rms_relay_version", "");
            string strOptions = objStationMisc.ValueOf("rms_relay_options", "");
            string strServiceCodes = objStationMisc.ValueOf("service_codes", "");
            string strGridSquare = objStationMisc.ValueOf("grid_square", "");

            if ((strVersion == "") || (strOptions == ""))
            {
                return "";
            }
            StringBuilder sbdVer = new StringBuilder();
            // The station's own record comes first: "CALL$RMSRelayVersion$" followed by the
            // current UTC date from FormatStandardDate, then version, options, service codes and
            // grid square, all ';'-separated. Network records for the same callsign are dropped.
            sbdVer.AppendLine(strStationCallsign + "$RMSRelayVersion$" + 
                FormatStandardDate(DateTime.UtcNow) + ";" + strVersion + ";" + 
                strOptions + ";" + strServiceCodes + ";" + strGridSquare);
            string strC;
            string[] arrC;
            foreach (XMLelement objEl in objVerList.Elements(""))
            {
                strC = objEl.ValueOf("", "");
                arrC = strC.Split('$');
                if (arrC.Count() >= 3 && arrC[0] != strStationCallsign)
                    sbdVer.AppendLine(strC);
            }

            string strFname = m_strDataDirectory + "ProgramVersions.dat";
            try
            {
                if (File.Exists(strFname) == true)
                    File.Delete(strFname);

                File.WriteAllText(strFname, sbdVer.ToString());
            }
            catch
            {
                return "Unable to create " + strFname;
            }
            return "";
        }//End of UnpackBootstrapProgramVersions
        //=======================================
        public string UnpackNetParameters(string strXML,
            ref string strHasGatewayAccess, ref bool blnBuildPropagationMatrix,
            ref bool blnUpdatedChannels, ref bool blnUpdatedNetParameters,
            ref bool blnUpdatedProgramVersions, ref bool blnUpdatedMPS)
        {
            // Applies a network update XML in this order: misc values, channels, network
            // parameters, program versions, minimum path data. The ref flags report what changed
            // and whether the propagation matrix needs rebuilding. Each step is logged, and the
            // first failure clears m_blnMakingPropagationFiles and returns its message.
            XMLclass xml = new XMLclass();
            this.MatrixLog("Starting UnpackNetParameters");
            // Gateway access and the rebuild request are reset first, so an early failure reports
            // neither.
            strHasGatewayAccess = "False";
            blnBuildPropagationMatrix = false;
            string strMsg;
            XMLelement head = xml.Parse(strXML, true);
            if (head == null)
            {
                this.MatrixLog("Error parsing XML file");
                return "Error parsing XML file";
            }
            m_blnMakingPropagationFiles = true;
            this.MatrixLog("Set MakingPropagationFiles = " + 
                m_blnMakingPropagationFiles.ToString());
//***************Get Net Misc parameters
            strMsg = UnpackNetMisc(head, ref strHasGatewayAccess);
            if (strMsg != "")
            {
                this.MatrixLog("Error unpacking Misc param: " + strMsg);
                m_blnMakingPropagationFiles = false;
                this.MatrixLog("Set MakingPropagationFiles = " + 
                    m_blnMakingPropagationFiles.ToString());
                return strMsg;
            }
//***************Get Channel Net parameters
            strMsg = UnpackNetChannels(head, ref blnBuildPropagationMatrix, ref blnUpdatedChannels);
            if (strMsg != "")
            {
                this.MatrixLog("Error unpacking NetChannels: " + strMsg);
                m_blnMakingPropagationFiles = false;
                this.MatrixLog("Set MakingPropagationFiles = " + 
                    m_blnMakingPropagationFiles.ToString());
                return strMsg;
            }

//***************Get Network Parameters
            strMsg = UnpackNetNetworkParameters(head, 
                ref blnBuildPropagationMatrix, ref blnUpdatedNetParameters);
            if (strMsg != "")
            {
                this.MatrixLog("Error unpackacking NetworkParameters: " + strMsg);
                m_blnMakingPropagationFiles = false;
                this.MatrixLog("Set MakingPropagationFiles = " + 
                    m_blnMakingPropagationFiles.ToString());
                return strMsg;
            }
//***************Get Program Versions
            strMsg = UnpackProgramVersions(head, ref blnBuildPropagationMatrix,
                ref blnUpdatedProgramVersions);
            if (strMsg != "")
            {
                this.MatrixLog("Error unpacking ProgramVersions: " + strMsg);
                m_blnMakingPropagationFiles = false;
                this.MatrixLog("Set MakingPropagationFiles = " + 
                    m_blnMakingPropagationFiles.ToString());
                return strMsg;
            }
//***************Get Minimum Path Quality
            strMsg = UnpackNetMPS(head, ref blnUpdatedMPS);
            if (strMsg != "")
            {
                this.MatrixLog("Error unpacking NetMPS: " + strMsg);
                m_blnMakingPropagationFiles = false;
                this.MatrixLog("Set MakingPropagationFiles = " + 
                    m_blnMakingPropagationFiles.ToString());
                return strMsg;
            }
            
            this.MatrixLog("Finished UnpackNetParameters");
            m_blnMakingPropagationFiles = false;
            this.MatrixLog("Set MakingPropagationFiles = " + 
                m_blnMakingPropagationFiles.ToString());
            return "";
        }//End of UnpackNetParameters
        //=======================================
        private string UnpackNetMisc(XMLelement objHead, ref string strHasGatewayAccess)
        {
            try
            {
                // Preset so that a missing misc section or an exception leaves gateway access at
                // "False".
                strHasGatewayAccess = "False";

                XMLelement objMisc = objHead.Find("misc");
                if (objMisc == null)
                    return "XML document is missing the Misc section";
                string strDateTime = objMisc.ValueOf("datetime", "");
                // sfi defaults to 100 when the element is absent.
                m_dblSFI = objMisc.dblValueOf("sfi", 100);
                string strGAflag = objMisc.ValueOf("ga_flag", "");
                // The ga_flag text is passed to DecryptString with the document's datetime value,
                // and the result is what the caller receives.
                strHasGatewayAccess = DecryptString(strGAflag, strDateTime);
                return "";
            }
            catch (Exception Ex)
            {
                return ("Exception in UnpackNetMisc: " + Ex.Message);
            }
        }//End of UnpackNetMisc
        //======================================
        private string UnpackNetChannels(XMLelement objHead, ref bool blnBuildPropagationMatrix,
            ref bool blnUpdatedChannels)
        {
            try
            {
                // With no channel list, both files stay untouched and blnUpdatedChannels stays
                // false.
                blnUpdatedChannels = false;
                XMLelement objList = objHead.Find("rms_channels");
                if (objList == null)
                    return "";
                StringBuilder sbdNetChan = new StringBuilder();
                // Network lines are written unfiltered, unlike the bootstrap path, which drops the
                // station's own lines and needs six fields.
                foreach (XMLelement objEl in objList.Elements(""))
                {
                    sbdNetChan.AppendLine(objEl.ValueOf("",""));
                }

                // AllChannels.dat is written first, then the same text goes to Channels.txt. The
                // flags are set after each successful write, so a failure on the second file still
                // leaves them reporting an update.
                string strFname = m_strDataDirectory + "AllChannels.dat";
                try
                {
                    if (File.Exists(strFname) == true)
                        File.Delete(strFname);

                    File.WriteAllText(strFname, sbdNetChan.ToString());
                    blnBuildPropagationMatrix = true;
                    blnUpdatedChannels = true;
                }
                catch
                {
                    return "Unable to create " + strFname;
                }
//Since this has been updated, it should take place immediately,
// so a copy is placed in Channels
                strFname = m_strDataDirectory + "Channels.txt";
                try
                {
                    if (File.Exists(strFname) == true)
                        File.Delete(strFname);

                    File.WriteAllText(strFname, sbdNetChan.ToString());
                    blnBuildPropagationMatrix = true;
                    blnUpdatedChannels = true;
                }
                catch
                {
                    return "Unable to create " + strFname;
                }

                return "";
            }
            catch (Exception Ex)
            {
                return ("Exception in UnpackNetChannels: " + 
                    Ex.Message);
            }
        }//End of UnpackNetChannels
    }//End of RouteCalculation class
}//End of RoutingLib namespace
