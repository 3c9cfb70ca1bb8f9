/*
 * Builds the relay network's routing files from downloaded station data. MakePropagationMatrix
 * loads network parameters, program versions, forwarding rules and the channel list, and binds the
 * Predict export of dvoa.dll. For every ordered pair of stations it filters each channel by
 * blocking, frequency, service code, protocol and Pactor level, then asks ComputeHourlyPropagation
 * for 24 hourly estimates; the surviving lines become PropagationMatrix.dat and RMSForwarding.txt,
 * which are then reloaded. MakeMPSFile turns the pickup-station list into MPS.txt, checking each
 * station with CheckMPSvalidRMS against m_dicRMS. GetRMSStatus formats a report from lists a
 * matrix build fills, and MakeServiceCodes widens a site's codes into the shared
 * m_lstServiceCodes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using WinlinkInterop;
using RMSDatabaseLib;
using WinlinkServiceClasses;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        /// <summary>
        /// To make the ForwardClientAuto file we have to generate a list of valid service codes for this computer to match
        /// with the Channels.txt file.  Starting with the list of site service codes generate a list of all valid service codes
        /// along with the RMS uses that service code.
        /// </summary>
        /// <param name="strSiteServiceCodes"></param>
        /// <returns></returns>
        private string MakeServiceCodes(string strCallsign, string strSiteServiceCodes)
        {
            // Codes are split on single spaces only, and this raw array, not the trimmed list,
            // drives the co-located search below.
            string[] strCodes = strSiteServiceCodes.Split(' ');
            if (strCodes.Count() == 0) return "";

            // To make outbound calling list we need to include service codes from other RMS channels
            // that are at the same site as this RMS
            m_lstServiceCodes = new List<string>();      // All of the site's service codes
            // m_lstServiceCodes is a field, so each call replaces the list other members see. The
            // site's own codes go in first, trimmed and upper-cased, and keep their order at the
            // front of the result.
            foreach (string strCode in strCodes)
            {
                m_lstServiceCodes.Add(strCode.Trim().ToUpper());
            }

            // Find co-located RMS
            try
            {
                // For each own code, m_dicCoLocatedRMS is scanned: its key is a site and its value
                // the sites sharing a location with it. When the key site carries the code, the
                // codes of its co-located sites join the list. Example: own code PUBLIC, key site
                // K lists PUBLIC, K's co-located site C has PUBLIC and EMCOMM with the same
                // IsMARSServiceCode result, so the result becomes "PUBLIC EMCOMM".
                foreach (string strCode in strCodes)   // Foreach code we have at this RMS
                {
                    // The MARS classification of the own code decides which co-located codes may
                    // be borrowed further down.
                    bool blnMARScode = IsMARSServiceCode(strCode);
                    foreach (KeyValuePair<string, List<string>> kpCoLocatedForSites in m_dicCoLocatedRMS)
                    {
                        string strCheckSite = kpCoLocatedForSites.Key;
                        // A key site with no entry in m_dicRMSServiceCodes contributes nothing.
                        if (m_dicRMSServiceCodes.ContainsKey(strCheckSite) && m_dicRMSServiceCodes[strCheckSite].Contains(strCode))
                        {
                            // Site has service code that matches this code
                            List<string> lstColocatedSites = kpCoLocatedForSites.Value;
                            foreach (string strColocatedSite in lstColocatedSites)
                            {
                                // Add these service codes to our list
                                if (m_dicRMSServiceCodes.ContainsKey(strColocatedSite))
                                {
                                    // A co-located site missing from m_dicRMSServiceCodes is
                                    // skipped without a log entry.
                                    List<string> lstSiteCodes = m_dicRMSServiceCodes[strColocatedSite];
                                    foreach (string strSiteCode in lstSiteCodes)
                                    {
                                        // Check that the MARS/Civil switch send/receive status is the same
                                        bool blnCheckMARS = IsMARSServiceCode(strSiteCode);
                                        // Only codes on the same side of the MARS/civil split are
                                        // taken, and a code already in the list is not added
                                        // again, so this step adds no duplicates.
                                        if ((blnMARScode == blnCheckMARS) && !m_lstServiceCodes.Contains(strSiteCode))
                                        {
                                            m_lstServiceCodes.Add(strSiteCode);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception ends the search but is only logged; the codes gathered so far are
                // still joined and returned.
                MatrixLog("MakeServiceCodes exception: " + ex.Message);
            }

            // Joins the list with single spaces, e.g. [PUBLIC, EMCOMM] becomes "PUBLIC EMCOMM"; an
            // empty list gives an empty result.
            String strServiceCodes = "";
            foreach (string strCode in m_lstServiceCodes)
            {
                if (strServiceCodes.Length > 0) strServiceCodes += " ";
                strServiceCodes += strCode;
            }

            return strServiceCodes;
        }

        /// <summary>
        /// Retrieve the MPS list from the LAN or CMS and create the MPS.txt file
        /// </summary>
        /// <returns></returns>
        /// <param name="strCallsign"></param>
        public string MakeMPSFile(string strCallsign, string strServiceCodes)
        {
            // Returns an empty string on success and a message otherwise, so callers tell the two
            // apart by emptiness. The steps are fetch, size check, optional debug dump, grouping
            // by callsign, then writing MPS.txt.
            MatrixLog("---  Begin making MPS.txt file.  Get list of all registered MPS.  ---");
            // Get list of all hybrid RMS
            // Add each hybrid RMS to a dictionary.
            // For each callsign not at a hybrid RMS callsign, choose the first hybrid RMS and add it to the dictionary
            List<MessagePickupStationRecord> lstMPS;

            // m_blnUseLocalDatabase picks the source: the local SQL database, or a request through
            // the interop object made with this station's callsign.
            if (m_blnUseLocalDatabase)
            {
                lstMPS = m_objSQLdatabase.GetAllMPS();
            }
            else
            {
                lstMPS = m_objWL2KInterop.GetAllMPS(strCallsign);
            }
            // A null list means the download failed; nothing is written and any existing MPS.txt
            // stays as it was.
            if (lstMPS == null)
            {
                MatrixLog("Unable to download MPS list from a CMS.");
                return "Unable to download MPS list from a CMS";
            }

            // A list shorter than 5000 entries is treated as partial and rejected before any file
            // is touched, so a short download never replaces MPS.txt. This return is not logged.
            if (lstMPS.Count < 5000) return "Received incomplete list of MPS with only " + lstMPS.Count + " entries.";

            MatrixLog("Received list of " + lstMPS.Count + " MPS.  Writing AllMPS.txt file");
            // Write AllMPS.txt file
            if (blnDebugMode)
            {
                // Debug-only dump of the raw list, one "CALL : MPS @ time" line per record; a
                // write failure here is logged and does not stop the build.
                StringBuilder sbAllMPS = new StringBuilder();
                foreach (MessagePickupStationRecord record in lstMPS)
                {
                    sbAllMPS.AppendLine(record.Callsign + " : " + record.MpsCallsign + " @ " + FormatNetTime(record.Timestamp));
                }
                try
                {
                    File.WriteAllText(m_strDataDirectory + "AllMPS.txt", sbAllMPS.ToString());
                }
                catch (Exception exc)
                {
                    MatrixLog("Unable to create " + m_strDataDirectory + "AllMPS.txt : " + exc.Message);
                }
            }

            // Build a dictionary with the callsign as the key with a list of up to 3 valid
            // hybrid RMS as the value
            MatrixLog("Build a dictionary of callsigns and MPS");
            // Sorted by callsign, so MPS.txt comes out in key order; each value holds at most
            // three pickup stations.
            SortedDictionary<string, List<string>> dicMPS = new SortedDictionary<string, List<string>>();
            foreach (MessagePickupStationRecord record in lstMPS)
            {
                // Records are grouped by what BaseCallsign returns, so records mapping to the same
                // value share one entry.
                string strBaseCallsign = BaseCallsign(record.Callsign);
                // Callsigns containing a dot are skipped, and so are hyphenated ones unless
                // IsTacticalAddress accepts them.
                if (strBaseCallsign.Contains('.')) continue;        // Exclude RMS
                if (strBaseCallsign.Contains('-') && !m_objWL2KInterop.IsTacticalAddress(strBaseCallsign)) continue;   // Exclude special event clubs

                string strRMS = record.MpsCallsign;
                // Stations failing CheckMPSvalidRMS are dropped before they count toward the limit
                // of three, so a user keeps up to three valid stations.
                if (!CheckMPSvalidRMS(strRMS)) continue;

                if (dicMPS.ContainsKey(strBaseCallsign))
                {
                    List<string> lstMPS3 = dicMPS[strBaseCallsign];
                    // Stations beyond the third are ignored; which three survive depends on the
                    // order of the downloaded list.
                    if (lstMPS3.Count < 3) lstMPS3.Add(strRMS);
                }
                else
                {
                    List<string> lstMPS3 = new List<string>();
                    lstMPS3.Add(strRMS);
                    dicMPS.Add(strBaseCallsign, lstMPS3);
                }
            }

            MatrixLog("Create the text for the file");
            // Create the text for the file
            StringBuilder sbMPS = new StringBuilder();
            // Each line is the callsign, a colon, then its stations joined by semicolons, e.g.
            // "CALL:RMS1;RMS2".
            foreach (KeyValuePair<string, List<string>> kpMPS in dicMPS)
            {
                string strMPSLine = kpMPS.Key + ":";
                bool blnFirst = true;
                List<string> lstMPS3 = kpMPS.Value;
                foreach (string strRMS in lstMPS3)
                {
                    if (blnFirst)
                    {
                        blnFirst = false;
                    }
                    else
                    {
                        strMPSLine += ";";
                    }
                    strMPSLine += strRMS;
                }
                sbMPS.AppendLine(strMPSLine);
            }

            // Create the MPS.txt file
            MatrixLog("Create the MPS.txt file.");
            String strFilename = m_strDataDirectory + "MPS.txt";
            try
            {
                // The old file is deleted before writing; if the delete or write fails, a message
                // is returned and MPS.txt may be left missing.
                if (File.Exists(strFilename)) File.Delete(strFilename);
                File.WriteAllText(strFilename, sbMPS.ToString());
            }
            catch
            {
                MatrixLog("Unable to create " + strFilename);
                return "Unable to create " + strFilename;
            }

            MatrixLog("--  Finished creating the MPS.txt file.  Returning.");
            return "";
        }

        /// <summary>
        /// A pickup station is valid only when its callsign has no hyphen, it appears in m_dicRMS,
        /// and its mode string there has at least two characters, the first L, H or R and the
        /// second A or M. Example: "HA" passes, "NA" fails on the first letter, "LN" on the second,
        /// and a one-character string fails the length check. GetRMSStatus uses the same test for
        /// its hybrid line.
        /// </summary>
        private bool CheckMPSvalidRMS(string strMPS)
        {
            // Check that the MPS is a valid hybrid
            // No decorator means it's a software hybrid RMS
            if (strMPS.Contains('-')) return false;

            // Check that the MPS is in the Channels.txt file
            if (m_dicRMS.ContainsKey(strMPS))
            {
                string strModes = m_dicRMS[strMPS];
                if (strModes.Length >= 2)
                {
                    char cMotion = strModes[0];
                    char cLocationServices = strModes[1];
                    if ((cMotion == 'L' || cMotion == 'H' || cMotion == 'R') && (cLocationServices == 'A' || cLocationServices == 'M'))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Return a string of key values for the indicated RMS
        /// </summary>
        /// <param name="strRMSCallsign"></param>
        /// <returns></returns>
        public string GetRMSStatus(string strRMSCallsign, string strSiteServiceCodes)
        {
            // The three lists are filled during a matrix build; until one has run, this fixed
            // message is returned instead of a report.
            if ((dicRelayProgramVersions == null) || (lstAllChannels == null) || (lstAllNetParam == null))
            {
                return "You must rebuild the propagation matrix before you can use this feature.";
            }

            string[] strParts;

            StringBuilder sbStatus = new StringBuilder();
            // Header with the station callsign and the current UTC time; three sections separated
            // by blank lines follow.
            sbStatus.AppendLine("--- Status information for " + strRMSCallsign + " at " + FormatStandardDate(DateTime.UtcNow) + " (UTC) ---");
            sbStatus.AppendLine();

            // Report if this RMS is a valid hybrid RMS
            if (CheckMPSvalidRMS(strRMSCallsign))
            {
                sbStatus.AppendLine("Valid hybrid RMS: Yes");
            }
            else sbStatus.AppendLine("Valid hybrid RMS: No");
            sbStatus.AppendLine();

            // Check the version.dat file for this RMS
            sbStatus.AppendLine("-- RMS Relay Version");
            if (dicRelayProgramVersions.ContainsKey(strRMSCallsign))
            {
                // A version entry is a semicolon list: last report, version, options, service
                // code, grid square. An entry with fewer than five fields prints nothing under
                // this heading.
                strParts = dicRelayProgramVersions[strRMSCallsign].Split(';');
                if (strParts.Length >= 5)
                {
                    String strRMSServiceCode = strParts[3];
                    // The entry is shown only when MatchServiceCodes accepts the site codes
                    // against the station's code; otherwise this section stays empty, without the
                    // no-information line.
                    if (MatchServiceCodes(strSiteServiceCodes, strRMSServiceCode))
                    {
                        sbStatus.AppendLine("   " + dicRelayProgramVersions[strRMSCallsign]);
                        strParts = dicRelayProgramVersions[strRMSCallsign].Split(';');
                        sbStatus.AppendLine("     Last report: " + strParts[0]);
                        sbStatus.AppendLine("     Version: " + strParts[1]);
                        sbStatus.AppendLine("     Grid square: " + strParts[4]);
                        sbStatus.AppendLine("     Service code: " + strParts[3]);
                        // Analyze the options setting
                        string strOptions = strParts[2];
                        // The options field is decoded by InterpretRelayOptions, which appends its
                        // own lines to the same builder.
                        InterpretRelayOptions(sbStatus, strOptions);
                    }
                }
            }
            else sbStatus.AppendLine("  No version information for RMS Relay is available.");

            // Check channels.dat for the channel parameters of this RMS
            sbStatus.AppendLine();
            sbStatus.AppendLine("-- Registered channels");
            // Every registered channel of this station is listed; a channel line needs at least
            // seven '|' fields with the callsign first.
            foreach (string strLine in lstAllChannels)
            {
                strParts = strLine.Split('|');
                if ((strParts.Length >= 7) && (strParts[0] == strRMSCallsign))
                {
                    // Field 2 is divided by 1000 and shown with three decimals, e.g. 14105 becomes
                    // 14.105; field 3 goes through ModeToString and field 6 through
                    // ParseNetworkTime.
                    double dblFreq = Convert.ToDouble(strParts[2]);
                    string strFreqMHz = (dblFreq / 1000d).ToString("0.000");
                    string strMode = ModeToString(Convert.ToInt32(strParts[3]));
                    DateTime dtCheckInTime = ParseNetworkTime(strParts[6]);
                    string strLastCheckInTime = FormatStandardDate(dtCheckInTime);
                    // Note: To match with the listener client, these fields must appear in
                    // this exact order and have these exact spacings between fields.
                    sbStatus.AppendLine("   " + strLastCheckInTime + " " + strFreqMHz + " " + strMode + " " +
                        strParts[5] + " " + strParts[1] + " " + strParts[4]);
                }
            }

            // Check Network.dat file for this RMS
            sbStatus.AppendLine();
            sbStatus.AppendLine("-- Network Parameters");
            // Network parameter lines use '^' separators; for this station the second and third
            // fields are printed as a pair.
            foreach (string strLine in lstAllNetParam)
            {
                strParts = strLine.Split('^');
                if ((strParts.Length >= 3) && (strParts[0] == strRMSCallsign))
                {
                    sbStatus.AppendLine("   " + strParts[1] + " " + strParts[2]);
                }
            }
            return sbStatus.ToString();
        }

        /// <summary>
        /// Decodes a relay options string into readable lines. Position 0 must be '*'; a 'C' in
        /// position 1 means closed and nothing more is read. Otherwise at least eight characters
        /// are needed, and positions 1 to 5 each map to one setting, with an unknown letter printed
        /// as is. Example: "*LACAMNNZ" gives radio-only local hub, automatic HF forwarding, forward
        /// to a CMS, automatic CMS forwarding, manual download, no primary/secondary lines, and
        /// LAN/MESH synchronizing Yes.
        /// </summary>
        private void InterpretRelayOptions(StringBuilder sbStatus, string strOptions)
        {
            // Strings under two characters or without the leading '*' add nothing; so do strings
            // of two to seven characters other than the closed case.
            if ((strOptions.Length >= 2) && (strOptions[0] == '*'))
            {
                if (strOptions[1] == 'C')
                {
                    sbStatus.Append("     RMS Relay is not running (closed).");
                }
                else if (strOptions.Length >= 8)
                {
                    sbStatus.Append("     Operating mode: ");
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
                            sbStatus.AppendLine(strOptions[1].ToString());
                            break;
                    }
                    sbStatus.Append("     HF Message Forwarding: ");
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
                            sbStatus.AppendLine(strOptions[2].ToString());
                            break;
                    }
                    sbStatus.Append("     Message forwarding: ");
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
                            sbStatus.AppendLine(strOptions[3].ToString());
                            break;
                    }
                    sbStatus.Append("     Enable forwarding to a CMS: ");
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
                            sbStatus.AppendLine(strOptions[4].ToString());
                            break;
                    }
                    sbStatus.Append("     Download messages from a CMS via radio for local users: ");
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
                            sbStatus.AppendLine(strOptions[5].ToString());
                            break;
                    }
                    // The primary and secondary lines appear only when position 6 is 'P' or
                    // position 7 is 'S', and then both are printed.
                    if ((strOptions[6] == 'P') || (strOptions[7] == 'S'))
                    {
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
                                sbStatus.AppendLine(strOptions[6].ToString());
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
                                sbStatus.AppendLine(strOptions[7].ToString());
                                break;
                        }
                    }
                    sbStatus.Append("     Synchronize LAN/MESH networked RMS: ");
                    // Position 8 is optional; a string of exactly eight characters reports No for
                    // synchronizing.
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
                                sbStatus.AppendLine(strOptions[8].ToString());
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

        /// <summary>
        /// Make or update the PropagationMatrix.dat file for this RMS
        /// </summary>
        /// <param name="strSiteCallsign"></param>
        /// <param name="strServiceCodes"></param>
        /// <param name="strSiteOptions"></param>
        /// <returns></returns>
        public string MakePropagationMatrix(string strSiteCallsign, string strServiceCodes, string strSiteOptions)
        {
            // Counters for each reason a channel or pair is left out; they are only logged at the
            // end. Channel-level counters rise once per sending station and channel,
            // intMinPropagationExclude once per station pair.
            int intExcludeBlockList = 0;
            int intExcludeFrequency = 0;
            int intExcludeServiceCodes = 0;
            int intExcludeProtocol = 0;
            int intPactorRange = 0;
            int intMinPropagationExclude = 0;
            // Dictionary of channels used by other RMS.  The key is CALLSIGN@FREQ@MODE and its value is the channel info
            SortedDictionary<string, ReceivingChannel> dicChannels = new SortedDictionary<string, ReceivingChannel>();
            // dicChannels, keyed CALLSIGN@FREQ@MODE, holds one entry per distinct channel; dicRMS
            // maps each callsign to the grid square used when that station is the sending end of a
            // path.
            SortedDictionary<string, ReceivingRMS> dicRMS = new SortedDictionary<string, ReceivingRMS>();

            NewMatrixLog();
            MatrixLog("");
            MatrixLog("---------------------------------------------------------------------------");
            MatrixLog("----  Begin making the propagation matrix for " + strSiteCallsign+" at "+FormatStandardDate(DateTime.UtcNow)+" UTC  ----");

            // The engine file is checked before anything is loaded, so a missing dvoa.dll fails
            // before the busy flag is set.
            String strFileName = m_strProgramDirectory + "dvoa.dll";
            try
            {
                if (!File.Exists(strFileName))
                {
                    MatrixLog("Error: The dvoa.dll propagation prediction engine is not installed in " + strFileName);
                    return "The dvoa.dll propagation prediction engine is not installed in " + strFileName;
                }
            }
            catch (Exception ex)
            {
                MatrixLog("Exception finding dvoa.dll: " + ex.Message);
                return "The dvoa.dll propagation prediction engine is not installed in " + strFileName;
            }
            
            // Confirm no one else is making a propagation matrix
            if (m_blnMakingPropagationFiles)
            {
                // The build refuses to start while m_blnMakingPropagationFiles is set, since the
                // files it loads below are still being produced.
                MatrixLog("The files needed for the propagation matrix are currently being created");
                return "The files needed for the propagation matrix are currently being created";
            }

            // From here m_blnMakingPropagationMatrix stays true until the method exits; the
            // finally block clears it on every path, including exceptions and early returns.
            m_blnMakingPropagationMatrix = true;
            try
            {
                MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix.ToString());

                // Load the hybrid specific file: NetworkParameters.txt
                MatrixLog("Loading network parameters");
                // Each loader returns an empty string on success; a failure here, or in the
                // version or channel load, aborts the build with the loader's name prefixed to the
                // message.
                string strRetString = LoadNetworkParameters(strSiteCallsign, strSiteOptions, "");
                if (strRetString != "")
                {
                    m_blnMakingPropagationMatrix = false;
                    MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix.ToString());
                    return "[LoadNetworkParameters] " + strRetString;
                }

                // Load ProgramVersions.dat
                MatrixLog("Load ProgramVersions.dat file");
                strRetString = LoadProgramVersions(strSiteCallsign, strSiteOptions, strServiceCodes);
                if (strRetString != "")
                {
                    MatrixLog("Error loading ProgramVersons.dat: " + strRetString);
                    m_blnMakingPropagationMatrix = false;
                    MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix.ToString());
                    return "[LoadProgramVersions] " + strRetString;
                }

                // Load Forwarding file
                MatrixLog("Load RMSForwarding.txt file");
                // A failure to load the forwarding rules is only logged, and the build continues.
                strRetString = LoadRMSForwarding();
                if (strRetString != "")
                {
                    MatrixLog("Error loading RMSForwarding file: " + strRetString);
                    // Do not return -- we can go on with the old programs RMS.exe or RMS_Express.exe
                }

                // Load Channels.txt
                MatrixLog("Load Channels.txt file");
                // LoadChannelList leaves the raw channel lines in m_lstChans, which the next loop
                // consumes and then releases.
                strRetString = LoadChannelList(strSiteCallsign);
                if (strRetString != "")
                {
                    MatrixLog("Error loading AllChannels.dat file: " + strRetString);
                    m_blnMakingPropagationMatrix = false;
                    MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix.ToString());
                    return "[LoadChannelList] " + strRetString;
                }
                MatrixLog("Build a dictionary for channels");
                int intNumberOfUnicodeChannels = 0;
                // Each channel line needs at least seven '|' fields: callsign, grid, frequency,
                // mode, hours, service code, options. Channels whose protocol has no bit in common
                // with intSupportedProtocols are dropped here and never reach the matrix.
                foreach (string strLine2 in m_lstChans)
                {
                    string[] strPieces2 = strLine2.Split('|');
                    if (strPieces2.Length >= 7)
                    {
                        string strCallsign = strPieces2[0];
                        string strGridsquare = strPieces2[1];
                        string strChanFreq = strPieces2[2];
                        int intPactorMode = Convert.ToInt32(strPieces2[3]);
                        int intProtocol = ChannelModeToProtocol(intPactorMode);
                        if ((intProtocol & intSupportedProtocols) == 0) continue;
                        int intCorrectedPactorMode = intPactorMode;
                        string strChannelHours = strPieces2[4];
                        string strChannelServiceCode = strPieces2[5];
                        string strChannelOptions = strPieces2[6];
                        string strKey = strCallsign + "@" + strChanFreq + "@" + intCorrectedPactorMode.ToString();
                        // The first line for a given callsign, frequency and mode wins, and later
                        // duplicates are not stored. Commas are removed from the hours string
                        // before it is kept.
                        if (!dicChannels.ContainsKey(strKey))
                        {
                            ReceivingChannel objRC = new ReceivingChannel();
                            objRC.intPactorMode = intCorrectedPactorMode;
                            objRC.strGridsquare = strGridsquare;
                            objRC.strHours = strChannelHours.Trim().Replace(",", "");
                            objRC.strOptions = strChannelOptions;
                            objRC.strServiceCode = strChannelServiceCode;
                            dicChannels.Add(strKey, objRC);
                            intNumberOfUnicodeChannels++;
                        }
                        // Duplicate or not, each channel's protocol bit is ORed into its
                        // callsign's ForwardingProtocols entry, which later feeds
                        // RMSForwarding.txt. Example: one channel with bit 1 and one with bit 16
                        // leave m_ProtocolChannels at 17.
                        if (m_dicForwardingProtocols.ContainsKey(strCallsign))
                        {
                            m_dicForwardingProtocols[strCallsign].m_ProtocolChannels |= intProtocol;
                        }
                        else
                        {
                            ForwardingProtocols objFP = new ForwardingProtocols();
                            objFP.m_ProtocolChannels = intProtocol;
                            m_dicForwardingProtocols.Add(strCallsign, objFP);
                        }
                    }
                }
                // The raw lines are released once the dictionary is built.
                m_lstChans = null;

                // Build a list of all receiving RMS using this package
                MatrixLog("Create a dictionary of RMS");
                int intProtocols;
                // Each callsign gets one ReceivingRMS whose grid square comes from its first
                // channel in key order.
                foreach (string key in dicChannels.Keys)
                {
                    string[] strParts = key.Split('@');
                    string strCallsign = strParts[0];
                    string strGridsquare = dicChannels[key].strGridsquare;
                    if (!dicRMS.ContainsKey(strCallsign))
                    {
                        ReceivingRMS objRMS = new ReceivingRMS();
                        objRMS.strGridsquare = strGridsquare;
                        dicRMS.Add(strCallsign, objRMS);
                    }
                }

                // Load the propagation prediction estimator
                pDll = LoadLibrary(m_strProgramDirectory + "dvoa.dll");
                // pDll is a field shared with the finally block, which frees the library on every
                // exit; a zero handle means the load failed.
                if (pDll == IntPtr.Zero)
                {
                    MatrixLog("Unable to load dvoa.dll from " + m_strProgramDirectory);
                    return "Unable to load dvoa.dll from " + m_strProgramDirectory;
                }
                // The Predict export is bound to the PredictFunction delegate, valid only while
                // pDll stays loaded; since the library is freed before this method returns, the
                // delegate must not be called afterwards.
                pAddressOfFunctionToCall = GetProcAddress(pDll, "Predict");
                if (pAddressOfFunctionToCall == IntPtr.Zero)
                {
                    MatrixLog("Unable to find Predict export in dvoa.dll");
                    FreeLibrary(pDll);
                    pDll = IntPtr.Zero;
                    return "Unable to find Predict export in dvoa.dll";
                }
                PredictFunction = (Predict)Marshal.GetDelegateForFunctionPointer(pAddressOfFunctionToCall, typeof(Predict));

                // Get current sunspot number estimation
                m_dblSunSpotNumber = m_objWL2KInterop.GetSSN(m_dblSFI, m_dblSFIproportion);

                // Find RMS to CMS
                // These RMS are not in the decision process, but they need to be in the propagation matrix for
                // the local GUI to hold one, so that it can direct a peer connection through Winlink.
                MatrixLog("Call MakeRMStoCMS");
                // MakeRMStoCMS adds station-to-CMS entries; its errors are logged but do not stop
                // the build.
                string strMakeRMStoCMSresults = MakeRMStoCMS(strSiteCallsign, strServiceCodes);
                if (strMakeRMStoCMSresults != "")
                {
                    MatrixLog("MakeRMStoCMS error: " + strMakeRMStoCMSresults);
                }

                // Start computing the matrix
                MatrixLog("Start computing propagation estimates between RMS");

                // sbMatrix collects finished lines; sbLine holds the line for the current sending
                // and receiving pair. Format: SENDER/RECEIVER!options!quality;reliability:level,
                // then for each channel @FREQ#level= followed by 24 hourly quality;reliability
                // pairs joined by '|'.
                StringBuilder sbMatrix = new StringBuilder();
                StringBuilder sbLine = new StringBuilder();
                string strRecCallsign;
                double dblFreq;
                string strFreq;
                string strRecGridsquare;
                string strKeyOfLastRecRMS = "";
                bool blnMaybe2Forcing = false;
                PropOverride[] aPropOverride = null;
                int intPathQuality;
                int intPathReliability;
                PropOverride poOverride;
                String strMaybeQuality;
                int intMinimumProtocolsForChannel;
                int intFwdChannelMode;
                PathQualityClass minPathQuality;
                // Outer loop: each station in turn is the sending end of a path, using its grid
                // square and its protocol and Pactor limits.
                foreach (string keyRec in dicRMS.Keys)
                {
                    // Get the RMS's allowable protcols and pactor forwarding rates
                    intProtocols = GetRMSProtocols(keyRec);
                    int intRecMinPactor = GetRMSMinPactorFwdLevel(keyRec);
                    int intRecMaxPactor = GetRMSMaxPactorFwdLevel(keyRec);

                    ReceivingRMS recX = dicRMS[keyRec];
                    string strTransGridsquare = recX.strGridsquare;

                    string strKeyForRecRMS = keyRec;
                    blnMaybe2Forcing = false;
                    string strKeyOfLastReceivingRMS = "";
                    // The inner loop walks every channel of every other station. Lines are grouped
                    // on the assumption that a callsign's channels arrive one after another in key
                    // order, and a line is closed when the receiving callsign changes.
                    foreach (string strKeyToFwdRMS in dicChannels.Keys)     // dicChannels key = CALLSIGN@FREQ@MODE
                    {
                        ReceivingChannel chanY = dicChannels[strKeyToFwdRMS];
                        string[] strPartRec = strKeyToFwdRMS.Split('@');
                        strRecCallsign = strPartRec[0];
                        // A station never gets a path to itself.
                        if (strKeyForRecRMS == strRecCallsign) continue;
                        if (strKeyOfLastReceivingRMS != strRecCallsign)
                        {
                            MatrixLog("   " + strKeyForRecRMS + " --> " + strRecCallsign);
                            strKeyOfLastReceivingRMS = strRecCallsign;
                        }
                        strFreq = strPartRec[1];
                        // The frequency is divided by 1000 for the engine and for comparison with
                        // overrides, e.g. 14105 gives 14.105.
                        dblFreq = ConvertStringToDouble(strFreq) / 1000d;
                        string strDblFreq = dblFreq.ToString("0.000");

                        // Blocking is checked both ways: if either station refuses the other, the
                        // channel is dropped.
                        if (!RMScanConnect(keyRec, strRecCallsign))
                        {
                            MatrixLog("     --  " + keyRec + " Blocks " + strRecCallsign);
                            intExcludeBlockList++;
                            continue;
                        }
                        if (!RMScanConnect(strRecCallsign, keyRec))
                        {
                            MatrixLog("     --  " + strRecCallsign + " Blocks " + keyRec);
                            intExcludeBlockList++;
                            continue;
                        }

                        int intFwdChanMode = chanY.intPactorMode;
                        // The frequency test uses the channel mode's signal width and must pass
                        // the restrictions of both stations.
                        double dblMode_Signal_Width = GetModeSignalWidth(intFwdChanMode);
                        string strRMSblockReason = RMSFrequencyOK(keyRec, strFreq, dblMode_Signal_Width);
                        if (strRMSblockReason != "")
                        {
                            MatrixLog("     --  Blocked frequency " + strDblFreq + " due to frequency restrictions by " + keyRec + "  (" + strRMSblockReason + ")");
                            intExcludeFrequency++;
                            continue;
                        }
                        strRMSblockReason = RMSFrequencyOK(strRecCallsign, strFreq, dblMode_Signal_Width);
                        if (strRMSblockReason != "")
                        {
                            MatrixLog("     --  Blocked frequency " + strDblFreq + " due to frequency restrictions by " + strRecCallsign + "  (" + strRMSblockReason + ")");
                            intExcludeFrequency++;
                            continue;
                        }

                        intFwdChannelMode = chanY.intPactorMode;
                        int intFwdChannelMinPactor = GetMinPactorLevel(intFwdChannelMode);
                        int intFwdChannelMaxPactor = GetMaxPactorLevel(intFwdChannelMode);

                        strRecGridsquare = chanY.strGridsquare;
                        string strSchedule = chanY.strHours;
                        string strRecOptions = chanY.strOptions;
                        string strRecServiceCodes = chanY.strServiceCode;

                        dblFreq = ConvertStringToDouble(strFreq) / 1000d;
                        strDblFreq = dblFreq.ToString("0.000");
                        // The sender's service codes must match the channel's codes according to
                        // RMSServiceCodeMatch.
                        if (!RMSServiceCodeMatch(keyRec, strRecServiceCodes))
                        {
                            MatrixLog("     --  " + keyRec + " service codes (" + GetRMSServiceCodes(keyRec) + ") do not match " + strRecCallsign + "-" + strDblFreq + " (" + strRecServiceCodes + ")");
                            intExcludeServiceCodes++;
                            continue;
                        }

                        // Check that the RMS protocol does not allow this Channel's protocol
                        int intChannelProtocol = ChannelModeToProtocol(intFwdChannelMode);
                        // The sender's allowed protocol bits must overlap the channel's protocol
                        // bit, or the channel is skipped.
                        if ((intProtocols & intChannelProtocol) == 0)
                        {
                            intExcludeProtocol++;   // Propagation estimation is not computed for a circuit between these RMS
                            MatrixLog("     --  " + keyRec + " allowed Relay protocol(s) " + ProtocolFlagsToNames(intProtocols) + " does not match channel protocol " + strRecCallsign
                                + "-" + strDblFreq + " " + ProtocolFlagsToNames(intChannelProtocol));
                            continue;
                        }

                        // Check Pactor frequency/modes
                        if (0 != (intChannelProtocol & 1))
                        {
                            // Channels with protocol bit 1 also need compatible Pactor levels at
                            // both ends on this frequency, per MatchPactorLevels.
                            if (!MatchPactorLevels(keyRec, strRecCallsign, dblFreq, intFwdChannelMode))
                            {
                                intPactorRange++;
                                continue;
                            }
                        }

                        // The pair's minimum quality and reliability go into the line header and
                        // set the threshold for keeping the line.
                        minPathQuality = MinAllowablePathQuality(keyRec, strRecCallsign);    // Set a lower limit to the path quality to qualify

                        strMaybeQuality = minPathQuality.m_intMinPathQuality.ToString() + ";" + minPathQuality.m_intMinPathReliability.ToString();
                        // If this is a Pactor mode, compute the latest pactor rate based on frequency and forwarder send and receive rates
                        if (0 != (intChannelProtocol & 1))
                        {
                            // The level is the lower of the two ends' usable levels at this
                            // frequency, each capped by its maximum. Example: the sender's maximum
                            // is 4 but 3 at this frequency, and the channel allows 4 and 4 here,
                            // giving 3. Non-Pactor channels get 9.
                            int intUserPactor = Math.Min(intRecMaxPactor, FreqPactorMode(keyRec, dblFreq));
                            int intFwdPactor = Math.Min(intFwdChannelMaxPactor, FreqPactorMode(strRecCallsign, dblFreq));
                            intMinimumProtocolsForChannel = Math.Min(intUserPactor, intFwdPactor);
                        }
                        else intMinimumProtocolsForChannel = 9;

                        // When we change to a new transmit RMS, reset the overrides
                        if (strRecCallsign != strKeyOfLastRecRMS)
                        {
                            // On a change of receiving station, the previous pair's line is
                            // written only if at least one hour on one of its channels passed the
                            // threshold; otherwise it is counted as excluded. The new header takes
                            // the options, minimum quality and level of the first channel that got
                            // this far.
                            if (strKeyOfLastRecRMS != "")
                            {
                                if (blnMaybe2Forcing && sbLine.Length > 0)
                                {
                                    sbMatrix.AppendLine(sbLine.ToString());
                                }
                                else
                                {
                                    MatrixLog("     --  " + strKeyForRecRMS + " no viable channels to get to " + strKeyOfLastRecRMS);
                                    intMinPropagationExclude++;
                                }
                            }
                            sbLine.Length = 0;
                            sbLine.Append(keyRec + "/" + strRecCallsign + "!" + strRecOptions + "!" + strMaybeQuality + ":" + intMinimumProtocolsForChannel.ToString());
                            strKeyOfLastRecRMS = strRecCallsign;
                            blnMaybe2Forcing = false;
                            // Overrides are looked up under SENDER/RECEIVER and apply to every
                            // channel of this pair.
                            if (m_dicPropOverride.ContainsKey(keyRec + "/" + strRecCallsign))
                            {
                                aPropOverride = m_dicPropOverride[keyRec + "/" + strRecCallsign];
                            }
                            else aPropOverride = null;
                        }

                        // Now get hourly propagation estimates
                        string[] strHourResult = ComputeHourlyPropagation(strTransGridsquare, strRecGridsquare, dblFreq, strSchedule, out strRetString);
                        // A prediction failure ends the whole build at once: the DLL is freed, no
                        // files are written and the earlier PropagationMatrix.dat stays in place.
                        if (strRetString != "")
                        {
                            m_blnMakingPropagationMatrix = false;
                            MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix.ToString());
                            // Unload dvoa.dll
                            if (pDll != IntPtr.Zero)
                            {
                                FreeLibrary(pDll);
                                pDll = IntPtr.Zero;
                            }
                            return "[ComputeHourlyPropagation] " + strRetString;
                        }

                        // Channel segment prefix; the 24 hourly values follow it.
                        sbLine.Append("@" + strFreq + "#" + intMinimumProtocolsForChannel.ToString() + "=");

                        // With overrides, each hour's entry in the 24-element array decides:
                        // "Block" forces 0;0, "Auto" keeps the prediction, and any other text is a
                        // frequency that must equal this channel's three-decimal form. On a match
                        // the override quality replaces the prediction and reliability is derived
                        // from it; on a mismatch the hour becomes 0;0, so only the named channel
                        // is usable that hour.
                        if (aPropOverride != null)
                        {
                            for (int intHr = 0; intHr < 24; intHr++)
                            {
                                poOverride = aPropOverride[intHr];
                                string strPropResult = strHourResult[intHr];

                                if (poOverride.strFrequency == "Block")
                                {
                                    strPropResult = "0;0";   // Force 0 estimate = Block
                                }
                                else if (poOverride.strFrequency != "Auto")
                                {
                                    if (strDblFreq == poOverride.strFrequency)
                                    {
                                        intPathQuality = poOverride.intPathQuality;
                                        intPathReliability = EstimatePathReliabilityFromQuality(intPathQuality);
                                        strPropResult = intPathQuality.ToString() + ";" + intPathReliability.ToString();
                                    }
                                    else
                                    {
                                        strPropResult = "0;0";  // Estimated at forwarding timeblock as 0 and Override = Auto, so keep it at 0
                                    }
                                }
                                string[] strParts2 = strPropResult.Split(';');
                                int intReturnPathQuality = Convert.ToInt32(strParts2[0]);
                                // An hour keeps the pair's line when its quality is at least the
                                // minimum less 5 and also at least m_intMinAutoPathQuality.
                                // Example: minimum 50 and auto minimum 30, so 45 qualifies and 44
                                // does not.
                                if (intReturnPathQuality >= (minPathQuality.m_intMinPathQuality - 5) && (intReturnPathQuality >= m_intMinAutoPathQuality)) blnMaybe2Forcing = true;
                                if (intHr > 0) sbLine.Append("|");
                                sbLine.Append(strPropResult);
                            }
                        }
                        else
                        {
                            // Without overrides the 24 predicted values are copied unchanged, with
                            // the same keep test applied.
                            for (int intHr = 0; intHr < 24; intHr++)
                            {
                                string strPropResult = strHourResult[intHr];
                                string[] strParts2 = strPropResult.Split(';');
                                int intReturnPathQuality = Convert.ToInt32(strParts2[0]);
                                if (intReturnPathQuality >= (minPathQuality.m_intMinPathQuality - 5) && (intReturnPathQuality >= m_intMinAutoPathQuality)) blnMaybe2Forcing = true;
                                if (intHr > 0) sbLine.Append("|");
                                sbLine.Append(strPropResult);
                            }
                        }
                        // Next receiving RMS
                    }

                    // Finished forcing to transmit RMS
                    if (strKeyOfLastRecRMS != "")
                    {
                        // After the last channel, the pending line for the final receiving station
                        // is written by the same rule, then the per-sender state is reset.
                        if (blnMaybe2Forcing && sbLine.Length > 0)
                        {
                            sbMatrix.AppendLine(sbLine.ToString());
                        }
                        else
                        {
                            MatrixLog("     --  " + keyRec + " no viable channels to get to " + strKeyOfLastRecRMS);
                            intMinPropagationExclude++;
                        }
                    }
                    sbLine.Length = 0;
                    blnMaybe2Forcing = false;
                    strKeyOfLastRecRMS = "";
                    // Next transmitting RMS
                }

                // Exclusion totals are logged for diagnosis only.
                MatrixLog("Exclude due to blocking = " + intExcludeBlockList.ToString());
                MatrixLog("Exclude due to frequency = " + intExcludeFrequency.ToString());
                MatrixLog("Exclude due to service codes = " + intExcludeServiceCodes.ToString());
                MatrixLog("Exclude due to protocol mismatch = " + intExcludeProtocol.ToString());
                MatrixLog("Exclude due to Pactor levels = " + intPactorRange.ToString());
                MatrixLog("Exclude due to minimum propagation = " + intMinPropagationExclude.ToString());
                MatrixLog("Write the propagation matrix to a file");

                // The DLL is freed as soon as predicting is done; the finally block repeats this
                // only if the handle is still set.
                if (pDll != IntPtr.Zero)
                {
                    FreeLibrary(pDll);
                    pDll = IntPtr.Zero;
                }

                // The old matrix file is deleted before writing; on failure the method returns and
                // RMSForwarding.txt is not written.
                string strMatrixPath = m_strDataDirectory + "PropagationMatrix.dat";
                try
                {
                    if (File.Exists(strMatrixPath)) File.Delete(strMatrixPath);
                    File.WriteAllText(strMatrixPath, sbMatrix.ToString());
                }
                catch
                {
                    m_blnMakingPropagationMatrix = false;
                    MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix.ToString());
                    MatrixLog("Unable to create " + strMatrixPath);
                    return "Unable to create " + strMatrixPath;
                }

                //Write RMSForwarding.txt
                StringBuilder sbForwarding = new StringBuilder();
                // Each forwarding line is CALL|specified|channel letters|allowed
                // letters|registered, where P stands for protocol bit 1 and V for bit 16. Example:
                // channel bits 17 and allowed bits 1 give "PV" and then "P".
                foreach (KeyValuePair<string, ForwardingProtocols> kpFP in m_dicForwardingProtocols)
                {
                    ForwardingProtocols objFP = kpFP.Value;
                    sbForwarding.Append(kpFP.Key + "|" + objFP.m_AllowedProtocolsSpecified.ToString() + "|");
                    if ((objFP.m_ProtocolChannels & 1) != 0) sbForwarding.Append("P");
                    if (0 != (objFP.m_ProtocolChannels & 16))
                    {
                        sbForwarding.Append("V");
                    }
                    sbForwarding.Append("|");
                    if ((objFP.m_ProtocolsAllowed & 1) != 0) sbForwarding.Append("P");
                    if (0 != (objFP.m_ProtocolsAllowed & 16))
                    {
                        sbForwarding.Append("V");
                    }
                    sbForwarding.Append("|" + objFP.m_VaraRegistered.ToString());
                    sbForwarding.AppendLine();
                }
                string strForwardingFilePath = m_strDataDirectory + "RMSForwarding.txt";
                try
                {
                    if (File.Exists(strForwardingFilePath)) File.Delete(strForwardingFilePath);
                    File.WriteAllText(strForwardingFilePath, sbForwarding.ToString());
                }
                catch
                {

                    m_blnMakingPropagationMatrix = false;
                    MatrixLog("Set MakingPropagationMatrix = Writing forwarding propagation file");
                    MatrixLog("Unable to create " + strForwardingFilePath);
                    return "Unable to create " + strForwardingFilePath;
                }

                MatrixLog("----  Finished making the propagation matrix  ----");

                // The busy flag is cleared before the new matrix is reloaded; a reload failure is
                // still returned as an error, though both files are already written.
                m_blnMakingPropagationMatrix = false;
                MatrixLog("Set MakingPropagationMatrix = " + m_blnMakingPropagationMatrix.ToString());

                MatrixLog("Load the propagation matrix that was just created");
                strRetString = LoadPropagationMatrix(strSiteCallsign, strServiceCodes, strSiteOptions);
                if (strRetString != "")
                {
                    MatrixLog("Error loading propagation matrix: " + strRetString);
                    return "[LoadPropagationMatrix] " + strRetString;
                }

                MatrixLog("Returning from MakePropagationMatrix");
                return "";
            }
            catch (Exception ex)
            {
                // Exceptions are logged and returned as a message rather than thrown, so callers
                // see failures only through the returned string.
                MatrixLog("Exception in MakePropagationMatrix: " + ex.Message);
                return "[MakePropagationMatrix] " + ex.Message;
            }
            finally
            {
                // Runs on every exit, including the early returns above, so the library is freed
                // and the busy flag cleared.
                if (pDll != IntPtr.Zero)
                {
                    FreeLibrary(pDll);
                    pDll = IntPtr.Zero;
                }
                m_blnMakingPropagationMatrix = false;
            }
        }
    }
}
