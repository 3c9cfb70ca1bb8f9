/*
 * Pulls network parameter records from the local SQL database or the central service and writes
 * AllNetParam.dat, NetworkParameters.dat and ProgramVersions.dat into the data directory, then
 * reads those files back into in-memory routing tables. MakeNetworkParametersFile must run before
 * LoadNetworkParameters and LoadProgramVersions can see fresh data, and
 * m_blnMakingPropagationFiles stops a load from starting while the files are being written. The
 * written files put '$' between callsign, parameter and value and ';' inside values, and the
 * loaders split on the same characters. LoadProgramVersions also builds the RMS, master RMS and
 * service-code tables, with AddRMSServiceCode keeping the two service-code indexes in step.
 * LoadAllChannels fills grid squares and per-service-code RMS lists from AllChannels.dat.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Text;
using System.Globalization;
using System.Linq;
using System.Diagnostics; 
using WinlinkInterop;
using RMSDatabaseLib;
using WinlinkServiceClasses;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        /// <summary>
        /// Writes the three parameter files and returns an empty string on success or a message
        /// naming what failed. With blnIncludeRMSRelayVersion left false, RMSRelayVersion records
        /// are split off into ProgramVersions.dat. With it true they fall through to the general
        /// branch and land in NetworkParameters.dat, ProgramVersions.dat is written empty and
        /// dicRelayProgramVersions stays empty.
        /// </summary>
        public string MakeNetworkParametersFile(string strSiteCallsign, bool blnIncludeRMSRelayVersion=false)
        {
            MatrixLog("Begin making network parameters file");
            // Raised for the whole run so that LoadNetworkParameters refuses to read half-written
            // files; every return statement below lowers it again before leaving.
            m_blnMakingPropagationFiles = true;
            MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles.ToString());
            try {
            List<ParamRecord> allNetworkParameters;
            // The source is chosen by m_blnUseLocalDatabase: the local SQL database, or the
            // central service through the interop object.
            if (m_blnUseLocalDatabase)
            {
                allNetworkParameters = m_objSQLdatabase.GetAllNetworkParameters();
            }
            else
            {
                allNetworkParameters = m_objWL2KInterop.GetAllNetworkParameters();
            }
            // A null list is treated as a failed connection; no file is touched, so the files from
            // the previous run stay in place.
            if (allNetworkParameters == null) {
                m_blnMakingPropagationFiles = false;
                MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles.ToString());
                MatrixLog("Unable to connect to CMS");
                return "Unable to access a CMS";
            }
            // Only when pulling from the central source while a local database exists: every
            // stored PendingMessageNotification is deleted first, so the loop below re-registers
            // the current set without leaving stale entries behind.
            if (m_blnUseLocalDatabase == false && m_objSQLdatabase != null) {
                m_objSQLdatabase.DeleteNetworkParameter("*", "PendingMessageNotification");
            }
            // lstAllNetParam is rebuilt from the same lines written to AllNetParam.dat, using '^'
            // separators and the raw value, so callers see the full list even if the file write
            // fails.
            lstAllNetParam = new List<string>();
            var sb = new StringBuilder();
            foreach (var r in allNetworkParameters)
            {
                sb.AppendLine(r.Callsign + "^" + r.Param + "^" + r.Value);
                lstAllNetParam.Add(r.Callsign + "^" + r.Param + "^" + r.Value);
            }
            try
            {
                // A failure here is only logged and does not stop the other two files, unlike the
                // writes further down.
                File.WriteAllText(m_strDataDirectory + "AllNetParam.dat", sb.ToString());
            }
            catch
            {
                MatrixLog("Unable to create AllNetParam.dat file");
            }
            var sb2 = new StringBuilder();
            var sb3 = new StringBuilder();
            // Reset on each run and filled only from RMSRelayVersion records, keyed by callsign;
            // the first record seen for each callsign is kept, expired or not.
            dicRelayProgramVersions = new SortedDictionary<string, string>();
            foreach(var r in allNetworkParameters) {
                if (r.Param == "RMSRelayVersion" && blnIncludeRMSRelayVersion == false) {
                    var dttLastUpdate = r.Timestamp;
                    var strCallsign = r.Callsign;
                    // RMSRelayVersion values are '|' separated and the third field is the option
                    // string; records with fewer than three fields are dropped entirely.
                    var strValues = r.Value.Split('|');
                    if (strValues.Count() >= 3) {
                        var strOptions = strValues[2];
                        // Age in days since the record's timestamp, compared with
                        // intRMSExpirationDays below.
                        var dblDaysSince = DateTime.UtcNow.Subtract(dttLastUpdate).TotalDays;
                        if (dicRelayProgramVersions.ContainsKey(strCallsign) == false) {
                            dicRelayProgramVersions.Add(strCallsign, r.Value);
                        }
                        // A relay goes to ProgramVersions.dat only if its record is younger than
                        // intRMSExpirationDays, its callsign has no '-', and its option string
                        // starts with '*' and has a second character other than 'C'. For example
                        // options "*C" or "X1" are skipped, while "*AB" passes.
                        if (dblDaysSince < intRMSExpirationDays && strOptions.Length >= 2 &&
                            strCallsign.Contains("-") == false && strOptions[0] == '*' && 
                            strOptions[1] != 'C') {
                            // Any ROUTINGTEST text is stripped and '|' becomes ';'. A value
                            // "T|V|*AB" is written as CALL$RMSRelayVersion$T;V;*AB, the layout
                            // LoadProgramVersions splits apart.
                            var strVersion = r.Value.Replace("ROUTINGTEST", "").Trim();
                            sb3.AppendLine(r.Callsign + "$" + r.Param + "$" + strVersion.Replace('|', ';'));
                        }
                    }
                } else if (r.Param == "PendingMessageNotification" && m_blnUseLocalDatabase == false && m_objSQLdatabase != null) {
                    m_objSQLdatabase.RegisterPendingMessageNotification(r.Callsign, r.Value);
                } else {
                    // Every other parameter, and RMSRelayVersion when blnIncludeRMSRelayVersion is
                    // true, is written as callsign$param$value with '|' turned into ';'.
                    sb2.AppendLine(r.Callsign + "$" + r.Param + "$" + r.Value.Replace('|', ';'));
                }
            }
            MatrixLog("Write NetworkParameters.dat file");
            var strDatFile = m_strDataDirectory + "NetworkParameters.dat";
            try {
                // The old file is deleted before writing. A failure in either step returns an
                // error and leaves ProgramVersions.dat from the previous run untouched, because
                // that file is handled after this one.
                if (File.Exists(strDatFile)) {
                    File.Delete(strDatFile);
                }
                File.WriteAllText(strDatFile, sb2.ToString());
            } catch {
                m_blnMakingPropagationFiles = false;
                MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles.ToString());
                MatrixLog("Unable to create NetworkParameters.dat file");
                return "Unable to create " + strDatFile;
            }
            MatrixLog("Write ProgramVersions.dat file");
            strDatFile = m_strDataDirectory + "ProgramVersions.dat";            
            // Same delete-then-write sequence. ProgramVersions.dat is written even when empty,
            // which clears the relay list LoadProgramVersions will read.
            try {
                if (File.Exists(strDatFile)) {
                    File.Delete(strDatFile);
                }
                File.WriteAllText(strDatFile, sb3.ToString());
            } catch {
                m_blnMakingPropagationFiles = false;
                MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles.ToString());
                MatrixLog("Unable to write ProgramVersions.dat file");
                return "Unable to create " + strDatFile;
            }
            MatrixLog("Finished making network parameters files");
            m_blnMakingPropagationFiles = false;
            MatrixLog("Set MakingPropagationFiles = " + m_blnMakingPropagationFiles.ToString());
            // An empty string signals success to the caller.
            return "";
            } finally {
                m_blnMakingPropagationFiles = false;
            }
        }
        /// <summary>
        /// Returns dictionary of active RMS Relay programs and their reported option codes
        /// </summary>
        /// <param name="strSiteCallsign"></param>
        /// <returns></returns>
        public Dictionary<string, string> GetHybridRMSList(string strSiteCallsign)
        {
            // Reads the same source as MakeNetworkParametersFile but writes no files; returns null
            // when the source returns null.
            List<ParamRecord> allNetworkParameters;
            if (m_blnUseLocalDatabase)
            {
                allNetworkParameters = m_objSQLdatabase.GetAllNetworkParameters();
            }
            else
            {
                allNetworkParameters = m_objWL2KInterop.GetAllNetworkParameters();
            }
            if (allNetworkParameters == null) {
                return null;
            }
            var retHybridList = new Dictionary<string, string>();
            var invariantCulture = CultureInfo.InvariantCulture;
            foreach (var r in allNetworkParameters) {
                var param = r.Param;
                if (param == "RMSRelayVersion") {
                    // Values here are the raw '|' separated form from the source, not the ';' form
                    // used in the files.
                    var strValues = r.Value.Split('|');
                    if (strValues.Count() >= 3) {
                        var dttLastUpdate = r.Timestamp;
                        var strCallsign = r.Callsign;
                        var strVersion = strValues[1];
                        var strOptions = strValues[2];
                        var dblDaysSince = DateTime.UtcNow.Subtract(dttLastUpdate).TotalDays;
                        // Same filter as the one that selects records for ProgramVersions.dat: not
                        // expired, no '-' in the callsign, and options starting with '*' and not
                        // followed by 'C'. The first record per callsign wins.
                        if (dblDaysSince < intRMSExpirationDays && strOptions.Length >= 2 &&
                            strCallsign.Contains("-") == false && strOptions[0] == '*' && 
                            strOptions[1] != 'C' && retHybridList.ContainsKey(strCallsign) == false) {
                            // The leading '*' is dropped, so options "*AB" are stored as "AB".
                            retHybridList.Add(strCallsign, strOptions.Substring(1));
                        } // end if option code for not expired
                    } // end if sufficient parts for separating version from options
                } // end if RMSRelayVersion
            } // end foreach parameter
            return retHybridList;
        }
        /// <summary>
        /// Loads the network parameters from AllNetParam.dat and NetworkParameters.dat into the in-memory dictionaries.
        /// strServiceCodes, when not empty, decides whether ham or SHARES/MARS blocked RMS lists are processed.
        /// </summary>
        /// <param name="strSiteCallsign"></param>
        /// <param name="strSiteOptions"></param>
        /// <param name="strServiceCodes"></param>
        /// <returns></returns>
        public string LoadNetworkParameters(string strSiteCallsign, string strSiteOptions, string strServiceCodes = "")
        {
            var strNetFile = m_strDataDirectory + "NetworkParameters.dat";
            var strRetError = "";
            string[] strings, strValues;
            string strCallsign, param, value;
            string[] tokens;
            var lstParams = new List<string>();
            MatrixLog("Beginning to load network parameters");
            // Refuses while MakeNetworkParametersFile has the flag raised, leaving every table
            // from the last load in place.
            if (m_blnMakingPropagationFiles) {
                MatrixLog("Error loading network parameters: this file is currently being created.");
                return "Network parameters cannot be loaded, because this file is currently being created.";
            }
            var blnProcessHamParams = false;
            var blnProcessSHARESParams = false;
            // With no service codes both flags stay false, so ExRMS lists are kept for every
            // callsign. With codes, IsHamServiceCode and IsSHARESorMARSServiceCode decide which
            // kind of station's lists are skipped below.
            if (strServiceCodes != "") {
                blnProcessHamParams = m_objWL2KInterop.IsHamServiceCode(strServiceCodes);
                blnProcessSHARESParams = m_objWL2KInterop.IsSHARESorMARSServiceCode(strServiceCodes);

            }
            var strAllNetFile = this.m_strDataDirectory + "AllNetParam.dat";
            MatrixLog("Read AllNetParam.dat file");
            // AllNetParam.dat is optional: if it is missing or unreadable the problem is only
            // logged, and lstAllNetParam keeps its previous contents.
            try {
                if (File.Exists(strAllNetFile) == false) {
                    MatrixLog("Unable to open " + strAllNetFile);
                } else {
                    var arrAllNetParam = File.ReadAllLines(strAllNetFile);
                    lstAllNetParam = new List<string>();
                    foreach (var strLine in arrAllNetParam) {
                        lstAllNetParam.Add(strLine);
                    }
                }
            } catch {
                MatrixLog("Unable to open " + strAllNetFile);
            }
            MatrixLog("Read NetworkParameters.dat file");
            try
            {
                // NetworkParameters.dat is required. Without it the method returns before any
                // table is reset, so the previous tables survive.
                if (File.Exists(strNetFile) == false)
                {
                    MatrixLog("Unable to open " + strNetFile);
                    return "Unable to open " + strNetFile;
                }
                strings = File.ReadAllLines(strNetFile);
            }
            catch
            {
                MatrixLog("Unable to open " + strNetFile);
                return "Unable to open " + strNetFile;
            }
            MatrixLog("Parse network parameters");
            // From here every table is rebuilt from scratch, so a parameter missing from the file
            // disappears from memory.
            m_dicAllowedFrequency = new Dictionary<string, List<string>>();
            m_dicBlockedFrequency = new Dictionary<string, List<string>>();
            m_dicBlockedRMS = new Dictionary<string, List<string>>();
            m_dicP3Frequency = new Dictionary<string, List<string>>();
            m_dicMinReqPath = new Dictionary<string, PathQualityClass>();
            // m_dicForwardingProtocols is the exception: it is created only when null and
            // otherwise kept. Entries from an earlier load persist and are overwritten or added to
            // by the ForwardingProtocols and VaraRegistered cases.
            if (m_dicForwardingProtocols == null) {
                m_dicForwardingProtocols = new Dictionary<string, ForwardingProtocols>();
            }
            m_dicPactorForwardingLevels = new Dictionary<string, PactorForwardingLevels>();
            m_dicPropOverride = new Dictionary<string, PropOverride[]>();
            m_dicForwardingHours = new Dictionary<string, string>();
            // m_lstGlobalBlockRMS collects the ExRMS entries of the GLOBAL record, separately from
            // the per-callsign lists.
            m_lstGlobalBlockRMS = new List<string>();
            m_dicCoLocatedRMS = new Dictionary<string, List<string>>();
            m_dicRoutingParam = new Dictionary<string, RoutingParamClass>();
            var lstCoLocated = new List<string>();
            // m_strCoLocatedRMS is ';' separated with empty pieces dropped, so "A;;B" yields A and
            // B.
            var strTokens = m_strCoLocatedRMS.Split(';');
            foreach (var strRMS in strTokens) {
                if (strRMS != "") {
                    lstCoLocated.Add(strRMS);
                }
            }
            // The site's own co-located list is added before the file is read. Because the first
            // entry for a key wins, a CoLocatedRMS line for the site callsign in the file is then
            // ignored.
            if (lstCoLocated.Count > 0 && m_dicCoLocatedRMS.ContainsKey(m_strSiteCallsign) == false) {
                m_dicCoLocatedRMS.Add(m_strSiteCallsign, lstCoLocated);
            }
            MatrixLog("Process network parameters");
            foreach (var strLine in strings)
            {
                // Blank lines and lines starting with '!' are skipped.
                if (strLine == "" || strLine[0] == '!')
                {
                    continue;
                }
                // Each line is callsign$param$value; anything beyond the third '$' piece is
                // ignored.
                strValues = strLine.Split('$');
                // skip total outliers
                if (strValues.Count() < 3)
                {
                    continue;
                }
                strCallsign = strValues[0];
                param = strValues[1];
                value = strValues[2];
                // strValues keeps every ';' piece including empty ones and is used by the cases
                // that read fixed positions. lstParams keeps only non-empty pieces and is what the
                // list parameters store. A value such as ";;" leaves lstParams empty, and the line
                // is skipped.
                strValues = value.Split(';');
                lstParams = new List<string>();
                foreach (var strToken in strValues)
                {
                    if (strToken != "")
                    {
                        lstParams.Add(strToken);
                    }
                }
                if (lstParams.Count <= 0)
                {

                    // skip params that have null items in lists
                    continue;
                }
                // An exception in one line is logged and recorded in strRetError, and processing
                // continues with the next line; only the last failing line's message is returned.
                try
                {
                    // Parameters not named in a case are ignored.
                    switch (param) {
                        case "AllowFreq":
                            // For the list parameters the first line for a callsign wins and later
                            // duplicates are dropped.
                            if (m_dicAllowedFrequency.ContainsKey(strCallsign) == false) {
                                m_dicAllowedFrequency.Add(strCallsign, lstParams);
                            }
                            break;
                        case "ExFreq":
                            if (m_dicBlockedFrequency.ContainsKey(strCallsign) == false) {
                                m_dicBlockedFrequency.Add(strCallsign, lstParams);
                            }
                            break;
                        case "P3Freq":
                            if (m_dicP3Frequency.ContainsKey(strCallsign) == false) {
                                m_dicP3Frequency.Add(strCallsign, lstParams);
                            }
                            break;
                        case "ExRMS":
                            // GLOBAL is matched without regard to case, and its entries are merged
                            // into one de-duplicated global list instead of a per-callsign entry.
                            if (strCallsign.ToUpper() == "GLOBAL") {
                                foreach (var strRMS in lstParams) {
                                    if (m_lstGlobalBlockRMS.Contains(strRMS) == false) {
                                        m_lstGlobalBlockRMS.Add(strRMS);
                                    }
                                }
                            } else {
                                if (m_dicBlockedRMS.ContainsKey(strCallsign) == false) {
                                    if (lstParams.Count > 0) {
                                        // When loading for ham service codes, lists owned by
                                        // SHARES callsigns are skipped, and ham-owned lists are
                                        // skipped for SHARES or MARS codes, using the interop
                                        // callsign checks.
                                        var blnProcess = true;
                                        if (blnProcessHamParams && m_objWL2KInterop.IsValidSHARESCallsign(strCallsign)) {
                                            blnProcess = false;
                                        } else if (blnProcessSHARESParams && m_objWL2KInterop.IsValidHamCallsign(strCallsign)) {
                                            blnProcess = false;
                                        }
                                        if (blnProcess == true) {
                                            // A kept list is passed through RemoveSHAREScallsigns
                                            // or RemoveHamCallsigns according to the owning
                                            // callsign's kind; a callsign that is neither is
                                            // stored unchanged.
                                            if (m_objWL2KInterop.IsValidHamCallsign(strCallsign)) {
                                                lstParams = RemoveSHAREScallsigns(lstParams);
                                            } else if (m_objWL2KInterop.IsValidSHARESCallsign(strCallsign)) {
                                                lstParams = RemoveHamCallsigns(lstParams);
                                            }
                                            m_dicBlockedRMS.Add(strCallsign, lstParams);
                                        }
                                    }
                                }
                            }
                            break;
                        case "MinReqPath":
                            // MinReqPath reads quality then reliability from the first two
                            // positions of strValues. An empty first piece makes Convert.ToInt32
                            // throw, and the line is then reported through the catch.
                            if (m_dicMinReqPath.ContainsKey(strCallsign) || strValues.Length < 2)
                            {
                                break;
                            }
                            var oMinReq = new PathQualityClass();
                            oMinReq.m_intMinPathQuality = Convert.ToInt32(strValues[0]);
                            oMinReq.m_intMinPathReliability = Convert.ToInt32(strValues[1]);
                            // Unless blnOverridePropagation is set, quality is clamped between
                            // intLimitMinPathQuality and intLimitMaxPathQuality and reliability is
                            // capped at intLimitMaxPathReliability with no lower bound. If the
                            // minimum limit were 40, a stored quality of 30 would be raised to 40.
                            if (blnOverridePropagation == false)
                            {
                                if (oMinReq.m_intMinPathQuality < intLimitMinPathQuality)
                                {
                                    oMinReq.m_intMinPathQuality = intLimitMinPathQuality;
                                }
                                if (oMinReq.m_intMinPathQuality > intLimitMaxPathQuality)
                                {
                                    oMinReq.m_intMinPathQuality = intLimitMaxPathQuality;
                                }
                                if (oMinReq.m_intMinPathReliability > intLimitMaxPathReliability)
                                {
                                    oMinReq.m_intMinPathReliability = intLimitMaxPathReliability;
                                }
                            }
                            m_dicMinReqPath.Add(strCallsign, oMinReq);
                            break;
                        case "PactorLevels":
                            // PactorLevels reads the minimum then the maximum level from the first
                            // two positions. The first line per callsign wins, and the two values
                            // are not checked against each other.
                            if (m_dicPactorForwardingLevels.ContainsKey(strCallsign) || strValues.Length < 2)
                            {
                                break;
                            }
                            var pFwdLevel = new PactorForwardingLevels();
                            pFwdLevel.m_HavePactorLevels = true;
                            pFwdLevel.m_MinFwdPactorLevel = Convert.ToInt32(strValues[0]);
                            pFwdLevel.m_MaxFwdPactorLevel = Convert.ToInt32(strValues[1]);
                            m_dicPactorForwardingLevels.Add(strCallsign, pFwdLevel);
                            break;
                        case "ForwardingProtocols":
                            if (strValues.Length < 1)
                            {
                                break;
                            }
                            // Builds a bit mask from the letters in the first piece: P sets 1 and
                            // V sets 16, so "PV" gives 17 and a piece with neither letter gives 0.
                            // Letters are matched case-sensitively.
                            var protocolsAllowed = 0;
                            if (strValues[0].Contains('P'))
                            { // P=PACTOR
                                protocolsAllowed = protocolsAllowed | 1;
                            }
                            if (strValues[0].Contains('V'))
                            { // V=VARA
                                protocolsAllowed = protocolsAllowed | 16;
                            }
                            // An existing entry has only its mask and specified flag replaced,
                            // keeping its VaraRegistered value. This lets the two cases fill one
                            // entry in either order, and a later duplicate line overwrites an
                            // earlier one.
                            if (m_dicForwardingProtocols.ContainsKey(strCallsign)) {
                                m_dicForwardingProtocols[strCallsign].m_ProtocolsAllowed = protocolsAllowed;
                                m_dicForwardingProtocols[strCallsign].m_AllowedProtocolsSpecified = true;
                                break;
                            }
                            var fwdProtocol = new ForwardingProtocols();
                            fwdProtocol.m_ProtocolsAllowed = protocolsAllowed;
                            fwdProtocol.m_AllowedProtocolsSpecified = true;
                            m_dicForwardingProtocols.Add(strCallsign, fwdProtocol);
                            break;
                        case "VaraRegistered":
                            if (strValues.Length < 1) {
                                break;
                            }
                            // Convert.ToBoolean accepts only true or false text, in any case;
                            // anything else throws and is reported through the outer catch.
                            var blnRegistered = Convert.ToBoolean(strValues[0]);
                            if (m_dicForwardingProtocols.ContainsKey(strCallsign)) {
                                m_dicForwardingProtocols[strCallsign].m_VaraRegistered = blnRegistered;
                                break;
                            }
                            // A new entry made here does not set m_AllowedProtocolsSpecified, so a
                            // later ForwardingProtocols line for the same callsign still fills in
                            // the mask.
                            var regNoForwarding = new ForwardingProtocols();
                            regNoForwarding.m_VaraRegistered = blnRegistered;
                            m_dicForwardingProtocols.Add(strCallsign, regNoForwarding);
                            break;
                        case "HopDelay":
                            // HopDelay needs three positions: delay, radio-only endpoint flag and
                            // no-CMS-forwarding flag. The first line per callsign wins.
                            if (m_dicRoutingParam.ContainsKey(strCallsign) || strValues.Length < 3) {
                                break;
                            }
                            try {
                                var oRoutingParams = new RoutingParamClass();
                                // The entry is added before its fields are parsed. A conversion
                                // failure leaves it in the dictionary with whatever fields were
                                // set so far, and the local catch keeps that failure out of
                                // strRetError.
                                m_dicRoutingParam.Add(strCallsign, oRoutingParams);
                                oRoutingParams.m_dblHopDelay = ConvertStringToDouble(strValues[0]);
                                oRoutingParams.m_blnRadioOnlyEndpoint = Convert.ToBoolean(strValues[1]);
                                oRoutingParams.m_blnNoCMSForwarding = Convert.ToBoolean(strValues[2]);

                            } catch {
                                break;
                            }
                            break;
                        case "SysDelay":
                            // SysDelay is honoured only on the GLOBAL record, and each of its
                            // pieces takes the form CALL:delay.
                            if (strCallsign.ToUpper() != "GLOBAL") {
                                break;
                            }
                            foreach (var strToken in lstParams) {
                                tokens = strToken.Split(':');
                                // Pieces without exactly one ':' are skipped, and a bad number is
                                // swallowed by the empty catch, so one malformed piece does not
                                // affect the others.
                                if (tokens.Count() != 2) {
                                    continue;
                                }
                                try {
                                    // strCallsign is reused here for the target station; it is set
                                    // afresh from the next line, so no later case sees this value.
                                    strCallsign = tokens[0];
                                    var dblDelay = ConvertStringToDouble(tokens[1]);
                                    RoutingParamClass oRouteParam;
                                    // Adds or updates a RoutingParamClass entry and sets only
                                    // m_dblSysHopDelay. If this creates the entry before the same
                                    // callsign's HopDelay line is read, that HopDelay line finds
                                    // the key present and is skipped.
                                    if (m_dicRoutingParam.ContainsKey(strCallsign) == false) {
                                        oRouteParam = new RoutingParamClass();
                                        m_dicRoutingParam.Add(strCallsign, oRouteParam);
                                    } else {
                                        oRouteParam = m_dicRoutingParam[strCallsign];
                                    }
                                    oRouteParam.m_dblSysHopDelay = dblDelay;
                                } catch {
                                }
                            } // end foreach token
                            break;
                        case "PropOverride":
                            // The whole value, still ';' separated, goes to ParsePropOverride,
                            // which keeps its own first-wins rule per sender and receiver pair.
                            ParsePropOverride(strCallsign, value);
                            break;
                        case "ForwardingHours":
                            // ForwardingHours takes the first ';' piece as an hour map. A map
                            // shorter than 24 characters is padded with '1', so "000111" gains
                            // eighteen '1's, while a longer map is kept as it is.
                            if (m_dicForwardingHours.ContainsKey(strCallsign) || value.Length < 1) {
                                break;
                            }
                            var strHourMap = strValues[0];
                            while (strHourMap.Length < 24) {
                                strHourMap = strHourMap + "1";
                            }
                            m_dicForwardingHours.Add(strCallsign, strHourMap);
                            break;
                        case "CoLocatedRMS":
                            // CoLocatedRMS stores the non-empty pieces. The first line per
                            // callsign wins, and the site entry added before the loop also counts
                            // as first.
                            if (m_dicCoLocatedRMS.ContainsKey(strCallsign) == false) {
                                m_dicCoLocatedRMS.Add(strCallsign, lstParams);
                            }
                            break;
                    } // end switch for network parameter
                }
                catch (Exception ex)
                {
                    MatrixLog("Exception loading network parameters: " + ex.Message);
                    strRetError = "LoadNetworkParameters. Loading " + strLine + ": " + ex.Message;
                }
            } // end foreach network parameter line
            MatrixLog("Finished loading network parameters");
            // Empty when every line parsed; otherwise the message for the last line that threw.
            return (strRetError);
        }
        /// <summary>
        /// Parses PropOverride strings from NetworkParameters.dat
        /// </summary>
        /// <param name="strSendingCallsign"></param>
        /// <param name="strPropOverride"></param>
        private void ParsePropOverride(string strSendingCallsign, string strPropOverride)
        {
            // The value holds one or more receivers separated by '^'. Each is
            // RECEIVER:hour0;...;hour23, with every hour written as frequency/quality.
            if (strPropOverride == "")
            {
                return;
            }
            string strReceivingCallsign, strKey;
            var tokens = strPropOverride.Split('^');
            // path overrides
            if (tokens.Count() < 1)
            {
                return;
            }
            string[] subTokens, hourValues;
            PropOverride propOverride;
            PropOverride[] propOverrideSet;
            foreach(var token in tokens) {
                subTokens = token.Split(':');
                // Pieces without a ':' are skipped, and text after a second ':' is ignored.
                if (subTokens.Count() >= 2) {
                    strReceivingCallsign = subTokens[0];
                    hourValues = subTokens[1].Split(';');
                    // Exactly 24 hour entries are required; any other count drops this receiver.
                    if (hourValues.Count() == 24)
                    {
                        try
                        {
                            propOverrideSet = new PropOverride[24];
                            var blnError = false;
                            for (var intHourIndex = 0; intHourIndex < 24; intHourIndex++)
                            {
                                subTokens = hourValues[intHourIndex].Split('/');
                                // An hour without exactly one '/' marks the whole receiver as bad,
                                // and the continue after the loop skips it.
                                if (subTokens.Count() != 2)
                                {
                                    blnError = true;
                                    break;
                                }
                                propOverride = new PropOverride();
                                propOverride.strFrequency = subTokens[0];
                                // spell it out.  For values of "Auto" and "Block", Frequency is "Auto" or "Block"
                                if (subTokens[0] == "Auto" || subTokens[0] == "Block" || subTokens[0] == "")                                {
                                    propOverride.intPathQuality = 0;
                                }
                                else
                                {
                                    propOverride.intPathQuality = Convert.ToInt32(subTokens[1].Trim());
                                }
                                propOverrideSet[intHourIndex] = propOverride;
                            } // end for hour index
                            if (blnError) {
                                continue;
                            }
                            // Keys are sender/receiver, such as A/B, and the first override seen
                            // for a pair wins.
                            strKey = strSendingCallsign + "/" + strReceivingCallsign;
                            if (m_dicPropOverride.ContainsKey(strKey) == false)
                            {
                                m_dicPropOverride.Add(strKey, propOverrideSet);
                            }

                        }
                        catch { // dictionary parameter error, does not matter, just move to next one
                        }
                    } // end if have exactly 24 hours
                } // end if have tokens
            } // end foreach token
        }
        /// <summary>
        /// Loads all channels from AllChannels.dat, with grid squares and RMS lists by service code
        /// </summary>
        /// <param name="strSiteServiceCodes"></param>
        /// <returns></returns>
        private string LoadAllChannels(string strSiteServiceCodes)
        {
            // lstAllChannels is cleared before the file check. A missing file therefore leaves it
            // empty, while the grid square and service-code tables keep their previous contents.
            lstAllChannels = new List<string>();
            // ignore parameter strSiteServiceCodes to load ALL channels
            var dictGridSquare = new Dictionary<string, string>();
            var dictChannelRMSByServiceCode = new Dictionary<string, List<string>>();
            var strAllChannels = m_strDataDirectory + "AllChannels.dat";
            try
            {
                if (File.Exists(strAllChannels) == false)
                {
                    return "Unable to open " + strAllChannels;
                }
                var strings = File.ReadAllLines(strAllChannels);
                foreach (var strLine in strings)
                {
                    lstAllChannels.Add(strLine);
                    // Lines are '|' separated: field 0 is the RMS callsign, field 1 its grid
                    // square and field 5 a service code. Every line is kept in lstAllChannels,
                    // even one too short to parse.
                    var strTokens = strLine.Split('|');
                    // The first grid square seen for a callsign wins.
                    if (strTokens.Length >= 2 && dictGridSquare.ContainsKey(strTokens[0]) == false)
                    {
                        dictGridSquare.Add(strTokens[0], strTokens[1]);
                    }
                    // Callsigns are grouped under each service code without duplicates; lines for
                    // B and then A with the same code end up as the list A, B after sorting.
                    if (strTokens.Length >= 6 && strTokens[0] != "" && strTokens[5] != "") {
                        List<string> rmsForServiceCode;
                        if (dictChannelRMSByServiceCode.TryGetValue(strTokens[5], out rmsForServiceCode) == false) {
                            rmsForServiceCode = new List<string>();
                            dictChannelRMSByServiceCode.Add(strTokens[5], rmsForServiceCode);
                        }

                        if (rmsForServiceCode.Contains(strTokens[0]) == false) {
                            rmsForServiceCode.Add(strTokens[0]);
                        }
                    }

                }

                // Each service code's list is sorted with the default string comparer.
                foreach (var rmsList in dictChannelRMSByServiceCode.Values)
                {
                    rmsList.Sort();
                }

                // Both fields are replaced only once their dictionaries are complete, and
                // PublishRMSListCache is then called with the new data in place.
                m_dicGridSquares = dictGridSquare;
                m_dicChannelRMSByServiceCode = dictChannelRMSByServiceCode;
                PublishRMSListCache();

            }
            catch
            {
                // A read error is logged and returned, as a missing file is.
                MatrixLog("Unable to open " + strAllChannels);
                return "Unable to open " + strAllChannels;
            }
             
            return "";

        }
        /// <summary>
        /// Reads ProgramVersions.dat and rebuilds dicRelayProgramVersions, m_dicRMS, m_dicMasterRMS
        /// and the two service-code tables. A missing or unreadable file returns an empty string
        /// before anything is reset, so the previous tables stay in use.
        /// </summary>
        public string LoadProgramVersions(string strSiteCallsign, string strSiteOptions, string strSiteServiceCodes)
        {
            var strProgFile = m_strDataDirectory + "ProgramVersions.dat";
            string[] strings, strValues;
            string strCallsign, param, value;
            double dblDaysSince;
            DateTime dttLastUpdate;
            List<string> lstParams;
            string[] arrServiceCodes;
            string strServiceCodes, strOptions;
            try {
                if (File.Exists(strProgFile) == false)             {
                    return "";
                }
                strings = File.ReadAllLines(strProgFile);
            } catch {
                return "";
            }
            // load legacy settings that may have set call to other callsigns
            var oldRMSvalues = LoadOldProgramVersions(strSiteCallsign, strSiteOptions, strSiteServiceCodes);
            // dropped the CMS programs as RMS Relay programs, so RMS Relay Programs will only list RMS Relays
            dicRelayProgramVersions = new SortedDictionary<string, string>();
            // These tables are recreated on each call. dicRelayProgramVersions is refilled here
            // with the ';' form of each value as read from the file.
            m_dicRMS = new Dictionary<string, string>();
            m_dicMasterRMS = new Dictionary<string, clsRMSRelayVersion>();
            m_dicServiceCodes = new Dictionary<string, List<string>>();
            m_dicRMSServiceCodes = new Dictionary<string, List<string>>();
            var dictChangeCallRMS = new Dictionary<string, clsRMSRelayVersion>();
            clsRMSRelayVersion oRMS;
            foreach (var strLine in strings)
            {
                // Blank lines and lines starting with '!' are skipped.
                if (strLine.Length == 0 || strLine[0] == '!')
                {
                    continue;
                }
                strValues = strLine.Split('$');
                // skip total outliers
                if (strValues.Count() < 3)
                {
                    continue;
                }
                strCallsign = strValues[0];
                param = strValues[1];
                value = strValues[2];
                strValues = value.Split(';');
                lstParams = new List<string>();
                foreach (var strToken in strValues)
                {
                    if (strToken != "")
                    {
                        lstParams.Add(strToken);
                    }
                }
                if (lstParams.Count <= 0)
                {

                    // skip params that have null items in lists
                    continue;
                } else if (lstParams.Count >= 3 && param == "RMSRelayVersion")
                {
                    try
                    {
                        // Only RMSRelayVersion lines with at least three non-empty pieces get
                        // here: timestamp, version and options, with service codes optional as the
                        // fourth. Empty pieces were dropped, so an empty field shifts the later
                        // ones down a position. Dots in the timestamp become colons to match the
                        // yyyy-MM-dd-HH:mm:ss pattern, and a line whose timestamp fails to parse
                        // is skipped.
                        dttLastUpdate = DateTime.ParseExact(lstParams[0].Replace('.', ':'), "yyyy-MM-dd-HH:mm:ss", CultureInfo.InvariantCulture);
                    }
                    catch
                    {
                        continue;
                    }
                    var strRMSRelayVersion = lstParams[1];
                    if (lstParams.Count >= 4) {
                        strServiceCodes = lstParams[3];
                    } else {
                        strServiceCodes = "";
                    }
                    // For the site's own callsign the passed-in options and service codes replace
                    // those on file.
                    if (strCallsign == strSiteCallsign)
                    {
                        strOptions = strSiteOptions;
                        strServiceCodes = strSiteServiceCodes;
                    }
                    else
                    {
                        strOptions = lstParams[2];
                    }
                    dblDaysSince = DateTime.UtcNow.Subtract(dttLastUpdate).TotalDays;
                    // The first line per callsign wins in dicRelayProgramVersions, whatever its
                    // options.
                    if (dicRelayProgramVersions.ContainsKey(strCallsign) == false)
                    {
                        dicRelayProgramVersions.Add(strCallsign, value);
                    }
                    // Same option filter as MakeNetworkParametersFile, but this method applies no
                    // age check of its own.
                    if (strOptions.Length >= 2 &&
                        strCallsign.Contains("-") == false && strOptions[0] == '*' &&
                        strOptions[1] != 'C')
                    {
                        if (m_dicRMS.ContainsKey(strCallsign) == false)
                        {
                            oRMS = new clsRMSRelayVersion();
                            oRMS.m_strCallsign = strCallsign;
                            oRMS.m_strOptions = strOptions.Substring(1);
                            oRMS.m_dttLastTime = dttLastUpdate;
                            oRMS.m_strServiceCodes = strServiceCodes;
                            if (strOptions[1] == 'C') {
                                if (dictChangeCallRMS.ContainsKey(strCallsign) == false && strCallsign != strSiteCallsign) {
                                    dictChangeCallRMS.Add(strCallsign, oRMS);
                                }
                            }
                            else
                            {
                                // m_dicRMS maps each callsign to its options without the leading
                                // '*'.
                                m_dicRMS.Add(strCallsign, strOptions.Substring(1));
                                // With a local database, a relay other than the site whose options
                                // have 'P' at index 6 is handled further when MatchServiceCodes
                                // accepts its codes against the site's. It is recorded as a master
                                // RMS in memory and, if not already present, in the database. The
                                // length test guarantees index 6 exists.
                                if (m_blnUseLocalDatabase && strCallsign != strSiteCallsign && strOptions.Length >= 7 && strOptions[6] == 'P' && MatchServiceCodes(strSiteServiceCodes, strServiceCodes)) {
                                    if (m_dicMasterRMS.ContainsKey(strCallsign) == false) {
                                        m_dicMasterRMS.Add(strCallsign, oRMS);
                                    }
                                    if (m_objSQLdatabase.IsMasterRMS(strCallsign) == false) {
                                        m_objSQLdatabase.AddMasterRMS(strCallsign, strServiceCodes, false);
                                    }
                                }
                            }
                        } // end if RMS does not exist
                        // populate service codes now
                        arrServiceCodes = strServiceCodes.Split(' ');
                        // Service codes are space separated, and AddRMSServiceCode ignores the
                        // empty pieces left by doubled spaces. Codes are added even when the
                        // callsign is already in m_dicRMS, so later lines can contribute further
                        // codes.
                        for (var intIndex = 0; intIndex < arrServiceCodes.Count(); intIndex++)
                        {
                            AddRMSServiceCode(strCallsign, arrServiceCodes[intIndex]);
                        }
                    }
                }
            } // end foreach program version line
            // The site is always present in m_dicRMS, with its options minus the first character
            // or an empty string. For example "*AB" gives "AB" and "*" gives an empty string.
            if (m_dicRMS.ContainsKey(strSiteCallsign) == false)
            {
                if (strSiteOptions.Length >= 1)
                {
                    m_dicRMS.Add(strSiteCallsign, strSiteOptions.Substring(1));
                }
                else
                {
                    m_dicRMS.Add(strSiteCallsign, "");
                }
            }
            // populate strSiteServiceCodes
            arrServiceCodes = strSiteServiceCodes.Split(' ');
            // The site's own service codes are registered whether or not it appeared in the file.
            for (var intIndex = 0; intIndex < arrServiceCodes.Count(); intIndex++)
            {
                AddRMSServiceCode(strSiteCallsign, arrServiceCodes[intIndex]);
            }
            foreach (var pair in dictChangeCallRMS)
            {
                strCallsign = pair.Key;
                if (oldRMSvalues != null && oldRMSvalues.ContainsKey(strCallsign))
                {
                    oRMS = dictChangeCallRMS[strCallsign];
                    if ((DateTime.UtcNow - oRMS.m_dttLastTime).TotalHours < 30)
                    {
                    
                        if (m_dicRMS.ContainsKey(strCallsign) == false)
                        {
                            m_dicRMS.Add(strCallsign, pair.Value.m_strOptions);
                        }
                    }
                }
            }
            // Every return in this method yields an empty string; malformed lines are skipped
            // without a message.
            return "";
        }
        /// <summary>
        /// Reads RMS Relay records with version, service codes and grid square from ProgramVersions.dat
        /// </summary>
        /// <param name="strSiteCallsign"></param>
        /// <param name="strSiteOptions"></param>
        /// <param name="strSiteServiceCodes"></param>
        /// <returns></returns>
        private Dictionary<string, clsRMSRelayVersion> LoadOldProgramVersions(string strSiteCallsign, string strSiteOptions, string strSiteServiceCodes)
        {
            // Returns null when ProgramVersions.dat is missing or unreadable. Otherwise returns a
            // dictionary keyed by callsign for relays with at least five non-empty pieces:
            // timestamp, version, options, service codes and grid square.
            var strProgFile = m_strDataDirectory + "ProgramVersions.dat";

            string[] strings, strValues;
            string strCallsign, param, value;
            double dblDaysSince;
            DateTime dttLastUpdate;
            clsRMSRelayVersion oRMS;
            List<string> lstParams;
            string strVersion, strServiceCodes, strOptions, strGridSquare;
            try
            {
                if (File.Exists(strProgFile) == false)
                {
                    return null;
                }
                strings = File.ReadAllLines(strProgFile);
            }
            catch
            {
                return null;
            }
            var dictChangeCallRMS = new Dictionary<string, clsRMSRelayVersion>();
            foreach (var strLine in strings)
            {
                if (strLine.Length == 0 || strLine[0] == '!')
                {
                    continue;
                }
                strValues = strLine.Split('$');
                // skip total outliers
                if (strValues.Count() < 3)
                {
                    continue;
                }
                strCallsign = strValues[0];
                param = strValues[1];
                // skip other param
                if (param != "RMSRelayVersion")
                {
                    continue;
                }
                value = strValues[2];
                // Only RMSRelayVersion lines reach here. Pieces are split on ';' with empty ones
                // dropped, so an empty field shifts the later ones down and may leave too few
                // pieces.
                strValues = value.Split(';');
                lstParams = new List<string>();
                foreach (var strToken in strValues)
                {
                    if (strToken != "")
                    {
                        lstParams.Add(strToken);
                    }
                }
                if (lstParams.Count <= 0)
                {

                    // skip params that have null items in lists
                    continue;
                }
                else if (lstParams.Count >= 5)
                {
                    try
                    {
                        // Same timestamp handling as LoadProgramVersions: dots become colons, and
                        // a line that fails to parse is skipped.
                        dttLastUpdate = DateTime.ParseExact(lstParams[0].Replace('.', ':'), "yyyy-MM-dd-HH:mm:ss", CultureInfo.InvariantCulture);
                    }
                    catch
                    {
                        continue;
                    }
                    strVersion = lstParams[1];
                    strServiceCodes = lstParams[3];
                    strGridSquare = lstParams[4];
                    // For the site callsign the passed-in options and service codes are used
                    // instead of those in the file.
                    if (strCallsign == strSiteCallsign)
                    {
                        strOptions = strSiteOptions;
                        strServiceCodes = strSiteServiceCodes;
                    }
                    else
                    {
                        strOptions = lstParams[2];
                    }
                    dblDaysSince = DateTime.UtcNow.Subtract(dttLastUpdate).TotalDays;
                    // Unlike LoadProgramVersions, options with 'C' as the second character are
                    // kept here. Only the leading '*' and the no-'-' rule are checked, and the
                    // first line per callsign wins.
                    if (strOptions.Length >= 2 &&
                        strCallsign.Contains("-") == false && strOptions[0] == '*')
                    {
                        if (dictChangeCallRMS.ContainsKey(strCallsign) == false)
                        {
                            oRMS = new clsRMSRelayVersion();
                            oRMS.m_strCallsign = strCallsign;
                            oRMS.m_dttLastTime = dttLastUpdate;
                            oRMS.m_strOptions = strOptions.Substring(1);
                            oRMS.m_strVersion = strVersion;
                            oRMS.m_strServiceCodes = strServiceCodes;
                            oRMS.m_strGridSquare = strGridSquare;
                            dictChangeCallRMS.Add(strCallsign, oRMS);
                        }
                    }
                }
            } // end foreach program version line
            return dictChangeCallRMS;

        }
        /// <summary>
        /// Keeps two indexes in step, service code to callsigns and callsign to service codes, each
        /// without duplicates. Empty callsigns or codes are ignored, which also discards the empty
        /// pieces left by splitting on spaces.
        /// </summary>
        private void AddRMSServiceCode(string strCallsign, string strServiceCode)
        {
            if (strCallsign == "" || strServiceCode == "")
            {
                return;
            }
            List<string> lstCallsigns;
            if (m_dicServiceCodes.ContainsKey(strServiceCode))
            {
                if (m_dicServiceCodes[strServiceCode].Contains(strCallsign) == false)
                {
                    m_dicServiceCodes[strServiceCode].Add(strCallsign);
                }
            }
            else
            {
                lstCallsigns = new List<string>();
                lstCallsigns.Add(strCallsign);
                m_dicServiceCodes.Add(strServiceCode, lstCallsigns);
            }
            List<string> lstServiceCodes;
            if (m_dicRMSServiceCodes.ContainsKey(strCallsign))
            {
                if (m_dicRMSServiceCodes[strCallsign].Contains(strServiceCode) == false)
                {
                    m_dicRMSServiceCodes[strCallsign].Add(strServiceCode);
                }
            }
            else
            {
                lstServiceCodes = new List<string>();
                lstServiceCodes.Add(strServiceCode);
                m_dicRMSServiceCodes.Add(strCallsign, lstServiceCodes);
            }
        }
        /// <summary>
        /// Returns space-delimited service code string for provided callsign
        /// </summary>
        /// <param name="strCallsign"></param>
        /// <returns></returns>
        private string GetRMSServiceCodes(string strCallsign)
        {
            // Joins the callsign's codes with single spaces in insertion order, so A and B give "A
            // B"; an unknown callsign gives an empty string.
            var strResult = "";
            if (m_dicRMSServiceCodes.ContainsKey(strCallsign))
            {
                foreach (var strServiceCode in m_dicRMSServiceCodes[strCallsign])
                {
                    strResult = strResult + strServiceCode + " ";
                }
                strResult = strResult.Trim();
            }
            return (strResult);
        }
        /// <summary>
        /// Determines RMS still provisions a service code over network
        /// </summary>
        /// <param name="strCallsign"></param>
        /// <param name="strServiceCode"></param>
        /// <returns></returns>
        private bool RMSServiceCodeMatch(string strCallsign, string strServiceCode)
        {
            // True only when the callsign has an entry whose list contains the code exactly,
            // compared case-sensitively.
            if (m_dicRMSServiceCodes.ContainsKey(strCallsign) == false)
            {
                return (false);
            }
            else if (m_dicRMSServiceCodes[strCallsign].Contains(strServiceCode))
            {
                return (true);
            }
            else
            {
                return (false);
            }
        }
    }
}
