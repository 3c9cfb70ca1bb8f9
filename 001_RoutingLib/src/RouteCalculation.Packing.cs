/*
 * Builds the compact update packet a relay station downloads, and decides which stations and
 * frequencies it may use. PackNetworkParameters drives the packet: it writes a misc block, then
 * calls one packer per section. Each packer hashes its current data and writes its block only when
 * that hash differs from the one the requester supplied, so an up-to-date requester gets an almost
 * empty packet. Data comes from the local database or the remote interop client, chosen by
 * m_blnUseLocalDatabase. GetAllChannels rewrites AllChannels.dat, which GatewayChannelReport and
 * GetChannelUpdateFile later read. The frequency and blocking checks read per-callsign allow,
 * block and P3 lists held in shared dictionary fields.
 */
namespace RoutingLib {
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Text;
    using RMSDatabaseLib;
    using WinlinkInterop;
    using WinlinkServiceClasses;

    public partial class RouteCalculation {

        /// <summary>
        /// Returns an empty string when strCallsign may transmit a signal of width dblSignalWidth
        /// centred on strCenterFrequency. Otherwise it returns a reason that lists either the allow
        /// ranges that were tried or the block range that matched. A callsign with no allow list is
        /// allowed unless one of its block ranges overlaps the signal.
        /// </summary>
        private string RMSFrequencyOK(string strCallsign, string strCenterFrequency, double dblSignalWidth = 2.8) {
            bool blnOK = true;
            string strReason = "";
            double dblHalfSignalWidth = dblSignalWidth / 2;
            // The centre is divided by 1000 so it matches the units of the range strings; for
            // example '14105000' with the default width 2.8 gives the span 14103.6 to 14106.4.
            double dblFreq = ConvertStringToDouble(strCenterFrequency) / 1000;
            double dblStart = dblFreq - dblHalfSignalWidth;
            double dblFinish = dblFreq + dblHalfSignalWidth;

            // Having an allow list makes the channel forbidden unless the whole span fits inside
            // one 'start-finish' range; entries without exactly one '-' are only added to the
            // reason text.
            if (m_dicAllowedFrequency.ContainsKey(strCallsign)) {
                blnOK = false;
                strReason = "Allow:";
                List<string> lst = m_dicAllowedFrequency[strCallsign];
                foreach (string strFreq in lst) {
                    strReason += " " + strFreq;
                    string[] arrFreq = strFreq.Split('-');
                    if (arrFreq.Length == 2) {
                        double dblRangeStart = ConvertStringToDouble(arrFreq[0]);
                        double dblRangeFinish = ConvertStringToDouble(arrFreq[1]);
                        // Containment test: with the span 14103.6 to 14106.4, the range
                        // 14100-14110 passes, but 14104-14110 fails because the span starts below
                        // it.
                        if ((dblStart >= dblRangeStart) && (dblFinish <= dblRangeFinish)) {
                            blnOK = true;
                            break;
                        }
                    }
                }
                // On success the accumulated allow text is dropped; on failure two spaces are
                // appended, and the block check below is then skipped because blnOK is false.
                if (blnOK) {
                    strReason = "";
                } else {
                    strReason += "  ";
                }
            }

            // Block ranges are checked only when the allow test passed, and any overlap at all,
            // even touching at one edge, blocks the channel.
            if (blnOK && m_dicBlockedFrequency.ContainsKey(strCallsign)) {
                List<string> lst = m_dicBlockedFrequency[strCallsign];
                foreach (string strFreq in lst) {
                    string[] arrFreq = strFreq.Split('-');
                    if (arrFreq.Length == 2) {
                        double dblRangeStart = ConvertStringToDouble(arrFreq[0]);
                        double dblRangeFinish = ConvertStringToDouble(arrFreq[1]);
                        // Overlap test: the span 14103.6 to 14106.4 is blocked by 14106-14120,
                        // since 14106.4 >= 14106 and 14103.6 <= 14120.
                        if ((dblFinish >= dblRangeStart) && (dblStart <= dblRangeFinish)) {
                            blnOK = false;
                            strReason += "Block: " + strFreq;
                            break;
                        }
                    }
                }
            }

            if (blnOK) {
                return "";
            }
            return strReason;
        }

        /// <summary>
        /// Decides whether a requested level fits the channel level from FreqPactorMode, which is
        /// always 2 or 4. Level 9 needs a channel level of at least 3, so it passes only on level-4
        /// channels. Any other level passes when it does not exceed the channel level, so level 3
        /// fails on a level-2 channel.
        /// </summary>
        public bool FreqAllowMode(string strCallsign, double dblFreq, int intPactorLevel) {
            int intChannelLevel = FreqPactorMode(strCallsign, dblFreq);
            if (intPactorLevel == 9) {
                return intChannelLevel >= 3;
            }

            return intPactorLevel <= intChannelLevel;
        }

        /// <summary>
        /// Returns 4 for callsigns with no P3 list, or when the window around dblFreq fits inside
        /// one of the listed ranges, and 2 otherwise. The window runs from 1.5 below to 0.9 above
        /// dblFreq, so 14105 gives 14103.5 to 14105.9; malformed entries are skipped.
        /// </summary>
        public int FreqPactorMode(string strCallsign, double dblFreq) {
            if (!m_dicP3Frequency.ContainsKey(strCallsign)) {
                return 4;
            }

            double dblStart = dblFreq - 1.5;
            double dblFinish = dblStart + 2.4;
            List<string> lst = m_dicP3Frequency[strCallsign];
            foreach (string strP3 in lst) {
                string[] arrP3 = strP3.Split('-');
                if (arrP3.Length == 2) {
                    double dblRangeStart = ConvertStringToDouble(arrP3[0]);
                    double dblRangeFinish = ConvertStringToDouble(arrP3[1]);
                    if ((dblStart >= dblRangeStart) && (dblFinish <= dblRangeFinish)) {
                        return 4;
                    }
                }
            }
            return 2;
        }

