/*
 * Loads the routing network's text data files from the data directory into in-memory lookup
 * tables, and packs a network update record for other stations. LoadNetworkParameters reads
 * '$'-separated lines of the form callsign$type$values into per-callsign tables: allowed, blocked
 * and P3 frequency ranges, blocked stations, path quality floors, forwarding protocols, hop
 * delays, propagation overrides and forwarding hours. RMSFrequencyOK, FreqPactorMode,
 * RMScanConnect and BlockingRMS then query those tables. LoadProgramVersions builds the RMS,
 * master RMS and two-way service code tables from RMSRelayVersion lines, and uses
 * AddRMSServiceCode to keep both directions in step. Each loader replaces most of its tables on
 * every call, so the query methods depend on a load having run first. PackNetworkParameters writes
 * the update as nested XML blocks in a fixed order and returns null with an error message as soon
 * as any section fails.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using WinlinkInterop;

using RMSDatabaseLib;
using XMLlib;
using WinlinkServiceClasses;
using System.Diagnostics;
using System.Security.Cryptography;
using System.IO;
using System.Globalization;
using System.Security;
namespace RoutingLib
{
    public partial class RouteCalculation
    {
        /// <summary>
        /// Rebuilds the network parameter tables from NetworkParameters.dat and also refreshes
        /// lstAllNetParam from AllNetParam.dat. It returns an empty string on success, or a message
        /// when the parameter file is missing or being regenerated. If lines threw while parsing,
        /// it returns the message for the last such line; errors on earlier lines are only logged.
        /// strServiceCodes, when given, decides whether this site counts as a ham or SHARES/MARS
        /// station for ExRMS filtering.
        /// </summary>
        public string LoadNetworkParameters(string strSiteCallsign, string strSiteOptions, string strServiceCodes = "")
        {
            string strNetParamFile = m_strDataDirectory + "NetworkParameters.dat";
            string strRet = "";
            MatrixLog("Beginning to load network parameters");

            // Refuses to load while the propagation files are being generated, which leaves every
            // table as the previous load left it.
            if (m_blnMakingPropagationFiles)
            {
                MatrixLog("Error loading network parameters: this file is currently being created.");
                return "Network parameters cannot be loaded, because this file is currently being created.";
            }

            bool blnAmSHAREStation = false;
            bool blnAmHamStation = false;

            // With no service codes both flags stay false, so no ExRMS line is ignored for coming
            // from the other service.
            if (strServiceCodes != "")
            {
                blnAmHamStation = m_objWL2KInterop.IsHamServiceCode(strServiceCodes);
                blnAmSHAREStation = m_objWL2KInterop.IsSHARESorMARSServiceCode(strServiceCodes);
            }

            string strAllNetParamFile = m_strDataDirectory + "AllNetParam.dat";
            MatrixLog("Read AllNetParam.dat file");

            // AllNetParam.dat is optional: any failure here is only logged, and loading goes on
            // with NetworkParameters.dat.
            try
            {
                if (!File.Exists(strAllNetParamFile))
                {
                    MatrixLog("Unable to open " + strAllNetParamFile);
                }
                // If this read throws, lstAllNetParam is not replaced and keeps whatever an
                // earlier load stored.
                string[] objParam = System.IO.File.ReadAllLines(strAllNetParamFile);
                lstAllNetParam = new List<string>();
                foreach (string strParam in objParam)
                {
                    lstAllNetParam.Add(strParam);
                }
            }
            catch
            {
                MatrixLog("Unable to open " + strAllNetParamFile);
            }

            string[] objNetParams;

            MatrixLog("Read NetworkParameters.dat file");
            // Unlike AllNetParam.dat, a missing or unreadable NetworkParameters.dat ends the load
            // before any table is rebuilt.
            try
            {
                if (!File.Exists(strNetParamFile))
                {
                    MatrixLog("Unable to open " + strNetParamFile);
                    return "Unable to open " + strNetParamFile;
                }
                objNetParams = System.IO.File.ReadAllLines(strNetParamFile);
            }
            catch
            {
                MatrixLog("Unable to open " + strNetParamFile);
                return "Unable to open " + strNetParamFile;
            }

            MatrixLog("Parse network parameters");
            // Each load starts from fresh tables, so lines removed from the file stop taking
            // effect. The forwarding protocol table is the exception: it is only created when
            // absent, so entries from an earlier load survive and are updated in place.
            m_dicAllowedFrequency = new Dictionary<string, List<string>>();
            m_dicBlockedFrequency = new Dictionary<string, List<string>>();
            m_dicBlockedRMS = new Dictionary<string, List<string>>();
            m_dicP3Frequency = new Dictionary<string, List<string>>();
            m_dicMinReqPath = new Dictionary<string, PathQualityClass>();
            if (m_dicForwardingProtocols == null)
            {
                m_dicForwardingProtocols = new Dictionary<string, ForwardingProtocols>();
            }
            m_dicPactorForwardingLevels = new Dictionary<string, PactorForwardingLevels>();

            m_dicPropOverride = new Dictionary<string, PropOverride[]>();
            m_dicForwardingHours = new Dictionary<string, string>();
            m_lstGlobalBlockRMS = new List<string>();
            m_dicCoLocatedRMS = new Dictionary<string, List<string>>();
            m_dicRoutingParam = new Dictionary<string, RoutingParamClass>();
            List<string> lstTemp = new List<string>();

            // The site's own co-located list comes from m_strCoLocatedRMS, a ';'-separated string
            // whose empty items are dropped. Because it is stored under m_strSiteCallsign before
            // the file is read, a CoLocatedRMS line in the file for that callsign is ignored.
            string[] vntCoLocatedRMS = m_strCoLocatedRMS.Split(';');
            foreach (string strCoLocatedRMS in vntCoLocatedRMS)
            {
                if (strCoLocatedRMS != "")
                {
                    lstTemp.Add(strCoLocatedRMS);
                }
            }
            if (lstTemp.Count > 0)
            {
                if (!m_dicCoLocatedRMS.ContainsKey(m_strSiteCallsign))
                {
                    m_dicCoLocatedRMS.Add(m_strSiteCallsign, lstTemp);
                }
            }

            MatrixLog("Process network parameters");
            foreach (string strParams in objNetParams)
            {
                // Blank lines and lines starting with '!' are skipped as comments.
                if (strParams != "" && strParams[0] != '!')
                {
                    //	If there is a hash and data, you're ready to rock and roll
                    var vntParamsParts = strParams.Split('$');
                    // A line needs at least callsign, type and data fields; text after a third '$'
                    // is ignored. For example, CALL1$ExFreq$7000-7100;14000-14100 gives callsign
                    // CALL1, type ExFreq and two ranges.
                    if (vntParamsParts.Count() >= 3)
                    {
                        // An exception on one line is caught below, logged and kept as the return
                        // message, and parsing goes on with the next line.
                        try
                        {
                            string strSendingCallsign = vntParamsParts[0];
                            string strParamType = vntParamsParts[1];
                            string strParam = vntParamsParts[2];
                            // vntParam keeps empty items and lstParam drops them. The numeric
                            // cases below index vntParam, so their positions match the raw ';'
                            // fields; for example, ;50 puts an empty string at index 0.
                            string[] vntParam = strParam.Split(';');
                            List<string> lstParam = new List<string>();
                            foreach (string strParamTemp in vntParam)
                            {
                                if (strParamTemp != "")
                                {
                                    lstParam.Add(strParamTemp);
                                }
                            }

                            //	Throw out if there is no data
                            if (lstParam.Count > 0)
                            {
                                // For most types the first line seen for a callsign wins and later
                                // duplicates are ignored. ForwardingProtocols and VaraRegistered
                                // overwrite an existing entry instead, and SysDelay items
                                // overwrite the delay each time.
                                switch (strParamType)
                                {
                                    case "AllowFreq":
                                        if (!m_dicAllowedFrequency.ContainsKey(strSendingCallsign))
                                        {
                                            m_dicAllowedFrequency.Add(strSendingCallsign, lstParam);
                                        }
                                        break;

                                    case "ExFreq":
                                        if (!m_dicBlockedFrequency.ContainsKey(strSendingCallsign))
                                        {
                                            m_dicBlockedFrequency.Add(strSendingCallsign, lstParam);
                                        }
                                        break;

                                    case "P3Freq":
                                        if (!m_dicP3Frequency.ContainsKey(strSendingCallsign))
                                        {
                                            m_dicP3Frequency.Add(strSendingCallsign, lstParam);
                                        }
                                        break;

                                    case "ExRMS":		//	Exclude certain RMS stations
                                        // A GLOBAL ExRMS line blocks the listed stations as
                                        // destinations for every source. Several GLOBAL lines
                                        // merge into one list without duplicates.
                                        if (strSendingCallsign.ToUpper() == "GLOBAL")
                                        {
                                            //	Add to global block RMS list
                                            foreach (string strBlockRMS in lstParam)
                                            {
                                                if (!m_lstGlobalBlockRMS.Contains(strBlockRMS))
                                                {
                                                    m_lstGlobalBlockRMS.Add(strBlockRMS);
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (!m_dicBlockedRMS.ContainsKey(strSendingCallsign))
                                            {
                                                if (lstParam.Count > 0)
                                                {
                                                    bool blnNotBlocked = true;
                                                    // For a ham site, block lists sent by SHARES
                                                    // callsigns are not stored, and for a SHARES site,
                                                    // lists sent by ham callsigns are not stored. Each
                                                    // site therefore applies only blocks from its own
                                                    // service.
                                                    if (blnAmHamStation && m_objWL2KInterop.IsValidSHARESCallsign(strSendingCallsign))
                                                    {
                                                        //	It's a SHARES block for a Ham station : that is ok
                                                        blnNotBlocked = false;
                                                    }
                                                    else if (blnAmSHAREStation && m_objWL2KInterop.IsValidHamCallsign(strSendingCallsign))
                                                    {
                                                        //	It's a Ham block for a SHARES station
                                                        blnNotBlocked = false;
                                                    }

                                                    if (blnNotBlocked)
                                                    {
                                                        //	If you have a Ham routing list, strip out any SHARES callsigns, and vice-versa
                                                        if (m_objWL2KInterop.IsValidHamCallsign(strSendingCallsign))
                                                        {
                                                            lstParam = RemoveSHAREScallsigns(lstParam);
                                                        }
                                                        else if (m_objWL2KInterop.IsValidSHARESCallsign(strSendingCallsign))
                                                        {
                                                            lstParam = RemoveHamCallsigns(lstParam);
                                                        }

                                                        // The stored list is the filtered one, so
                                                        // RMScanConnect and BlockingRMS only see lists that
                                                        // have passed this step.
                                                        m_dicBlockedRMS.Add(strSendingCallsign, lstParam);
                                                    }
                                                }
                                            }
                                        }
                                        break;

                                    case "MinReqPath":
                                        // Needs at least two raw fields, quality then reliability;
                                        // a non-numeric value throws into the per-line catch.
                                        // Unless blnOverridePropagation is set, quality is clamped
                                        // between intLimitMinPathQuality and
                                        // intLimitMaxPathQuality, and reliability is only capped
                                        // from above. For example, with limits 30 and 70, a
                                        // quality of 10 is raised to 30 and one of 85 is lowered
                                        // to 70.
                                        if (!m_dicMinReqPath.ContainsKey(strSendingCallsign) && vntParam.Length >= 2)
                                        {
                                            PathQualityClass objPath = new PathQualityClass();
                                            objPath.m_intMinPathQuality = Convert.ToInt32(vntParam[0]);
                                            objPath.m_intMinPathReliability = Convert.ToInt32(vntParam[1]);

                                            if (!blnOverridePropagation && objPath.m_intMinPathQuality < intLimitMinPathQuality)
                                            {
                                                objPath.m_intMinPathQuality = intLimitMinPathQuality;
                                            }
                                            if (!blnOverridePropagation && objPath.m_intMinPathQuality > intLimitMaxPathQuality)
                                            {
                                                objPath.m_intMinPathQuality = intLimitMaxPathQuality;
                                            }
                                            if (!blnOverridePropagation && objPath.m_intMinPathReliability > intLimitMaxPathReliability)
                                            {
                                                objPath.m_intMinPathReliability = intLimitMaxPathReliability;
                                            }
                                            m_dicMinReqPath.Add(strSendingCallsign, objPath);
                                        }
                                        break;

                                    case "PactorLevels":
                                        if (!m_dicPactorForwardingLevels.ContainsKey(strSendingCallsign))
                                        {
                                            // The two fields are the minimum and maximum Pactor
                                            // levels for forwarding. m_HavePactorLevels records
                                            // that the sender set them.
                                            if (vntParam.Length >= 2)
                                            {
                                                PactorForwardingLevels objPactorLevels = new PactorForwardingLevels();
                                                objPactorLevels.m_HavePactorLevels = true;
                                                objPactorLevels.m_MinFwdPactorLevel = Convert.ToInt32(vntParam[0]);
                                                objPactorLevels.m_MaxFwdPactorLevel = Convert.ToInt32(vntParam[1]);

                                                m_dicPactorForwardingLevels.Add(strSendingCallsign, objPactorLevels);
                                            }
                                        }
                                        break;

                                    case "ForwardingProtocols":     //	Message mode limits for AMP - if not set, allow all protocols
                                        // The first field is a set of letters: 'P' adds the P4
                                        // flag and 'V' the VARA500 flag. So PV allows both, while
                                        // a field with neither letter stores 0 and still marks the
                                        // protocols as specified.
                                        if (vntParam.Length >= 1)
                                        {
                                            int vntProtocolsAllowed = 0;
                                            if (vntParam[0].Contains('P'))
                                            {
                                                vntProtocolsAllowed |= (int)FwdProtocols.P4;
                                            }
                                            if (vntParam[0].Contains('V'))
                                            {
                                                vntProtocolsAllowed |= (int)FwdProtocols.VARA500;
                                            }
                                            // Updating in place keeps any VaraRegistered value
                                            // already stored for this callsign.
                                            if (m_dicForwardingProtocols.ContainsKey(strSendingCallsign))
                                            {
                                                m_dicForwardingProtocols[strSendingCallsign].m_ProtocolsAllowed = vntProtocolsAllowed;
                                                m_dicForwardingProtocols[strSendingCallsign].m_AllowedProtocolsSpecified = true;
                                            }

                                            else
                                            {
                                                var objProtocols = new ForwardingProtocols();

                                                objProtocols.m_ProtocolsAllowed = vntProtocolsAllowed;
                                                objProtocols.m_AllowedProtocolsSpecified = true;

                                                m_dicForwardingProtocols.Add(strSendingCallsign, objProtocols);
                                            }
                                        }
                                        break;

                                    case "VaraRegistered":     //	Only used for own callsign
                                        if (vntParam.Length >= 1)
                                        {
                                            // Convert.ToBoolean accepts only True or False text,
                                            // in any case; other text throws into the per-line
                                            // catch.
                                            Boolean blnTemp = Convert.ToBoolean(vntParam[0]);
                                            // This case and ForwardingProtocols share one entry,
                                            // and each sets only its own fields. The order of the
                                            // two lines in the file therefore does not matter.
                                            if (m_dicForwardingProtocols.ContainsKey(strSendingCallsign))
                                            {
                                                m_dicForwardingProtocols[strSendingCallsign].m_VaraRegistered = blnTemp;
                                            }
                                            else
                                            {
                                                ForwardingProtocols objProtocols = new ForwardingProtocols();
                                                objProtocols.m_VaraRegistered = blnTemp;
                                                m_dicForwardingProtocols.Add(strSendingCallsign, objProtocols);
                                            }
                                        }
                                        break;

                                    case "HopDelay":
                                        if (!m_dicRoutingParam.ContainsKey(strSendingCallsign))
                                        {
                                            // Needs three raw fields: the hop delay as a number,
                                            // then the radio-only-endpoint and no-CMS-forwarding
                                            // flags as True or False text.
                                            if (vntParam.Length >= 3)
                                            {
                                                try
                                                {
                                                    RoutingParamClass objRoutingParams;
                                                    if (!m_dicRoutingParam.ContainsKey(strSendingCallsign))
                                                    {
                                                        objRoutingParams = new RoutingParamClass();
                                                        m_dicRoutingParam.Add(strSendingCallsign, objRoutingParams);
                                                    }
                                                    else
                                                    {
                                                        objRoutingParams = m_dicRoutingParam[strSendingCallsign];
                                                    }
                                                    objRoutingParams.m_dblHopDelay = ConvertStringToDouble(vntParam[0]);
                                                    objRoutingParams.m_blnRadioOnlyEndpoint = Convert.ToBoolean(vntParam[1]);
                                                    objRoutingParams.m_blnNoCMSForwarding = Convert.ToBoolean(vntParam[2]);
                                                }
                                                catch
                                                {
                                                    // On a bad field the half-built entry is removed so
                                                    // no partial parameters remain. The rethrow lets the
                                                    // per-line catch log the line and set the return
                                                    // message.
                                                    m_dicRoutingParam.Remove(strSendingCallsign);
                                                    throw;
                                                }
                                            }
                                        }
                                        break;

                                    case "SysDelay":
                                        // Only GLOBAL SysDelay lines are read. Each item has the
                                        // form CALL:delay and sets that callsign's system hop
                                        // delay, creating its routing entry if needed. Items
                                        // without exactly one ':' or with a bad number are skipped
                                        // silently; for example, CALL1:2.5;CALL2 sets only CALL1.
                                        if (strSendingCallsign.ToUpper() == "GLOBAL")
                                        {
                                            foreach (string strParTemp in lstParam)
                                            {
                                                var vntTemp = strParTemp.Split(':');
                                                if (vntTemp.Count() == 2)
                                                {
                                                    try
                                                    {
                                                        RoutingParamClass objRoutingParams;
                                                        var strTemp = vntTemp[0];

                                                        var dblTempSysDelay = ConvertStringToDouble(vntTemp[1]);
                                                        if (!m_dicRoutingParam.ContainsKey(strTemp))
                                                        {
                                                            objRoutingParams = new RoutingParamClass();
                                                            m_dicRoutingParam.Add(strTemp, objRoutingParams);
                                                        }
                                                        else
                                                        {
                                                            objRoutingParams = m_dicRoutingParam[strTemp];
                                                        }
                                                        objRoutingParams.m_dblSysHopDelay = dblTempSysDelay;
                                                    }
                                                    catch
                                                    {
                                                    }
                                                }
                                            }
                                        }
                                        break;

                                    case "PropOverride":
                                        // Unlike the other types, this passes the raw data field,
                                        // because override entries are split on '^' and ':' before
                                        // ';'.
                                        ParsePropOverride(strSendingCallsign, strParam);
                                        break;

                                    case "ForwardingHours":
                                        if (!m_dicForwardingHours.ContainsKey(strSendingCallsign))
                                        {
                                            // The first field is a mask that is padded with '1' to
                                            // 24 characters. A short mask such as 000 gets 21 ones
                                            // appended, so positions 3 to 23 become 1; longer
                                            // masks are kept whole.
                                            if (strParam.Length >= 1)
                                            {
                                                var strTemp = vntParam[0];
                                                while (strTemp.Length < 24)
                                                {
                                                    strTemp += "1";
                                                }
                                                m_dicForwardingHours.Add(strSendingCallsign, strTemp);
                                            }
                                        }
                                        break;

                                    case "CoLocatedRMS":
                                        if (!m_dicCoLocatedRMS.ContainsKey(strSendingCallsign))
                                        {
                                            // Lists the stations co-located with the sender. The
                                            // site's own entry was already added from
                                            // m_strCoLocatedRMS and is not replaced.
                                            m_dicCoLocatedRMS.Add(strSendingCallsign, lstParam);
                                        }
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            MatrixLog("Exception loading network parameters: " + ex.Message);
                            // Only the last failing line's message is returned. An empty return
                            // therefore means no line threw.
                            strRet = "LoadNetworkParameters. Loading " + strParams + ": " + ex.Message;
                        }
                    }
                }
            }
            MatrixLog("Finished loading network parameters");
            return strRet;
        }

        /// <summary>
        /// Parses a PropOverride data field made of '^'-separated entries, each
        /// RECEIVER:h0;h1;...;h23, where every hour is written as frequency/quality. Each entry
        /// becomes a 24-slot array stored under SENDER/RECEIVER. An entry with the wrong shape is
        /// skipped without affecting the others, and an existing key is never replaced, so the
        /// first override for a pair wins.
        /// </summary>
        private void ParsePropOverride(string strSendingCallsign, string strPropOverride)
        {
            if (strPropOverride == "")
            {
                return;
            }

            string[] strPropOverrideParts = strPropOverride.Split('^');
            if (strPropOverrideParts.Count() < 1)
            {
                return;
            }

            foreach (var objOverride in strPropOverrideParts)
            {
                // An entry without a ':' has no hour list and is skipped.
                var vntOverrideParts = objOverride.Split(':');
                if (vntOverrideParts.Count() < 2)
                {
                    continue;
                }
                var strOverrideReceivingCallsign = vntOverrideParts[0];
                var vntOverrideHoursParts = vntOverrideParts[1].Split(';');
                // Exactly 24 hourly slots are required; 23 or 25 skips the whole entry.
                if (vntOverrideHoursParts.Count() != 24)
                {
                    continue;
                }

                try
                {
                    PropOverride[] aobjNewOverrides = new PropOverride[24];
                    for (int intHours = 0; intHours < 24; intHours++)
                    {
                        // vntOverrideParts is reused for the hour's frequency/quality pair. A slot
                        // without exactly one '/' throws, so the whole entry is dropped in the
                        // catch below.
                        vntOverrideParts = vntOverrideHoursParts[intHours].Split('/');
                        if (vntOverrideParts.Count() != 2)
                        {
                            throw new FormatException();     //	Bad format
                        }

                        var objPropOverride = new PropOverride();
                        objPropOverride.strFrequency = vntOverrideParts[0];
                        // Auto, Block and an empty frequency carry no quality, so 0 is stored
                        // without parsing the number. For example, Block/x is accepted, while
                        // 7102.5/x throws and discards the entry.
                        if (vntOverrideParts[0] == "Auto" || vntOverrideParts[0] == "Block" || vntOverrideParts[0] == "")
                        {
                            objPropOverride.intPathQuality = 0;
                        }
                        else
                        {
                            objPropOverride.intPathQuality = Convert.ToInt32(vntOverrideParts[1].Trim());
                        }

                        aobjNewOverrides[intHours] = objPropOverride;
                    }

                    // Keying on sender and receiver together lets one sender hold different
                    // overrides for each receiving station, as in CALL1/CALL2.
                    string strKey = strSendingCallsign + "/" + strOverrideReceivingCallsign;
                    if (!m_dicPropOverride.ContainsKey(strKey))
                    {
                        m_dicPropOverride.Add(strKey, aobjNewOverrides);
                    }
                }
                catch
                {
                }
            }

            return;
        }

        /// <summary>
        /// Reloads lstAllChannels with every line of AllChannels.dat in file order, returning an
        /// empty string on success or an error message. A missing file returns without logging,
        /// while a failed read is logged. In both cases lstAllChannels ends up empty, because it is
        /// replaced before the read.
        /// </summary>
        private string LoadAllChannels(string strSiteServiceCodes)
        {
            lstAllChannels = new List<string>();
            string strChannelFile = m_strDataDirectory + "AllChannels.dat";
            try
            {
                if (!File.Exists(strChannelFile))
                {
                    return "Unable to open " + strChannelFile;
                }
                string[] objAllChannels = System.IO.File.ReadAllLines(strChannelFile);
                foreach (string strChannel in objAllChannels)
                {
                    lstAllChannels.Add(strChannel);
                }
            }
            catch
            {
                MatrixLog("Unable to open " + strChannelFile);
                return "Unable to open " + strChannelFile;
            }
            return "";
        }

        /// <summary>
        /// Rebuilds the station tables from the RMSRelayVersion lines of ProgramVersions.dat.
        /// dicRelayProgramVersions holds each key's raw data and m_dicRMS the options of regular
        /// RMS stations. m_dicMasterRMS holds stations that advertise the P option and have
        /// matching service codes, and the two service code indexes are filled as well. A missing
        /// or unreadable file returns an empty string and leaves every table as before. Otherwise
        /// the site itself is added at the end, and the return is still empty.
        /// </summary>
        public string LoadProgramVersions(string strSiteCallsign, string strSiteOptions, string strSiteServiceCodes)
        {
            string strVersionFile = m_strDataDirectory + "ProgramVersions.dat";
            string[] objVersions;
            try
            {
                if (!File.Exists(strVersionFile))
                {
                    return "";
                }
                objVersions = System.IO.File.ReadAllLines(strVersionFile);
            }
            catch
            {
                return "";
            }

            //	This method still works, but is there to support older versions that still send hamstation= or sharesstation= lines.
            Dictionary<string, clsRMSRelayVersion> dicOldRMSversions = LoadOldProgramVersions(strSiteCallsign, strSiteOptions, strSiteServiceCodes);

            dicRelayProgramVersions = new SortedDictionary<string, string>();
            m_dicRMS = new Dictionary<string, string>();
            m_dicMasterRMS = new Dictionary<string, clsRMSRelayVersion>();
            m_dicServiceCodes = new Dictionary<string, List<string>>();
            m_dicRMSServiceCodes = new Dictionary<string, List<string>>();
            foreach (string strVersionLine in objVersions)
            {
                // Lines use the same callsign$type$data layout as NetworkParameters.dat, with '!'
                // marking comments.
                if (strVersionLine != "" && strVersionLine[0] != '!')
                {
                    var vntVersionParts = strVersionLine.Split('$');
                    if (vntVersionParts.Count() >= 3)
                    {
                        var strKey = vntVersionParts[0];
                        var strLineType = vntVersionParts[1];
                        var strData = vntVersionParts[2];
                        string[] vntDataParts = strData.Split(';');
                        var lstDataParts = new List<string>();
                        foreach (string strDataPart in vntDataParts)
                        {
                            if (strDataPart != "")
                            {
                                lstDataParts.Add(strDataPart);
                            }
                        }

                        if (lstDataParts.Count > 0)
                        {
                            // The data fields are time;version;options, plus an optional fourth
                            // field of space-separated service codes that is read into strGrid.
                            if (strLineType == "RMSRelayVersion")
                            {
                                if (lstDataParts.Count >= 3)
                                {
                                    DateTime dttTime;
                                    try
                                    {
                                        // The time may use '.' between hour, minute and second, so
                                        // dots become colons before the exact parse. A line whose
                                        // time does not parse is skipped entirely.
                                        dttTime = DateTime.ParseExact(lstDataParts[0].Replace('.', ':'), "yyyy-MM-dd-HH:mm:ss", CultureInfo.InvariantCulture);
                                    }
                                    catch
                                    {
                                        continue;
                                    }
                                    string strVersion = lstDataParts[1];
                                    string strGrid;
                                    if (lstDataParts.Count >= 4)
                                    {
                                        strGrid = lstDataParts[3];
                                    }
                                    else
                                    {
                                        strGrid = "";
                                    }

                                    string strOptions;
                                    // For the site's own line, the caller's current options and
                                    // service codes replace whatever the file recorded.
                                    if (strKey != strSiteCallsign)
                                    {
                                        strOptions = lstDataParts[2];
                                    }
                                    else
                                    {
                                        strOptions = strSiteOptions;
                                        strGrid = strSiteServiceCodes;
                                    }

                                    var dblAge = DateTime.UtcNow.Subtract(dttTime).TotalDays;

                                    // The first line for a key supplies its raw data; later
                                    // duplicates are ignored here.
                                    if (!dicRelayProgramVersions.ContainsKey(strKey))
                                    {
                                        dicRelayProgramVersions.Add(strKey, strData);
                                    }

                                    // An RMS entry needs options of at least two characters that
                                    // begin with '*' and are not followed by 'C', and a key
                                    // without '-'. So options starting *X qualify and *C do not.
                                    if (strOptions.Length >= 2 && !strKey.Contains('-') && strOptions[0] == '*' && strOptions[1] != 'C')
                                    {
                                        // Only the first qualifying line for a key is recorded.
                                        // m_dicRMS keeps the options without the leading '*'.
                                        if (!m_dicRMS.ContainsKey(strKey))
                                        {
                                            //	Add this
                                            var objRMSInfo = new clsRMSRelayVersion
                                            {
                                                m_strCallsign = strKey,
                                                m_strOptions = strOptions.Substring(1),
                                                m_dttLastTime = dttTime,
                                                m_strServiceCodes = strGrid
                                            };

                                            //	This is a normal RMS
                                            m_dicRMS.Add(strKey, strOptions.Substring(1));

                                            // Master RMS status is tracked only when the local
                                            // database is used, and never for the site itself. The
                                            // raw options must have 'P' at index 6 (index 5 once
                                            // the '*' is removed), and the station's service codes
                                            // must match the site's. Such a station is also added
                                            // to the SQL database as a master RMS if it is not
                                            // already there.
                                            if (m_blnUseLocalDatabase && strKey != strSiteCallsign)
                                            {
                                                if (strOptions.Length >= 7 && strOptions[6] == 'P')
                                                {
                                                    if (MatchServiceCodes(strSiteServiceCodes, strGrid))
                                                    {

                                                        if (!m_dicMasterRMS.ContainsKey(strKey))
                                                        {
                                                            m_dicMasterRMS.Add(strKey, objRMSInfo);
                                                        }
                                                        if (!m_objSQLdatabase.IsMasterRMS(strKey))
                                                        {
                                                            m_objSQLdatabase.AddMasterRMS(strKey, strGrid, false);
                                                        }
                                                    }
                                                }
                                            }
                                        }

                                        // Service codes are indexed for every qualifying line, not
                                        // just the first per key, so codes from duplicate lines
                                        // add up. Splitting on single spaces can produce empty
                                        // items, which AddRMSServiceCode ignores.
                                        string[] vntServiceCode = strGrid.Split(' ');
                                        for (int intIndex = 0; intIndex < vntServiceCode.Count(); intIndex++)
                                        {
                                            AddRMSServiceCode(strKey, vntServiceCode[intIndex]);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            //	Add this station's own information
            if (!m_dicRMS.ContainsKey(strSiteCallsign))
            {
                // The site is added even when the file has no line for it. strSiteOptions must be
                // non-empty, because its first character is dropped like the '*' of file entries.
                m_dicRMS.Add(strSiteCallsign, strSiteOptions.Substring(1));
            }

            // The site's service codes are indexed as given; codes already recorded from its own
            // file line are not duplicated.
            var vntTemp1 = strSiteServiceCodes.Split(' ');
            for (int intIndex = 0; intIndex < vntTemp1.Count(); intIndex++)
            {
                AddRMSServiceCode(strSiteCallsign, vntTemp1[intIndex]);
            }

            return "";
        }


        /// <summary>
        /// Reads the same file for RMSRelayVersion lines with at least five fields: time, version,
        /// options, service codes and grid square. It returns them keyed by callsign, with the
        /// version and grid square filled in, or null when the file is missing or unreadable.
        /// Unlike LoadProgramVersions, options starting with *C are accepted, and lines with fewer
        /// than five fields are skipped.
        /// </summary>
        private Dictionary<string, clsRMSRelayVersion> LoadOldProgramVersions(string strSiteCallsign, string strSiteOptions, string strSiteServiceCodes)
        {
            string strVersionFile = m_strDataDirectory + "ProgramVersions.dat";
            string[] objVersions;
            try
            {
                if (!File.Exists(strVersionFile))
                {
                    return null;
                }
                objVersions = System.IO.File.ReadAllLines(strVersionFile);
            }
            catch
            {
                return null;
            }

            Dictionary<string, clsRMSRelayVersion> dicCRMS = new Dictionary<string, clsRMSRelayVersion>();

            foreach (string strVersionLine in objVersions)
            {
                if (strVersionLine != "" && strVersionLine[0] != '!')
                {
                    var vntVersionParts = strVersionLine.Split('$');
                    if (vntVersionParts.Count() >= 3)
                    {
                        var strKey = vntVersionParts[0];
                        var strLineType = vntVersionParts[1];
                        if (strLineType == "RMSRelayVersion")
                        {
                            var strData = vntVersionParts[2];
                            var vntDataParts = strData.Split(';');
                            var lstDataParts = new List<string>();

                            foreach (string strDataPart in vntDataParts)
                            {
                                if (strDataPart != "")
                                {
                                    lstDataParts.Add(strDataPart);
                                }
                            }

                            if (lstDataParts.Count > 0)
                            {
                                if (lstDataParts.Count >= 5)
                                {
                                    DateTime objTime;
                                    try
                                    {
                                        // The same dot-to-colon time handling applies, and a line
                                        // whose time does not parse is skipped.
                                        objTime = DateTime.ParseExact(lstDataParts[0].Replace('.', ':'), "yyyy-MM-dd-HH:mm:ss", CultureInfo.InvariantCulture);
                                    }
                                    catch
                                    {
                                        continue;
                                    }

                                    var strVersionNumber = lstDataParts[1];
                                    var strGrid = lstDataParts[3];
                                    var strGridSquare = lstDataParts[4];
                                    string strOptions;
                                    if (strKey != strSiteCallsign)
                                    {
                                        strOptions = lstDataParts[2];
                                    }
                                    else
                                    {
                                        strOptions = strSiteOptions;
                                        strGrid = strSiteServiceCodes;
                                    }

                                    var dblAge = DateTime.UtcNow.Subtract(objTime).TotalDays;
                                    // Only the first qualifying line for each key is kept.
                                    if (strOptions.Length >= 2 && !strKey.Contains('-') && strOptions[0] == '*')
                                    {
                                        if (!dicCRMS.ContainsKey(strKey))
                                        {
                                            var objRMSInfo = new clsRMSRelayVersion();
                                            objRMSInfo.m_strCallsign = strKey;
                                            objRMSInfo.m_dttLastTime = objTime;
                                            objRMSInfo.m_strOptions = strOptions.Substring(1);
                                            objRMSInfo.m_strVersion = strVersionNumber;
                                            objRMSInfo.m_strServiceCodes = strGrid;
                                            objRMSInfo.m_strGridSquare = strGridSquare;

                                            dicCRMS.Add(strKey, objRMSInfo);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return dicCRMS;
        }


        /// <summary>
        /// Keeps two indexes in step: m_dicServiceCodes maps a code to its callsigns, and
        /// m_dicRMSServiceCodes maps a callsign to its codes. Both dictionaries must already exist,
        /// as LoadProgramVersions ensures. Empty inputs and repeated pairs are ignored, so adding
        /// CALL1 with code X twice leaves one entry in each list.
        /// </summary>
        private void AddRMSServiceCode(string strCallsign, string strServiceCode)
        {
            if (strCallsign == "" || strServiceCode == "")
            {
                return;
            }

            if (m_dicServiceCodes.ContainsKey(strServiceCode))
            {
                if (!m_dicServiceCodes[strServiceCode].Contains(strCallsign))
                {
                    m_dicServiceCodes[strServiceCode].Add(strCallsign);
                }
            }
            else
            {
                List<string> lstNew = new List<string>();
                lstNew.Add(strCallsign);
                m_dicServiceCodes.Add(strServiceCode, lstNew);
            }

            if (m_dicRMSServiceCodes.ContainsKey(strCallsign))
            {
                if (!m_dicRMSServiceCodes[strCallsign].Contains(strServiceCode))
                {
                    m_dicRMSServiceCodes[strCallsign].Add(strServiceCode);
                }
            }
            else
            {
                List<string> lstNew = new List<string>();
                lstNew.Add(strServiceCode);
                m_dicRMSServiceCodes.Add(strCallsign, lstNew);
            }
        }

        /// <summary>
        /// Joins the callsign's codes with single spaces in the order they were added; codes A and
        /// B give "A B". An unknown callsign gives an empty string.
        /// </summary>
        private string GetRMSServiceCodes(string strCallsign)
        {
            string strServiceCodes = "";
            if (m_dicRMSServiceCodes.ContainsKey(strCallsign))
            {
                foreach (string strTemp in m_dicRMSServiceCodes[strCallsign])
                {
                    strServiceCodes = strServiceCodes + strTemp + " ";
                }
                strServiceCodes = strServiceCodes.Trim();
            }
            return strServiceCodes;
        }

        /// <summary>
        /// Tests one code against the callsign's list with an exact, case-sensitive match; an
        /// unknown callsign gives false.
        /// </summary>
        private bool RMSServiceCodeMatch(string strCallsign, string strServiceCode)
        {
            if (m_dicRMSServiceCodes.ContainsKey(strCallsign))
            {
                if (m_dicRMSServiceCodes[strCallsign].Contains(strServiceCode))
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Checks a channel against the station's AllowFreq and ExFreq ranges. It returns an empty
        /// string when the channel is usable, or a reason that starts with Allow: or Block:
        /// followed by ranges. The center value is divided by 1000 and widened by half the signal
        /// width on each side, so range edges must be in the same units as that quotient.
        /// </summary>
        private string RMSFrequencyOK(string strCallsign, string strCenterFrequency, double dblSignalWidth = 2.8)
        {
            bool blnRetVal = true;
            string strRet = "";
            double dblHalfSW = dblSignalWidth / 2;
            var dblCenterFrequency = ConvertStringToDouble(strCenterFrequency) / 1000;
            double dblLower = dblCenterFrequency - dblHalfSW;
            double dblHigher = dblCenterFrequency + dblHalfSW;

            // With an allow list, the channel must lie wholly inside one range. For center
            // 14105500 and width 2.8, the span is 14104.1 to 14106.9: it fits 14100-14110 but not
            // 14105-14110.
            if (m_dicAllowedFrequency.ContainsKey(strCallsign))
            {
                blnRetVal = false;
                strRet = "Allow:";

                var lstBandRanges = m_dicAllowedFrequency[strCallsign];
                foreach (string strBandRange in lstBandRanges)
                {
                    // Each range checked is appended, so on failure the message lists the whole
                    // allow list.
                    strRet += " " + strBandRange;
                    string[] vntBandEdges = strBandRange.Split('-');
                    if (vntBandEdges.Length == 2)
                    {
                        var dblLowerBandEdge = ConvertStringToDouble(vntBandEdges[0]);
                        var dblHigherBandEdge = ConvertStringToDouble(vntBandEdges[1]);
                        if (dblLower >= dblLowerBandEdge && dblHigher <= dblHigherBandEdge)
                        {
                            blnRetVal = true;
                            break;
                        }
                    }
                }
                if (blnRetVal)
                {
                    strRet = "";
                }
                else
                {
                    strRet += "  ";
                }
            }

            // The block list is only consulted when the allow check passed, so one returned
            // message never holds both reasons.
            if (blnRetVal)
            {
                // Blocking tests overlap rather than containment: any part of the span touching a
                // blocked range rejects the channel. For example, 14104.1-14106.9 is rejected by
                // 14106-14200.
                if (m_dicBlockedFrequency.ContainsKey(strCallsign))
                {
                    var lstBandRanges = m_dicBlockedFrequency[strCallsign];
                    foreach (string strBandRange in lstBandRanges)
                    {
                        string[] vntBandEdges = strBandRange.Split('-');
                        if (vntBandEdges.Length == 2)
                        {
                            var dblLowerBandEdge = ConvertStringToDouble(vntBandEdges[0]);
                            var dblHigherBandEdge = ConvertStringToDouble(vntBandEdges[1]);
                            if (dblHigher >= dblLowerBandEdge && dblLower <= dblHigherBandEdge)
                            {
                                blnRetVal = false;
                                strRet += "Block: " + strBandRange;
                                break;
                            }
                        }
                    }
                }
            }

            if (blnRetVal)
            {
                return "";
            }
            return strRet;
        }

        /// <summary>
        /// Tests whether a Pactor level may be used on this frequency. Levels up to the mode from
        /// FreqPactorMode pass, so level 3 fails where the mode is 2. Level 9 needs a mode of at
        /// least 3, which, given the values FreqPactorMode returns, means 4.
        /// </summary>
        public bool FreqAllowMode(string strCallsign, double dblFreq, int intPactorLevel)
        {
            int intMode = FreqPactorMode(strCallsign, dblFreq);
            if (intPactorLevel == 9)		//	VARA FM 9600
            {
                return (intMode >= 3);
            }
            return intPactorLevel <= intMode;
        }

        /// <summary>
        /// Returns 4 when the station has no P3Freq list, or when the span from 1.5 below to 0.9
        /// above the frequency lies wholly inside one listed range; otherwise it returns 2. For
        /// 7100 the span is 7098.5 to 7100.9, which is inside 7000-7200 but not inside 7099-7200.
        /// </summary>
        public int FreqPactorMode(string strCallsign, double dblFreq)		//	2=P2,  4=P4
        {
            if (!m_dicP3Frequency.ContainsKey(strCallsign))
            {
                //	No P3 block
                return 4;
            }

            double dblLower = dblFreq - 1.5;
            double dblHigher = dblLower + 2.4;

            var lstBandRanges = m_dicP3Frequency[strCallsign];
            foreach (string strBandRange in lstBandRanges)
            {
                string[] vntBandEdges = strBandRange.Split('-');
                if (vntBandEdges.Length == 2)
                {
                    var dblBandEdge1 = ConvertStringToDouble(vntBandEdges[0]);
                    var dblBandEdge2 = ConvertStringToDouble(vntBandEdges[1]);
                    if (dblLower >= dblBandEdge1 && dblHigher <= dblBandEdge2)
                    {
                        //	Total overlap.
                        return 4;
                    }
                }
            }
            return 2;
        }


        /// <summary>
        /// Decides whether strSource may connect to strDestination. A destination on the GLOBAL
        /// ExRMS list is refused for every source; then the source's own block list is checked for
        /// an exact match. A source without a list may connect to any destination not blocked
        /// globally.
        /// </summary>
        private bool RMScanConnect(string strSource, string strDestination)
        {
            //  Go over the global blocked RMS list, killing off these combinations
            if (m_lstGlobalBlockRMS.Contains(strDestination))
            {
                return false;
            }

            if (!m_dicBlockedRMS.ContainsKey(strSource))
            {
                return true;
            }

            var lstBlocks = m_dicBlockedRMS[strSource];
            foreach (string strBlock in lstBlocks)
            {
                if (strDestination == strBlock)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Reverse lookup of the block lists: returns one BlockClass for each source whose ExRMS
        /// list names the callsign, with reason ExcludedOther and cost dblInfCost. GLOBAL blocks
        /// are not in m_dicBlockedRMS, so they are not reported here, and an unloaded table gives
        /// an empty list.
        /// </summary>
        public List<BlockClass> BlockingRMS(string strCallsign)
        {
            var lstBlockingRMS = new List<BlockClass>();
            if (m_dicBlockedRMS != null)
            {
                foreach (KeyValuePair<string, List<string>> kvp in m_dicBlockedRMS)
                {
                    if (kvp.Value.Contains(strCallsign))
                    {
                        var blkClass = new BlockClass(kvp.Key, BlockReason.ExcludedOther, dblInfCost, 0);
                        lstBlockingRMS.Add(blkClass);
                    }
                }
            }
            return lstBlockingRMS;
        }


        /// <summary>
        /// Builds the network update record as one network_parameters block. It holds, in order,
        /// the misc, network parameter, channel, master RMS, password hashcode and group address
        /// sections, each packed by its own helper with the matching hash from objPackParams. The
        /// first helper that returns text stops packing: the text goes into
        /// objPackParams.strErrorMessage and null is returned, so callers must check for null.
        /// </summary>
        public string PackNetworkParameters(NetworkUpdateParameters objPackParams) 
        {
            // The size report is only written to disk for two particular site callsigns.
            bool blnDebugMessages = (objPackParams.strSiteCallsign == "IXNOVAN" || objPackParams.strSiteCallsign == "BRIRETIA");

            string strError;
            int intLastSize = 0;

            // One timestamp is shared by the misc, password and group address sections, so they
            // all carry the same time.
            string strDateTimeStamp = CurrentNetTime();

            StringBuilder strSizePrint = new StringBuilder();

            strSizePrint.AppendLine("--- Created " + FormatNetTime(DateTime.UtcNow) + " ---");

            var objXML = new XMLlib.XMLclass();
            objXML.BeginRecord(2);

            objXML.BeginBlock("network_parameters", "", "");
            {
                //	Miscellaneous items
                strError = PackNetMisc(objXML, objPackParams.strFromCallsign, objPackParams.strCallsign, strDateTimeStamp);
                if (strError != "")
                {
                    objPackParams.strErrorMessage = strError;
                    return null;
                }
                // Each section's size is the growth of objXML.Size() since the previous section.
                // For example, sizes of 120 after misc and 900 after network parameters are
                // recorded as Misc = 120 and Net Param = 780.
                int intNewSize = objXML.Size();
                int intMiscSize = intNewSize - intLastSize;
                strSizePrint.AppendLine("Misc = " + intMiscSize);
                intLastSize = intNewSize;

                //	Individual network parameters
                strError = PackNetNetworkParameters(objPackParams.strSiteCallsign, objPackParams.strServiceCodes, objXML, objPackParams.strNetParamHash, objPackParams.strProgramVerHash);
                if (strError != "")
                {
                    objPackParams.strErrorMessage = strError;
                    return null;
                }
                intNewSize = objXML.Size();
                int intNetParamSize = intNewSize - intLastSize;
                strSizePrint.AppendLine("Net Param = " + intNetParamSize);
                intLastSize = intNewSize;

                //	Channel lists
                strError = PackNetChannels(objXML, objPackParams.strCallsign, objPackParams.strServiceCodes, objPackParams.strChannelHash);
                if (strError != "")
                {
                    objPackParams.strErrorMessage = strError;
                    return null;
                }
                intNewSize = objXML.Size();
                int intChannelSize = intNewSize - intLastSize;
                strSizePrint.AppendLine("Channels = " + intChannelSize);
                intLastSize = intNewSize;

                //	Master RMS list
                strError = PackNetMPS(objXML, objPackParams.strCallsign, objPackParams.strServiceCodes, objPackParams.strMPSHash);
                if (strError != "")
                {
                    objPackParams.strErrorMessage = strError;
                    return null;
                }
                intNewSize = objXML.Size();
                int intMPSSize = intNewSize - intLastSize;
                strSizePrint.AppendLine("MPS = " + intMPSSize);
                intLastSize = intNewSize;

                // Password challenge code hashcodes
                if (objPackParams.strPasswordChallenge != "")
                {
                    strError = PackPasswordHashcodes(objPackParams.strSiteCallsign, objPackParams.strPasswordChallenge, objPackParams.strServiceCodes, objXML, strDateTimeStamp, objPackParams.strPasswordHashcodesHash);
                }
                if (strError != "")
                {
                    objPackParams.strErrorMessage = strError;
                    return null;
                }
                intNewSize = objXML.Size();
                int intPasswordSize = intNewSize - intLastSize;
                strSizePrint.AppendLine("Passwords = " + intPasswordSize);
                intLastSize = intNewSize;

                // Group addresses
                strError = PackGroupAddresses(objPackParams.strSiteCallsign, objXML, strDateTimeStamp, objPackParams.strGroupAddressHash);
                if (strError != "")
                {
                    objPackParams.strErrorMessage = strError;
                    return null;
                }
                intNewSize = objXML.Size();
                int intGroupAddressSize = intNewSize - intLastSize;
                strSizePrint.AppendLine("Group addresses = " + intGroupAddressSize);
                intLastSize = intNewSize;
            }
            objXML.EndBlock();

            string strFinalPack = objXML.EndRecord();
            // Total Size is measured on the string returned by EndRecord rather than with Size().
            int intTotalSize = strFinalPack.Length;
            strSizePrint.AppendLine("Total Size = " + intTotalSize);
            string strPrintFile = strSizePrint.ToString();
            if (blnDebugMessages)
            {
                try
                {
                    // Any failure while writing the size report is ignored, so it cannot affect
                    // the returned record.
                    File.WriteAllText(m_strDataDirectory + @"NetUpdateSize.txt", strPrintFile);
                }
                catch
                {
                }
            }

            return strFinalPack;
        }

        /// <summary>
        /// Writes the misc block: file version 1.0, the preparer when strFromCallsign is given, the
        /// shared timestamp, m_dblSFI and a ga_flag. The flag is EncryptString applied to "True"
        /// when a preparer is named and to "Bootstrap" otherwise, with the timestamp as the second
        /// argument. It always returns an empty string, so PackNetworkParameters never stops at
        /// this section.
        /// </summary>
        private string PackNetMisc(XMLlib.XMLclass objXML, string strFromCallsign, string strCallsign, string strDateTime)
        {
            objXML.BeginBlock("misc", "", "");
            objXML.AddElement("file_version", "1.0");
            if (strFromCallsign != "")
            {
                objXML.AddElement("prepared_by", strFromCallsign);
            }
            objXML.AddElement("datetime", strDateTime);
            objXML.AddElement("sfi", m_dblSFI.ToString());

            string strFinalAGFlag = "";
            bool blnGrantAccess = true;
            if (strFromCallsign != "")
            {
                strFinalAGFlag = EncryptString(blnGrantAccess.ToString(), strDateTime);
            }
            else
            {
                strFinalAGFlag = EncryptString("Bootstrap", strDateTime);
            }
            objXML.AddElement("ga_flag", strFinalAGFlag.ToString());

            objXML.EndBlock();

            return "";
        }
    }
}