        /// <summary>
        /// Checks the global block list before the per-source list, so a destination on it is
        /// refused from every source. A source with no entry in m_dicBlockedRMS may reach any other
        /// destination. Matching is exact, case-sensitive string equality.
        /// </summary>
        private bool RMScanConnect(string strSource, string strDestination) {
            if (m_lstGlobalBlockRMS.Contains(strDestination)) {
                return false;
            }
            if (!m_dicBlockedRMS.ContainsKey(strSource)) {
                return true;
            }
            List<string> lst = m_dicBlockedRMS[strSource];
            foreach (string strCall in lst) {
                if (strDestination == strCall) {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Reverse lookup: returns one BlockClass, with reason ExcludedOther and cost dblInfCost,
        /// for every source whose block list names strCallsign. Each source appears at most once
        /// because dictionary keys are unique. The result is an empty list rather than null when no
        /// block dictionary exists or nothing matches.
        /// </summary>
        public List<BlockClass> BlockingRMS(string strCallsign) {
            List<BlockClass> lstBlock = new List<BlockClass>();
            if (m_dicBlockedRMS == null) {
                return lstBlock;
            }
            foreach (KeyValuePair<string, List<string>> kvp in m_dicBlockedRMS) {
                if (kvp.Value.Contains(strCallsign)) {
                    BlockClass objBlock = new BlockClass(kvp.Key, BlockReason.ExcludedOther, dblInfCost, 0);
                    lstBlock.Add(objBlock);
                }
            }
            return lstBlock;
        }
        /// <summary>
        /// Assembles the packet section by section in a fixed order: misc, network parameters,
        /// channels, pickup stations, passwords and group addresses. Any section returning
        /// non-empty text aborts the whole packet: the text goes to strErrorMessage and null is
        /// returned, so callers must check for null.
        /// </summary>
        public string PackNetworkParameters(NetworkUpdateParameters objPackParams) {
            int intValue = 0;
            // The size log is written only when the site callsign is one of the two listed values.
            bool blnLog = (objPackParams.strSiteCallsign == "N0CALL") || (objPackParams.strSiteCallsign == "N1CALL");
            // One timestamp is shared by the misc block, the password section and the group
            // address encryption, so every section of a packet carries the same time.
            string strDateTime = CurrentNetTime();
            string strResult = "";

            StringBuilder sbLog = new StringBuilder();
            sbLog.AppendLine("--- Created " + FormatNetTime(System.DateTime.UtcNow) + " ---");

            XMLlib.XMLclass objXML = new XMLlib.XMLclass();
            // BeginRecord must come before the outer block, and EndRecord below closes the record
            // and yields the packet text; every section writes between the two.
            objXML.BeginRecord(2);
            objXML.BeginBlock("network_parameters", "", "");

            //######## Section Misc
            strResult = PackNetMisc(objXML, objPackParams.strFromCallsign, objPackParams.strCallsign, strDateTime);
            if (strResult != "") {
                objPackParams.strErrorMessage = strResult;
                return null;
            }

            // Each section's size is the growth of the XML size since the previous mark, and
            // intValue carries that mark forward; marks of 120 then 450 log a network parameter
            // size of 330.
            int intPosition = objXML.Size();
            int intSize = intPosition - intValue;
            sbLog.AppendLine("Misc = " + intSize.ToString());
            intValue = intPosition;

            //######## Section Network Parameters
            strResult = PackNetNetworkParameters(objPackParams.strSiteCallsign, objPackParams.strServiceCodes, objXML, objPackParams.strNetParamHash, objPackParams.strProgramVerHash);
            if (strResult != "") {
                objPackParams.strErrorMessage = strResult;
                return null;
            }

            intPosition = objXML.Size();
            intSize = intPosition - intValue;
            sbLog.AppendLine("Net Param = " + intSize.ToString());
            intValue = intPosition;

            //######## Section RMS Channels
            strResult = PackNetChannels(objXML, objPackParams.strCallsign, objPackParams.strServiceCodes, objPackParams.strChannelHash);
            if (strResult != "") {
                objPackParams.strErrorMessage = strResult;
                return null;
            }

            intPosition = objXML.Size();
            intSize = intPosition - intValue;
            sbLog.AppendLine("Channels = " + intSize.ToString());
            intValue = intPosition;

            //######## Section Message Pickup Stations
            strResult = PackNetMPS(objXML, objPackParams.strCallsign, objPackParams.strServiceCodes, objPackParams.strMPSHash);
            if (strResult != "") {
                objPackParams.strErrorMessage = strResult;
                return null;
            }

            intPosition = objXML.Size();
            intSize = intPosition - intValue;
            sbLog.AppendLine("MPS = " + intSize.ToString());
            intValue = intPosition;

            //######## Section Passwords
            strResult = "";
            // The password section is built only when a challenge is supplied; otherwise strResult
            // stays empty and the section logs a size of zero.
            if (objPackParams.strPasswordChallenge != "") {
                strResult = PackPasswordHashcodes(objPackParams.strSiteCallsign, objPackParams.strPasswordChallenge, objPackParams.strServiceCodes, objXML, strDateTime, objPackParams.strPasswordHashcodesHash);
            }
            if (strResult != "") {
                objPackParams.strErrorMessage = strResult;
                return null;
            }

            intPosition = objXML.Size();
            intSize = intPosition - intValue;
            sbLog.AppendLine("Passwords = " + intSize.ToString());
            intValue = intPosition;

            //######## Section Group Addresses
            strResult = PackGroupAddresses(objPackParams.strSiteCallsign, objXML, strDateTime, objPackParams.strGroupAddressHash);
            if (strResult != "") {
                objPackParams.strErrorMessage = strResult;
                return null;
            }

            intPosition = objXML.Size();
            intSize = intPosition - intValue;
            sbLog.AppendLine("Group addresses = " + intSize.ToString());
            intValue = intPosition;

            // The outer block must be closed before EndRecord; the logged total is the length of
            // the finished packet text.
            objXML.EndBlock();
            string strPacket = objXML.EndRecord();
            intSize = strPacket.Length;
            sbLog.AppendLine("Total Size = " + intSize.ToString());
            string strSize = sbLog.ToString();

            if (blnLog) {
                // A failure to write the size log is ignored, so it never stops the packet from
                // being returned.
                try {
                    System.IO.File.WriteAllText(m_strDataDirectory + "NetUpdateSize.txt", strSize);
                } catch {
                }
            }

            return strPacket;
        }

        /// <summary>
        /// Writes the misc block and always returns an empty string. The ga_flag element carries
        /// encrypted text: 'True' when a preparer callsign is given, 'Bootstrap' when it is empty.
        /// Both are passed to EncryptString with the packet time as the second argument.
        /// </summary>
        private string PackNetMisc(XMLlib.XMLclass objXML, string strFromCallsign, string strCallsign, string strDateTime) {
            objXML.BeginBlock("misc", "", "");

            objXML.AddElement("file_version", "1.0");
            if (strFromCallsign != "") {
                objXML.AddElement("prepared_by", strFromCallsign);
            }
            objXML.AddElement("datetime", strDateTime);
            objXML.AddElement("sfi", m_dblSFI.ToString());
            bool blnGrid = true;
            string strReceiver;
            if (strFromCallsign != "") {
                // Concatenating with an empty string turns the bool into its text form, which is
                // 'True' here.
                strReceiver = EncryptString("" + blnGrid, strDateTime);
            } else {
                strReceiver = EncryptString("Bootstrap", strDateTime);
            }
            objXML.AddElement("ga_flag", strReceiver);

            objXML.EndBlock();
            return "";
        }
        /// <summary>
        /// Fetches all parameter records and keeps only those whose callsign MatchRMSServiceCodes
        /// accepted. It then emits up to two blocks: registered_parameters for ordinary parameters
        /// and program_versions for RMSRelayVersion records. Each block is sent only when the hash
        /// of its text differs from the requester's hash. Returns error text only when the download
        /// fails.
        /// </summary>
        private string PackNetNetworkParameters(string strSiteCallsign, string strServiceCodes, XMLlib.XMLclass objXML, string strNetworkParamHash, string strProgramVerHash) {

            List<WinlinkServiceClasses.ParamRecord> lstParameters;
            if (m_blnUseLocalDatabase) {
                lstParameters = m_objSQLdatabase.GetAllNetworkParameters();
            } else {
                lstParameters = m_objWL2KInterop.GetAllNetworkParameters();
            }
            if (lstParameters == null) {
                return "Unable to download global network parameters";
            }

            // Only callsigns present in this dictionary contribute records to either the hash text
            // or the blocks.
            Dictionary<string, string> dicRMSServices = MatchRMSServiceCodes(lstParameters, strServiceCodes);

            StringBuilder sbNetworkParams = new StringBuilder();
            StringBuilder sbRMSverions = new StringBuilder();
            int intCountRMS = 0;
            string strParameters;
            string strHash;
            foreach (ParamRecord objParam in lstParameters) {
                if (!dicRMSServices.ContainsKey(objParam.Callsign)) {
                    continue;
                }
                // Each record becomes 'callsign$param$value', with every '|' in the value turned
                // into ';'.
                strParameters = objParam.Callsign + "$" + objParam.Param + "$" + objParam.Value.Replace('|', ';');
                // For the version hash, an RMSRelayVersion record counts only if all of these
                // hold: it has at least three '|' fields, it is newer than intRMSExpirationDays,
                // its callsign has no '-', and its third field starts with '*' followed by
                // anything but 'C'.
                if (objParam.Param == "RMSRelayVersion") {
                    DateTime dtFreshness = objParam.Timestamp;
                    string strCallsign = objParam.Callsign;
                    string[] arrFields = objParam.Value.Split('|');
                    if (arrFields.Count() >= 3) {
                        string strVersion = arrFields[1];
                        string strKeyString = arrFields[2];
                        double dblDays = DateTime.UtcNow.Subtract(dtFreshness).TotalDays;
                        if (dblDays < intRMSExpirationDays) {
                            if (strKeyString.Length >= 2) {
                                if (!strCallsign.Contains('-')) {
                                    if ((strKeyString[0] == '*') && (strKeyString[1] != 'C')) {
                                        sbRMSverions.AppendLine(strParameters);
                                        intCountRMS++;
                                    }
                                }
                            }
                        }
                    }

                } else if (!objParam.Param.EndsWith("Usage")) {
                    // Parameters whose names end in 'Usage' are left out of both the hash text and
                    // the block.
                    sbNetworkParams.AppendLine(strParameters);
                }
            }

            // NetworkParams
            strHash = GenerateHash(sbNetworkParams.ToString());
            // The block is rebuilt from lstParameters with the same filters used for the hash text
            // above, so what is sent matches what was hashed.
            if (strHash != strNetworkParamHash) {
                objXML.BeginBlock("registered_parameters", "", "");
                foreach (ParamRecord objParam in lstParameters) {
                    if (!dicRMSServices.ContainsKey(objParam.Callsign)) {
                        continue;
                    }
                    if (objParam.Param == "RMSRelayVersion") {
                        continue;
                    }
                    if (objParam.Param.EndsWith("Usage")) {
                        continue;
                    }
                    strParameters = objParam.Callsign + "$" + objParam.Param + "$" + objParam.Value.Replace('|', ';');
                    objXML.AddElement("param", strParameters);
                }
                objXML.EndBlock();
            }

            // ProgramVersions
            strHash = GenerateHash(sbRMSverions.ToString());
            // This pass sends every RMSRelayVersion record of an accepted callsign; the freshness,
            // callsign and key tests above only shape the hash text.
            if (strHash != strProgramVerHash) {
                objXML.BeginBlock("program_versions", "", "");
                foreach (ParamRecord objParam in lstParameters) {
                    if (!dicRMSServices.ContainsKey(objParam.Callsign)) {
                        continue;
                    }
                    if (objParam.Param != "RMSRelayVersion") {
                        continue;
                    }
                    strParameters = objParam.Callsign + "$" + objParam.Param + "$" + objParam.Value.Replace('|', ';');
                    objXML.AddElement("param", strParameters);
                }
                objXML.EndBlock();
            }

            return "";
        }

        /// <summary>
        /// Maps each callsign to the third field of its RMSRelayVersion value, provided that value
        /// lists a service code in common with the space-separated request codes. A value needs at
        /// least four '|' fields, with its codes in the fourth. For 'x|1.0|*A|PUBLIC EMCOMM' and
        /// request 'PUBLIC', the callsign maps to '*A'. Only the first matching record per callsign
        /// is kept.
        /// </summary>
        private Dictionary<string, string> MatchRMSServiceCodes(List<ParamRecord> lstParameters, string strServiceCodes) {
            string[] arrRequestCodes = strServiceCodes.Split(' ');

            Dictionary<string, string> dicRMSServiceCodes = new Dictionary<string, string>();
            // GLOBAL is seeded first with '*C', so global parameters always pass the callsign
            // filter whatever service codes are requested.
            dicRMSServiceCodes.Add("GLOBAL", "*C");

            foreach (ParamRecord objParam in lstParameters) {
                if (objParam.Param != "RMSRelayVersion") {
                    continue;
                }
                string[] arrFields = objParam.Value.Split('|');
                if (arrFields.Length < 4) {
                    continue;
                }
                string[] arrParamCodes = arrFields[3].Split(' ');
                bool blnFound = false;
                foreach (string strP in arrParamCodes) {
                    if (arrRequestCodes.Contains(strP)) {
                        blnFound = true;
                        break;
                    }
                }
                if (!blnFound) {
                    continue;
                }
                if (!dicRMSServiceCodes.ContainsKey(objParam.Callsign)) {
                    dicRMSServiceCodes.Add(objParam.Callsign, arrFields[2]);
                }
            }
            return dicRMSServiceCodes;
        }

        /// <summary>
        /// Sends the channel list only when the hash of its lines, each ending in a newline,
        /// differs from strChannelHash. GetAllChannels runs in either case and so rewrites
        /// AllChannels.dat. Returns error text only when the channel download fails.
        /// </summary>
        private string PackNetChannels(XMLlib.XMLclass objXML, string strCallsign, string strServiceCodes, string strChannelHash) {

            List<string> lstGateways = GetAllChannels(strServiceCodes);
            if (lstGateways == null) {
                return "Unable to download list of RMS channels";
            }

            StringBuilder sbChanHash = new StringBuilder();
            foreach (string strLine in lstGateways) {
                sbChanHash.AppendLine(strLine);
            }
            string strHash = GenerateHash(sbChanHash.ToString());
            if (strHash == strChannelHash) {
                return "";
            }

            objXML.BeginBlock("rms_channels", "", "");
            foreach (string strChannel in lstGateways) {
                objXML.AddElement("chan", strChannel);
            }
            objXML.EndBlock();

            return "";
        }
        /// <summary>
        /// Groups the valid pickup station entries by client callsign into lines like
        /// 'CLIENT:RMS1;RMS2'. These are sent as the registered_mps block when their hash differs
        /// from strMPSHash. Returns error text only if the record list cannot be fetched.
        /// </summary>
        private string PackNetMPS(XMLlib.XMLclass objXML, string strCallsign, string strServiceCodes, string strMPSHash) {

            // Message pickup stations
            List<MessagePickupStationRecord> lstMessagePickupStations;
            if (m_blnUseLocalDatabase) {
                lstMessagePickupStations = m_objSQLdatabase.GetAllMPS();
            } else {
                lstMessagePickupStations = m_objWL2KInterop.GetAllMPS(strCallsign);
            }
            if (lstMessagePickupStations == null) {
                return "Unable to access a CMS";
            }

            // Pack all the entries for each client
            SortedDictionary<string, List<string>> dicMPS = new SortedDictionary<string, List<string>>();
            foreach (MessagePickupStationRecord objMPS in lstMessagePickupStations) {
                string strClient = objMPS.Callsign;
                string strRMS = objMPS.MpsCallsign;
                // Entries whose station fails CheckMPSvalidRMS are dropped before grouping, so a
                // client with no valid station produces no line.
                if (!CheckMPSvalidRMS(strRMS)) {
                    continue;
                }
                // Repeated station callsigns for one client are not removed and appear twice in
                // that client's line.
                if (dicMPS.ContainsKey(strClient)) {
                    dicMPS[strClient].Add(strRMS);
                } else {
                    List<string> lstRMS = new List<string>();
                    lstRMS.Add(strRMS);
                    dicMPS.Add(strClient, lstRMS);
                }
            }

            // Pack each callsign/client callsign entry
            StringBuilder sbMPSnames = new StringBuilder();
            List<string> lstLines = new List<string>();
            foreach (KeyValuePair<string, List<string>> kvp in dicMPS) {
                string strLine = kvp.Key + ":";
                bool blnComma = true;
                List<string> lstRMS = kvp.Value;
                foreach (string strCall in lstRMS) {
                    // The first station is written without a separator and every later one is
                    // preceded by ';'.
                    if (blnComma) {
                        blnComma = false;
                    } else {
                        strLine += ";";
                    }
                    strLine += strCall;
                }
                lstLines.Add(strLine);
                sbMPSnames.AppendLine(strLine);
            }

            string strHashcode = GenerateHash(sbMPSnames.ToString());
            if (strHashcode == strMPSHash) {
                return "";
            }

            objXML.BeginBlock("registered_mps", "", "");
            foreach (string strLine in lstLines) {
                objXML.AddElement("mps", strLine);
            }
            objXML.EndBlock();

            return "";
        }

        /// <summary>
        /// Fetches HF channel records for the service codes and returns one line per record as
        /// 'callsign|grid|frequency|mode|hours|servicecode'. As a side effect it replaces the field
        /// lstAllChannels and rewrites AllChannels.dat, whose lines carry a seventh field with the
        /// current time; a write failure is ignored. Returns null when the fetch fails.
        /// </summary>
        public List<string> GetAllChannels(string strServiceCodes, string strModes = "") {
            List<GatewayChannelReportRecord> lstChannels;
            if (m_blnUseLocalDatabase) {
                lstChannels = m_objSQLdatabase.GatewayChannelReportHF(strServiceCodes, strModes);
            } else {
                lstChannels = m_objWL2KInterop.GatewayChannelReportHF(strServiceCodes, strModes);
            }
            if (lstChannels == null) {
                return null;
            }

            lstAllChannels = new List<string>();
            StringBuilder sbChans = new StringBuilder();
            foreach (GatewayChannelReportRecord objRec in lstChannels) {
                // Hours of '24/7' become '00-23' in all three outputs, so readers see one hours
                // format.
                sbChans.AppendLine(
                    objRec.Callsign + "|" +
                    objRec.Gridsquare + "|" +
                    objRec.Frequency.ToString() + "|" +
                    objRec.Mode.ToString() + "|" +
                    objRec.Hours.Replace("24/7", "00-23") + "|" +
                    objRec.ServiceCode + "|" +
                    FormatNetTime(DateTime.UtcNow)
                    );
                lstAllChannels.Add(
                    objRec.Callsign + "|" +
                    objRec.Gridsquare + "|" +
                    objRec.Frequency.ToString() + "|" +
                    objRec.Mode.ToString() + "|" +
                    objRec.Hours.Replace("24/7", "00-23") + "|" +
                    objRec.ServiceCode + "|" +
                    FormatNetTime(DateTime.UtcNow)
                    );
            }
            try {
                System.IO.File.WriteAllText(m_strDataDirectory + "AllChannels.dat", sbChans.ToString());
            } catch {
            }

            // The returned lines omit the time field and turn any ',' in the frequency text into
            // '.', so the text does not depend on the culture's decimal separator.
            List<string> lstChannelsAll = new List<string>();
            foreach (GatewayChannelReportRecord objRec in lstChannels) {
                string strCallsign = objRec.Callsign;
                string strBaseCallsign = BaseCallsign(strCallsign);
                lstChannelsAll.Add(
                    strCallsign + "|" +
                    objRec.Gridsquare + "|" +
                    objRec.Frequency.ToString().Replace(',', '.') + "|" +
                    objRec.Mode + "|" +
                    objRec.Hours.Replace("24/7", "00-23") + "|" +
                    objRec.ServiceCode);
            }
            return lstChannelsAll;
        }

        /// <summary>
        /// Returns one clsChannel per record whose mode makes IsPactorMode or IsVaraMode true;
        /// records in other modes are skipped. Returns null when the fetch fails, and an empty list
        /// when nothing qualifies.
        /// </summary>
        public List<clsChannel> GetChannelRMS(string strSiteCallsign, string strServiceCodes) {
            clsChannel objChan;
            List<clsChannel> lstAllChannels = null;

            List<GatewayChannelReportRecord> lstChannels;
            if (m_blnUseLocalDatabase) {
                lstChannels = m_objSQLdatabase.GatewayChannelReportHF(strServiceCodes, "");
            } else {
                lstChannels = m_objWL2KInterop.GatewayChannelReportHF(strServiceCodes, "");
            }
            if (lstChannels == null) {
                return null;
            }

            lstAllChannels = new List<clsChannel>();

            foreach (GatewayChannelReportRecord objRec in lstChannels) {
                if (!IsPactorMode(objRec.Mode) && !IsVaraMode(objRec.Mode)) {
                    continue;
                }
                objChan = new clsChannel();
                objChan.m_strCallsign = objRec.Callsign;
                objChan.m_strBaseCallsign = BaseCallsign(objRec.Callsign);
                objChan.m_strServiceCode = objRec.ServiceCode;
                objChan.m_intMode = objRec.Mode;
                lstAllChannels.Add(objChan);
            }
            return lstAllChannels;
        }

        /// <summary>
        /// An empty mode string is replaced by the HF default before delegating, and the frequency
        /// range is the fixed HF minimum and maximum.
        /// </summary>
        public List<GatewayChannelReportRecord> GatewayChannelReportHF(string strServiceCodes, string strModes = "") {
            if (strModes == "") {
                strModes = Enumerations.strModesHF;
            }
            return GatewayChannelReport(Enumerations.intFrequencyMinHF, Enumerations.intFrequencyMaxHF, strServiceCodes, strModes);
        }

        /// <summary>
        /// Reads channel records from AllChannels.dat, first creating it as a copy of Channels.txt
        /// if it is missing. A line is kept when all of these hold: it has at least six '|' fields,
        /// its sixth field is one of the requested service codes, its frequency and mode parse as
        /// integers, and the frequency lies in the inclusive range. Returns null if the file cannot
        /// be created or read.
        /// </summary>
        public List<GatewayChannelReportRecord> GatewayChannelReport(int intFrequencyMinimum, int intFrequencyMaximum, string strRequestServiceCodes, string strModes) {

            string strAllChannels = m_strDataDirectory + "AllChannels.dat";
            if (!File.Exists(strAllChannels)) {
                try {
                    File.Copy(m_strDataDirectory + "Channels.txt", strAllChannels);
                } catch {
                    return null;
                }
            }
            string[] arrServiceCodes = strRequestServiceCodes.Split(' ');
            string strFileRecord;

            try {
                strFileRecord = File.ReadAllText(strAllChannels);
            } catch {
                return null;
            }

            // New entry
            //    Callsign|Gridsquare|Frequency|Mode|Hours|ServiceCode|FormattedDateTime

            StringReader rdrFile = new StringReader(strFileRecord);

            List<GatewayChannelReportRecord> lstGatewayChannels = new List<GatewayChannelReportRecord>();
            string strLine;
            string[] arrFields;
            GatewayChannelReportRecord objRec;
            while (true) {
                strLine = rdrFile.ReadLine();
                if (strLine == null) {
                    break;
                }
                // Blank lines and lines starting with '!' or a single quote are skipped as
                // non-data lines.
                if (strLine == "") {
                    continue;
                }
                if (strLine[0] == '!') {
                    continue;
                }
                if (strLine[0] == '\'') {
                    continue;
                }
                arrFields = strLine.Split('|');
                // Lines with fewer than six fields are dropped silently; a seventh time field, if
                // present, is ignored.
                if (arrFields.Count() >= 6) {
                    // Check to select the service codes
                    if (arrServiceCodes.Length > 0) {
                        if (!arrServiceCodes.Contains(arrFields[5])) {
                            continue;
                        }
                    }

                    string strCallsign = arrFields[0];
                    string strGrid = arrFields[1];
                    string strFreq = arrFields[2];
                    string strMode = arrFields[3];
                    string strTime = arrFields[4];
                    string strService = arrFields[5];

                    int intFrequency;
                    // A frequency or mode that is not a plain integer, such as '14105.5', drops
                    // the line.
                    if (Int32.TryParse(strFreq, out intFrequency)) {
                        int intMode;
                        if (Int32.TryParse(strMode, out intMode)) {
                            objRec = new GatewayChannelReportRecord();
                            objRec.Callsign = strCallsign;
                            objRec.Frequency = intFrequency;
                            objRec.Gridsquare = strGrid;
                            objRec.Mode = intMode;
                            objRec.Hours = strTime;
                            objRec.ServiceCode = strService;
                            if (objRec.Frequency >= intFrequencyMinimum) {
                                if (objRec.Frequency <= intFrequencyMaximum) {
                                    lstGatewayChannels.Add(objRec);
                                }
                            }
                        }
                    }
                }
            }
            return lstGatewayChannels;
        }

        /// <summary>
        /// Copies the AllChannels.dat data lines whose service code was requested into 'HF Selected
        /// Channels.dat', unchanged. Returns that file's path, or null when any file step fails. No
        /// frequency or number checks are applied, so every field of a matched line is kept.
        /// </summary>
        public string GetChannelUpdateFile(string strRequestCallsign, string strRequestServiceCodes) {
            string strAllChannels = m_strDataDirectory + "AllChannels.dat";
            if (!File.Exists(strAllChannels)) {
                try {
                    File.Copy(m_strDataDirectory + "Channels.txt", strAllChannels);
                } catch {
                    return null;
                }
            }
            string[] arrServiceCodes = strRequestServiceCodes.Split(' ');
            string strFileRecord;

            try {
                strFileRecord = File.ReadAllText(strAllChannels);
            } catch {
                return null;
            }

            StringBuilder sbFilteredChannels = new StringBuilder();
            StringReader rdrFile = new StringReader(strFileRecord);

            string strLine;
            string[] arrFields;
            while (true) {
                strLine = rdrFile.ReadLine();
                if (strLine == null) {
                    break;
                }
                if (strLine == "") {
                    continue;
                }
                if (strLine[0] == '!') {
                    continue;
                }
                if (strLine[0] == '\'') {
                    continue;
                }
                arrFields = strLine.Split('|');
                if (arrFields.Count() >= 6) {
                    // Check to select the service codes
                    if (arrServiceCodes.Length > 0) {
                        if (!arrServiceCodes.Contains(arrFields[5])) {
                            continue;
                        }
                    }
                    sbFilteredChannels.AppendLine(strLine);
                }
            }
            string strHFsets = m_strDataDirectory + "HF Selected Channels.dat";
            try {
                System.IO.File.WriteAllText(strHFsets, sbFilteredChannels.ToString());
            } catch {
                return null;
            }
            return strHFsets;
        }
        /// <summary>
        /// Splits the downloaded password entries into as many sections as the requester's
        /// ';'-separated hash list has entries, assigning each entry by CallsignChecksum. Only
        /// sections whose hash changed are sent. With four sections where only section 1 changed,
        /// updated_sections is '0100' and only entries falling in section 1 are sent.
        /// </summary>
        private string PackPasswordHashcodes(string strSiteCallsign, string strSiteChallenge, string strServiceCodes, XMLlib.XMLclass objXML, string strDateTime, string strPasswordHashcodesHash) {
            List<Enumerations.PasswordEntry> lstPasswords = m_objWL2KInterop.DownloadPasswords(strSiteCallsign, strSiteChallenge, false, false, "");
            // A failed download adds no password blocks and is not reported as an error.
            if (lstPasswords == null) {
                return "";
            }

            //------- Compute the hash numbers for each section
            int intTotalSections = strPasswordHashcodesHash.Split(';').Length;
            string[] arrPassString = new string[intTotalSections];
            bool[] arrNewHash = new bool[intTotalSections];
            int intSection = 0;
            for (; intSection < intTotalSections; intSection++) {
                arrPassString[intSection] = "";
            }
            int intSecIndex;
            string strLine;
            foreach (Enumerations.PasswordEntry objPassword in lstPasswords) {
                intSecIndex = CallsignChecksum(objPassword.strCallsign, intTotalSections);
                strLine = objPassword.strCallsign + ":" + objPassword.strPasswordHash + ":" + objPassword.strChallenge;
                // Each section's text is its entries, each followed by ';', in download order, so
                // the hash depends on that order.
                arrPassString[intSecIndex] += strLine + ";";
            }
            //-------
            string[] arrOldHash = strPasswordHashcodesHash.Split(';');
            string strUpdatedSections = "";
            int intCount = 0;

            // Bootstrap logon request -- return all of the passwords
            if (intTotalSections <= 1) {
                for (intSection = 0; intSection < intTotalSections; intSection++) {
                    arrNewHash[intSection] = true;
                }
                intCount = intTotalSections;

                // regular logon
            } else {
                for (intSection = 0; intSection < intTotalSections; intSection++) {
                    string strNewHash;
                    // An empty section hashes to '0', so a requester that stored '0' for it gets
                    // no update for that section.
                    if (arrPassString[intSection] == "") {
                        strNewHash = "0";
                    } else {
                        strNewHash = GenerateHash(arrPassString[intSection]);
                    }
                    if (strNewHash != arrOldHash[intSection]) {
                        arrNewHash[intSection] = true;
                        strUpdatedSections += "1";
                        intCount++;
                    } else {
                        arrNewHash[intSection] = false;
                        strUpdatedSections += "0";
                    }
                }
            }
            // Nothing is written when no section changed, so an up-to-date requester receives
            // neither password block.
            if (intCount == 0) {
                return "";
            }

            // The parameter block goes first, so the challenge and changed-section flags come
            // before the entries they describe.
            objXML.BeginBlock("user_pw_param", "", "");
            objXML.AddElement("challenge", strSiteChallenge);
            objXML.AddElement("updated_sections", strUpdatedSections);
            objXML.EndBlock();

            objXML.BeginBlock("user_pw_hashcodes", "", "");
            string strLogon;
            foreach (Enumerations.PasswordEntry objPassword in lstPasswords) {
                // The same checksum places each entry in its section again, so an entry is sent
                // exactly when its section was flagged.
                intSecIndex = CallsignChecksum(objPassword.strCallsign, intTotalSections);
                if (arrNewHash[intSecIndex]) {
                    strLogon = objPassword.strCallsign + ":" + objPassword.strPasswordHash + ":" + objPassword.strChallenge;
                    objXML.AddElement("pw", strLogon);
                }
            }
            objXML.EndBlock();

            return "";
        }
        /// <summary>
        /// Hashes the tab-separated group and address lines. When that hash differs from
        /// strGroupAddressHash, every line is sent, each encrypted on its own with the packet time.
        /// An empty or failed download sends nothing and is not treated as an error.
        /// </summary>
        private string PackGroupAddresses(string strSiteCallsign, XMLlib.XMLclass objXML, string strDateTime, string strGroupAddressHash) {
            List<GroupAddressRecord> lstGroupAddresses = m_objWL2KInterop.DownloadGroupAddresses();
            if (lstGroupAddresses == null || lstGroupAddresses.Count == 0) {
                return "";
            }

            StringBuilder sbGroupAddresses = new StringBuilder();
            foreach (GroupAddressRecord objRec in lstGroupAddresses) {
                sbGroupAddresses.AppendLine(objRec.GroupCallsign + "\t" + objRec.Address);
            }
            string strHash = GenerateHash(sbGroupAddresses.ToString());
            if (strHash == strGroupAddressHash) {
                return "";
            }

            objXML.BeginBlock("group_address_list", "", "");
            foreach (GroupAddressRecord objRec in lstGroupAddresses) {
                string strAdr = objRec.GroupCallsign + "\t" + objRec.Address;
                string strEncrypted = EncryptString(strAdr, strDateTime);
                objXML.AddElement("ga", strEncrypted);
            }
            objXML.EndBlock();

            return "";
        }

        /// <summary>
        /// Builds one record per group callsign: its addresses joined with ';', a tab, the subject
        /// filter, a tab, then the entered-by value. Callsigns, addresses and both text values are
        /// trimmed and upper-cased, so 'grp ' and 'GRP' fall into the same group. The subject
        /// filter and entered-by text come from the first record seen for each group. Returns null
        /// when the remote download is empty or fails.
        /// </summary>
        public SortedDictionary<string, string> DownloadGroupAddresses(string strSiteCallsign) {
            // Download the group addresses
            List<GroupAddressRecord> lstGroupAddresses;
            if (m_blnUseLocalDatabase) {
                lstGroupAddresses = m_objSQLdatabase.GetGroupAddresses();
            } else {
                lstGroupAddresses = m_objWL2KInterop.DownloadGroupAddresses();
                if (lstGroupAddresses == null || lstGroupAddresses.Count == 0) {
                    return null;
                }
            }

            SortedDictionary<string, GroupAddressClass> dicGroupData = new SortedDictionary<string, GroupAddressClass>();

            string strGroupCallsign;
            string strAddress;
            GroupAddressClass objData;
            foreach (GroupAddressRecord objGroups in lstGroupAddresses) {
                strGroupCallsign = objGroups.GroupCallsign.Trim().ToUpper();
                if (dicGroupData.ContainsKey(strGroupCallsign)) {
                    objData = dicGroupData[strGroupCallsign];
                } else {
                    objData = new GroupAddressClass();
                    objData.m_strCallsign = strGroupCallsign;
                    objData.m_strSubjectFilter = objGroups.SubjectContains.Trim().ToUpper();
                    objData.m_strEnteredBy = objGroups.EnteredBy.Trim().ToUpper();
                    dicGroupData.Add(strGroupCallsign, objData);
                }
                strAddress = objGroups.Address.Trim().ToUpper();
                // A repeated address within a group is kept once, in first-seen order.
                if (!objData.m_lstAddress.Contains(strAddress)) {
                    objData.m_lstAddress.Add(strAddress);
                }
            }

            // Collect all the addresses for each callsign
            SortedDictionary<string, string> dicGroups = new SortedDictionary<string, string>();
            foreach (KeyValuePair<string, GroupAddressClass> kvp in dicGroupData) {
                strGroupCallsign = kvp.Key;
                objData = kvp.Value;
                strAddress = "";
                foreach (string strAdr in objData.m_lstAddress) {
                    if (strAddress != "") {
                        strAddress += ";";
                    }
                    strAddress += strAdr;
                }
                string strRecord = strAddress + "\t" + objData.m_strSubjectFilter + "\t" + objData.m_strEnteredBy;
                if (!dicGroups.ContainsKey(strGroupCallsign)) {
                    dicGroups.Add(strGroupCallsign, strRecord);
                }
            }

            return dicGroups;
        }

        /// <summary>
        /// Maps a callsign to a section number from 0 to intNumHashSections-1 by weighting
        /// character codes 1, 2, 3, 1, 2, 3 by position. For 'AB' with four sections: 65*1 + 66*2 =
        /// 197, 197/400 adds 0, and 197 % 4 = 1. intNumHashSections must be positive.
        /// </summary>
        public int CallsignChecksum(string strCallsign, int intNumHashSections) {
            int intAmount = 0;
            int intLength = strCallsign.Length;
            for (int intIndex = 0; intIndex < intLength; intIndex++) {
                intAmount += strCallsign[intIndex] * (intIndex % 3 + 1);
            }
            // Integer division adds one for every full 400, so a sum of 850 becomes 852 before the
            // modulo.
            intAmount += (intAmount / 400);
            return intAmount % intNumHashSections;
        }
        public bool MakingPropagationMatrix() {
            return m_blnMakingPropagationMatrix;
        }
        public bool MakingPropagationFiles() {
            return m_blnMakingPropagationFiles;
        }
        /// <summary>
        /// Returns false while the matrix is being built, even if an older PropagationMatrix.dat
        /// exists, and treats a file-system error as no file.
        /// </summary>
        public bool HavePropagationMatrix() {
            if (m_blnMakingPropagationMatrix) {
                return false;
            }
            try {
                if (File.Exists(m_strDataDirectory + "PropagationMatrix.dat")) {
                    return true;
                }
            } catch {
            }
            return false;
        }
        /// <summary>
        /// True only when no build is running and all five data files exist; any exception counts
        /// as a missing file.
        /// </summary>
        public bool HavePropagationFiles() {
            if (m_blnMakingPropagationFiles) {
                return false;
            }
            try {
                if (!File.Exists(m_strDataDirectory + "NetworkParameters.dat")) {
                    return false;
                }
                if (!File.Exists(m_strDataDirectory + "ProgramVersions.dat")) {
                    return false;
                }
                if (!File.Exists(m_strDataDirectory + "Channels.txt")) {
                    return false;
                }
                if (!File.Exists(m_strDataDirectory + "AllChannels.dat")) {
                    return false;
                }
                if (!File.Exists(m_strDataDirectory + "MPS.txt")) {
                    return false;
                }
            } catch {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Rebuilds the local propagation files in order: network parameters file, loading those
        /// parameters, loading program versions, Channels.txt, then MPS.txt. Returns the error text
        /// of the first failing checked step. The program-version load result is not checked, and
        /// an MPS.txt failure is only logged, so the call still returns an empty string.
        /// </summary>
        public string DownloadPropagationInformation(string strSiteCallsign, string strSiteOptions, string strSiteServiceCodes) {

            MatrixLog("Download propagation information for " + strSiteCallsign + " at " + FormatStandardDate(DateTime.UtcNow) + "UTC");
            if (m_blnUseLocalDatabase) {
                MatrixLog("Load propagation information from the local database.");
            } else {
                MatrixLog("Download propagation information from " + m_objWL2KInterop.GetApiServer() + " server.");
            }
            // Refuses to run while m_blnMakingPropagationFiles is set, returning the same text it
            // logs.
            if (m_blnMakingPropagationFiles) {
                MatrixLog("Propagation files cannot be downloaded, because the files are currently being created");
                return "Propagation files cannot be downloaded, because the files are currently being created";
            }

            MatrixLog("Make network parameters file");
            string strResult = MakeNetworkParametersFile(strSiteCallsign, false);
            if (strResult != "") {
                MatrixLog("Error making network parameters file: " + strResult);
                return strResult;
            }

            MatrixLog("Load network parameters");
            strResult = LoadNetworkParameters(strSiteCallsign, strSiteOptions, "");
            if (strResult != "") {
                MatrixLog("Error loading network parameters: " + strResult);
                return strResult;
            }

            MatrixLog("Load program versions file");
            LoadProgramVersions(strSiteCallsign, strSiteOptions, strSiteServiceCodes);

            MatrixLog("Make the Channels.txt file");
            strResult = MakeChannelsFile(strSiteCallsign, strSiteServiceCodes);
            if (strResult != "") {
                MatrixLog("Error making Channels.txt file: " + strResult);
                return strResult;
            }

            MatrixLog("Make the MPS.txt file");
            strResult = MakeMPSFile(strSiteCallsign, strSiteServiceCodes);
            if (strResult != "") {
                MatrixLog("Error making the MPS.txt file: " + strResult);
            }

            MatrixLog("Successfully finished downloading propagation information");
            return "";
        }

        /// <summary>
        /// Writes the channel lines for the site's service codes in hybrid modes to Channels.txt,
        /// deleting any old copy first; GetAllChannels also rewrites AllChannels.dat along the way.
        /// Returns error text when the fetch or the write fails, and an empty string on success.
        /// </summary>
        private string MakeChannelsFile(string strCallsign, string strSiteServiceCodes) {
            string strServiceCodes = MakeServiceCodes(strCallsign, strSiteServiceCodes);
            List<string> lstGateways = GetAllChannels(strServiceCodes, Enumerations.strModesHybrid);
            if (lstGateways == null) {
                return "Unable to download list of RMS channels";
            }

            StringBuilder sbChanHash = new StringBuilder();
            foreach (string strLine in lstGateways) {
                sbChanHash.AppendLine(strLine);
            }
            string strFilePath1 = m_strDataDirectory + "Channels.txt";
            try {
                if (File.Exists(strFilePath1)) {
                    File.Delete(strFilePath1);
                }
                File.WriteAllText(strFilePath1, sbChanHash.ToString());
            } catch {
                MatrixLog("Unable to create " + strFilePath1);
                return "Unable to create " + strFilePath1;
            }

            return "";
        }
    }
}
