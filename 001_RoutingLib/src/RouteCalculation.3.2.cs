using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using WinlinkInterop;
using WinlinkServiceClasses;
using XMLlib;

namespace RoutingLib
{
    /// <summary>
    /// This class contains all the major routines related to computing routes through the Winlink
    /// radio message forwarding network.  Instances of this class contain all of the registered
    /// network parameters.
    /// </summary>
    public partial class RouteCalculation
    {
        string PackNetNetworkParameters(string strSiteCallsign, string strServiceCodes,
            XMLclass objXML, string strNetworkParamHash, string strProgramVerHash)
        {
            // Construct a list of all of the paramter values
            string strLine, strRMScallsign, strChannelVer, strServiceCodesRMS;
            string[] strFields;
            double dblChannelVerAge;
            DateTime timeStamp;
            List<ParamRecord> lstParameters;
            if (m_blnUseLocalDatabase) lstParameters = m_objSQLdatabase.GetAllNetworkParameters();
            else lstParameters = m_objWL2KInterop.GetAllNetworkParameters();
            if (lstParameters == null) return "Unable to download global network parameters";
            Dictionary<string, string> dicRMSsvcCodes = MatchRMSServiceCodes(lstParameters, strServiceCodes);

            // Construct a list for the active RMS callsigns
            StringBuilder sbNetPara, sbProgram;
            sbNetPara = new StringBuilder();
            sbProgram = new StringBuilder();
            int intNumRelayVer = 0;
            foreach (ParamRecord prc in lstParameters)
            {
                if (!dicRMSsvcCodes.ContainsKey(prc.Callsign)) continue;
                strLine = prc.Callsign + "$" + prc.Param + "$" + prc.Value.Replace('|', ';');
                if (prc.Param == "RMSRelayVersion")
                {
                    timeStamp = prc.Timestamp;
                    strRMScallsign = prc.Callsign;
                    strFields = prc.Value.Split('|');
                    if (strFields.Count() < 3) continue;
                    strChannelVer = strFields[1];
                    strServiceCodesRMS = strFields[2];
                    dblChannelVerAge = DateTime.UtcNow.Subtract(timeStamp).TotalDays;
                    // If the version report for this RMS has not expired, add it to the list.
                    if (dblChannelVerAge >= intRMSExpirationDays) continue;
                    if (strServiceCodesRMS.Length < 2) continue;
                    if (strRMScallsign.Contains('-')) continue;
                    if (strServiceCodesRMS[0] != '*') continue;
                    if (strServiceCodesRMS[1] == 'C') continue;
                    sbProgram.AppendLine(strLine);
                    intNumRelayVer++;
                    continue;
                }

                if (prc.Param.EndsWith("Usage"))	// Ignore the usage statistics for MARS and other users.
                    continue;
                sbNetPara.AppendLine(strLine);
            }

            // See if the network parameters have been updated.
            var strNetHash = GenerateHash(sbNetPara.ToString());
            if (strNetHash != strNetworkParamHash)
            {
                // Pack the network parameters structured data file
                objXML.BeginBlock("registered_parameters", "", "");
                foreach (ParamRecord prc in lstParameters)
                {
                    if (!dicRMSsvcCodes.ContainsKey(prc.Callsign)) continue;
                    if (prc.Param == "RMSRelayVersion") continue;
                    if (prc.Param.EndsWith("Usage")) continue;  // Usage parameter are used internally only.
                    strLine = prc.Callsign + "$" + prc.Param + "$" + prc.Value.Replace('|', ';');
                    objXML.AddElement("param", strLine);
                }
                objXML.EndBlock();
            }
            strNetHash = GenerateHash(sbProgram.ToString());
            if (strNetHash != strProgramVerHash)
            {
                // Pack the RMS relay program version numbers.
                objXML.BeginBlock("program_versions", "", "");
                foreach (ParamRecord prc in lstParameters)
                {
                    if (!dicRMSsvcCodes.ContainsKey(prc.Callsign)) continue;
                    if (prc.Param != "RMSRelayVersion") continue;
                    strFields = prc.Value.Split('|');
                    if (strFields.Count() < 3) continue;
                    strServiceCodesRMS = strFields[2];
                    if (DateTime.UtcNow.Subtract(prc.Timestamp).TotalDays >= intRMSExpirationDays) continue;
                    if (strServiceCodesRMS.Length < 2) continue;
                    if (prc.Callsign.Contains('-')) continue;
                    if (strServiceCodesRMS[0] != '*') continue;
                    if (strServiceCodesRMS[1] == 'C') continue;
                    strLine = prc.Callsign + "$" + prc.Param + "$" + prc.Value.Replace('|', ';');
                    objXML.AddElement("param", strLine);
                }
                objXML.EndBlock();
            }
            return "";
        }

        Dictionary<string, string> MatchRMSServiceCodes(List<ParamRecord> lstParameters, string strServiceCodes)
        {
            // Make a list of the client service codes so we can search it easily.
            var arySvrSvcCodes = strServiceCodes.Split(' ');

            // Make a dictionary of RMS gateways that serve this client.
            var dicRMSsvcCodes = new Dictionary<string, string>();
            // Always add the GLOBAL RMS
            dicRMSsvcCodes.Add("GLOBAL", "*C");

            foreach (var prmrcd in lstParameters)
            {
                if (prmrcd.Param == "RMSRelayVersion")
                {
                    string[] strField = prmrcd.Value.Split('|');
                    if (strField.Length >= 4)
                    {
                        var aryRMSSvcCodes = strField[3].Split(' ');    // Get the list of service codes for this RMS.
                        bool blnMatch = false;
                        foreach (var s in aryRMSSvcCodes)
                        {
                            // Do we serve this service code?
                            if (arySvrSvcCodes.Contains(s))
                            {
                                // We serve this service code, add this RMS to the list.
                                blnMatch = true;
                                break;
                            }
                        }
                        if (blnMatch)
                        {
                            if (!dicRMSsvcCodes.ContainsKey(prmrcd.Callsign))
                                dicRMSsvcCodes.Add(prmrcd.Callsign, strField[2]);
                        }
                    }
                }
            }

            return dicRMSsvcCodes;
        }

        string PackNetChannels(XMLclass objXML, string strCallsign, string strServiceCodes, string strChannelHash)
        {
            // Construct a list of all of the gateway channels
            var lstChannels = GetAllChannels(strServiceCodes);
            if (lstChannels == null) return "Unable to download list of RMS channels";

            var sbChannels = new StringBuilder();
            foreach (string s in lstChannels)
            {
                sbChannels.AppendLine(s);
            }

            // See if the channel list has been updated since the client last updated.
            var strChannelList = GenerateHash(sbChannels.ToString());
            if (strChannelList == strChannelHash) return "";

            // Pack the channel list structured data file
            objXML.BeginBlock("rms_channels", "", "");
            foreach (string s in lstChannels)
            {
                objXML.AddElement("chan", s);
            }
            objXML.EndBlock();

            return "";
        }

        string PackNetMPS(XMLclass objXML, string strCallsign, string strServiceCodes, string strMPSHash)
        {
            // Get the list of MPS
            List<MessagePickupStationRecord> lstMPS;
            if (m_blnUseLocalDatabase) lstMPS = m_objSQLdatabase.GetAllMPS();
            else lstMPS = m_objWL2KInterop.GetAllMPS(strCallsign);
            if (lstMPS == null) return "Unable to access a CMS";

            // Build the list of routable MPS.
            string strCS, strMS, strLine;
            var sdMPSdb = new SortedDictionary<string, List<string>>();
            foreach (var mpsrcd in lstMPS)
            {
                strCS = mpsrcd.Callsign;
                strMS = mpsrcd.MpsCallsign;
                if (!CheckMPSvalidRMS(strMS)) continue;
                if (sdMPSdb.ContainsKey(strCS))
                {
                    sdMPSdb[strCS].Add(strMS);
                }
                else
                {
                    var lst = new List<string>();
                    lst.Add(strMS);
                    sdMPSdb.Add(strCS, lst);
                }
            }   // Done scanning the list of MPS checking for a valid RMS MPS.

            // Build one line of MPS for each callsign
            var sbMPS = new StringBuilder();
            var lstLines = new List<string>();
            bool blnFirst;
            foreach (var kvp in sdMPSdb)
            {
                strLine = kvp.Key + ":";
                blnFirst = true;
                var lstMPS2 = kvp.Value;
                foreach (var s in lstMPS2)
                {
                    if (blnFirst) blnFirst = false;
                    else strLine += ";";
                    strLine += s;
                }
                lstLines.Add(strLine);
                sbMPS.AppendLine(strLine);
            }

            // See if the MPS database has been updated since it was last downloaded by the client.
            var strMPSlist = GenerateHash(sbMPS.ToString());
            if (strMPSlist == strMPSHash) return "";

            // Pack the MPS structured data file
            objXML.BeginBlock("registered_mps", "", "");
            foreach (string s in lstLines)
            {
                objXML.AddElement("mps", s);
            }
            objXML.EndBlock();
            return "";
        }

        /// <summary>
        /// This method runs through the gateway channels that WL2K server reports on, and
        /// edits then into a format suitable for the email client.  This does not change
        /// the list stored on the server.
        /// </summary>
        /// <returns>A list of records reporting on the gateway configuration. These records
        /// list the callsign, grid square, operating channel and mode, hours of operation,
        /// and service code for each gateway.</returns>
        public List<string> GetAllChannels(string strServiceCodes, string strModes = "")
        {
            // Download the list of channels
            List<GatewayChannelReportRecord> lstChannelRetrieval;
            if (m_blnUseLocalDatabase)
            {
                // If we are using the SQL database, then open it.
                lstChannelRetrieval = m_objSQLdatabase.GatewayChannelReportHF(strServiceCodes, strModes);
            }
            else
            {
                // Use the Winlink server interfact to download the information.
                lstChannelRetrieval = m_objWL2KInterop.GatewayChannelReportHF(strServiceCodes, strModes);
            }
            if (lstChannelRetrieval == null) return null;

            // Collect the dictionary of channels by callsign, and write the "AllChannels.dat" file
            lstAllChannels = new List<string>();
            StringBuilder sbAllChannels = new StringBuilder();
            foreach (var rcrd in lstChannelRetrieval)
            {
                if (IsPactorMode(rcrd.Mode) || IsVaraMode(rcrd.Mode))
                {
                    sbAllChannels.AppendLine(rcrd.Callsign + "|" + rcrd.Gridsquare + "|"
                        + rcrd.Frequency.ToString() + "|" + rcrd.Mode.ToString() + "|"
                        + rcrd.Hours.Replace("24/7", "00-23") + "|" + rcrd.ServiceCode + "|"
                        + FormatNetTime(DateTime.UtcNow));

                    lstAllChannels.Add(rcrd.Callsign + "|" + rcrd.Gridsquare + "|"
                        + rcrd.Frequency.ToString() + "|" + rcrd.Mode.ToString() + "|"
                        + rcrd.Hours.Replace("24/7", "00-23") + "|" + rcrd.ServiceCode + "|"
                        + FormatNetTime(DateTime.UtcNow));
                }
            }

            // Save the channels in a file for use later
            try
            {
                File.WriteAllText(m_strDataDirectory + "AllChannels.dat", sbAllChannels.ToString());
            }
            catch { }

            // Build and write out the file that will be sent to the end user
            string gw, gg;
            List<string> lstAllAccessible = new List<string>();
            foreach (var rcrd in lstChannelRetrieval)
            {
                gw = rcrd.Callsign;
                gg = BaseCallsign(gw);		// Strip off any SSID

                // Concatenate it all together with delimiters.
                lstAllAccessible.Add(rcrd.Callsign + "|" + rcrd.Gridsquare + "|" + rcrd.Frequency.ToString().Replace(',', '.')
                    + "|" + rcrd.Mode + "|" + rcrd.Hours.Replace("24/7", "00-23") + "|" + rcrd.ServiceCode);
            }
            return lstAllAccessible;
        }

        public List<clsChannel> GetChannelRMS(string strSiteCallsign, string strServiceCodes)
        {
            clsChannel objChannel;

            // Get the list of channels available
            List<GatewayChannelReportRecord> lstChannelRecords;
            List<clsChannel> lstChannels = null;
            if (m_blnUseLocalDatabase) lstChannelRecords = m_objSQLdatabase.GatewayChannelReportHF(strServiceCodes, "");
            else lstChannelRecords = m_objWL2KInterop.GatewayChannelReportHF(strServiceCodes, "");
            if (lstChannelRecords == null) return null;

            lstChannels = new List<clsChannel>();
            foreach (var rcrd in lstChannelRecords)
            {
                if (IsPactorMode(rcrd.Mode) || IsVaraMode(rcrd.Mode))
                {
                    objChannel = new clsChannel();
                    objChannel.m_strCallsign = rcrd.Callsign;
                    objChannel.m_strBaseCallsign = BaseCallsign(rcrd.Callsign);
                    objChannel.m_strServiceCode = rcrd.ServiceCode;
                    objChannel.m_intMode = rcrd.Mode;
                    lstChannels.Add(objChannel);
                }
            }
            return lstChannels;
        }
        public List<GatewayChannelReportRecord> GatewayChannelReportHF(string strServiceCodes, string strModes="")
        {
            if (strModes == "") strModes = Enumerations.strModesHF;
            return GatewayChannelReport(Enumerations.intFrequencyMinHF, Enumerations.intFrequencyMaxHF, 
                strServiceCodes, strModes);
        }

        public List<GatewayChannelReportRecord> GatewayChannelReport(int intFrequencyMinimum, int intFrequencyMaximum,
            string strRequestServiceCodes, string strModes)
        {
            // If the "AllChannels.dat" file is not present, then copy the default file.
            string strFilepath = m_strDataDirectory + "AllChannels.dat";
            if (!File.Exists(strFilepath))
            {
                try
                {
                    File.Copy(m_strDataDirectory + "Channels.txt", strFilepath);
                }
                catch
                {
                    return null;
                }
            }

            // Prepare to select the channels by applicable service code
            var rqServiceCodes = strRequestServiceCodes.Split(' ');

            // Read in the cached list of RMS channels
            string strFileContent;
            try
            {
                strFileContent = File.ReadAllText(strFilepath);
            }
            catch
            {
                return null;
            }

            // Separate the file into separate lines
            var rdrLines = new StringReader(strFileContent);

            // Split the lines apart so that we have the fields
            List<GatewayChannelReportRecord> lstGtwyRprt = new List<GatewayChannelReportRecord>();
            string[] aryFields;
            while (true)
            {
                string strLine = rdrLines.ReadLine();
                if (strLine == null) break;
                if (strLine == "") continue;
                if (strLine[0] == '!') continue;     // Strip out the comment directive lines.
                if (strLine[0] == '\'') continue;     // Strip out the comment directive lines.
                aryFields = strLine.Split('|');
                if (aryFields.Count() < 6) continue;

                // If the server did not provide a service code we will include all service codes.
                if (strRequestServiceCodes.Trim().Length != 0)
                {
                    // Check that the service code is one that we want.
                    if (!rqServiceCodes.Contains(aryFields[5])) continue;
                }

                // Store it in the appropriate structure
                string gw = aryFields[0];		// RMS callsign 
                string gg = aryFields[1];	    // Grid square
                string fq = aryFields[2];       // Channel operating frequency (in Hz)
                string md = aryFields[3];       // Operating mode (80=P-SS, 6B=P-1, etc.)
                string hr = aryFields[4];       // Hours of operation. e.g.  00-23
                string sc = aryFields[5];        // Service Code e.g. MARS

                // Add it to the main config dictionary
                var grcd = new GatewayChannelReportRecord();
                grcd.Callsign = gw;
                grcd.Frequency = Convert.ToInt32(fq);
                grcd.Gridsquare = gg;
                grcd.Mode = Convert.ToInt32(md);
                grcd.Hours = hr;
                grcd.ServiceCode = sc;
                lstGtwyRprt.Add(grcd);
            }   // All done reading lines from the channel file.

            // The calling function needs to make modifications to this list, so please do not
            // modify the list here.
            return lstGtwyRprt;
        }

        public string GetChannelUpdateFile(string strRequestCallsign, string strRequestServiceCodes)
        {
            // If the "AllChannels.dat" file is not present, then copy the default file.
            string strFilepath = m_strDataDirectory + "AllChannels.dat";
            if (!File.Exists(strFilepath))
            {
                try
                {
                    File.Copy(m_strDataDirectory + "Channels.txt", strFilepath);
                }
                catch
                {
                    return null;
                }
            }

            // Prepare to select the channels by applicable service code
            var rqServiceCodes = strRequestServiceCodes.Split(' ');

            // Read in the cached list of RMS channels
            string strFileContent;
            try
            {
                strFileContent = File.ReadAllText(strFilepath);
            }
            catch
            {
                return null;
            }

            // Separate the file into separate lines
            var rdrLines = new StringReader(strFileContent);

            // Split the lines apart so that we have the fields
            StringBuilder sbOut = new StringBuilder();
            string[] aryFields;
            while (true)
            {
                string strLine = rdrLines.ReadLine();
                if (strLine == null) break;
                if (strLine == "") continue;
                if (strLine[0] == '!') continue;     // Strip out the comment directive lines.
                if (strLine[0] == '\'') continue;     // Strip out the comment directive lines.
                aryFields = strLine.Split('|');
                if (aryFields.Count() < 6) continue;

                // If the server did not provide a service code we will include all service codes.
                if (strRequestServiceCodes.Trim().Length != 0)
                {
                    // Check that the service code is one that we want.
                    if (!rqServiceCodes.Contains(aryFields[5])) continue;
                }
                sbOut.AppendLine(strLine);
            }   // All done reading lines from the channel file.

            // Save the channels in a file for use later
            string strOutFile = m_strDataDirectory + "HF Selected Channels.dat";
            try
            {
                File.WriteAllText(strOutFile, sbOut.ToString());
            }
            catch { return null; }

            return strOutFile;
        }

        string PackPasswordHashcodes(string strSiteCallsign, string strSiteChallenge, string strServiceCodes,
            XMLclass objXML, string strDateTime, string strPasswordHashcodesHash)
        {
            string strLine;
            string strUpdate = "";

            // Get the list of user passwords from the Winlink API server.
            var lstPair = m_objWL2KInterop.DownloadPasswords(strSiteCallsign, strSiteChallenge, false,
                false,"");
            if (lstPair == null) return "";   // If something goes wrong, just return.

            // Break the collection of user callsign and passwords into sections so that only
            // the sections whose hashcodes changed are sent.
            int intNumHashSecitons = strPasswordHashcodesHash.Split(';').Count();
            int intSection;
            var aryTemp = new string[intNumHashSecitons];
            var aryHashUpdate = new bool[intNumHashSecitons];
            for (intSection = 0; intSection < intNumHashSecitons; intSection++)
            {
                aryTemp[intSection] = "";
            }

            // Divide the user callsigns and passwords into hash code sections that are the same
            // as the hash codes the client has.
            foreach (var pswd in lstPair)
            {
                intSection = CallsignChecksum(pswd.strCallsign, intNumHashSecitons);
                strLine = pswd.strCallsign + ":" + pswd.strPasswordHash + ":" + pswd.strChallenge;
                aryTemp[intSection] += strLine + ";";
            }

            // Search for the sections that were updated.
            var aryHash = strPasswordHashcodesHash.Split(';');
            int intUpdates = 0;
            if (intNumHashSecitons <= 1)
            {
                for (intSection = 0; intSection < intNumHashSecitons; intSection++)
                {
                    aryHashUpdate[intSection] = true;
                }
                intUpdates = intNumHashSecitons;
            }
            else
            {
                string strServerHash;
                for (intSection = 0; intSection < intNumHashSecitons; intSection++)
                {
                    if (aryTemp[intSection] == "") strServerHash = "0";
                    else strServerHash = GenerateHash(aryTemp[intSection]);
                    if (strServerHash != aryHash[intSection])
                    {
                        aryHashUpdate[intSection] = true;
                        strUpdate += "1";
                        intUpdates++;
                    }
                    else
                    {
                        aryHashUpdate[intSection] = false;
                        strUpdate += "0";
                    }
                }
            }

            // If there are no updates, just return.
            if (intUpdates == 0) return "";

            // Pack the password list structured data file.  First add the challenge.
            objXML.BeginBlock("user_pw_param", "", "");
            objXML.AddElement("challenge", strSiteChallenge);
            objXML.AddElement("updated_sections", strUpdate);
            objXML.EndBlock();

            // Next add the hashcodes
            objXML.BeginBlock("user_pw_hashcodes", "", "");
            foreach (var pswd in lstPair)
            {
                intSection = CallsignChecksum(pswd.strCallsign, intNumHashSecitons);
                if (aryHashUpdate[intSection])
                {
                    strLine = pswd.strCallsign + ":" + pswd.strPasswordHash + ":" + pswd.strChallenge;
                    objXML.AddElement("pw", strLine);
                }
            }
            objXML.EndBlock();

            return "";
        }

        string PackGroupAddresses(string strSiteCallsign, XMLclass objXML, string strDateTime,
            string strGroupAddressHash)
        {
            // Get the group address list from the Winlink API server.
            var lstGroups = m_objWL2KInterop.DownloadGroupAddresses();
            if (lstGroups == null || lstGroups.Count == 0) return "";

            // Build the group address list client hash code reference
            var sbGroupAddressList = new StringBuilder();
            foreach (var grprcd in lstGroups)
            {
                sbGroupAddressList.AppendLine(grprcd.GroupCallsign + "\t" + grprcd.Address);
            }

            // See if the group address list has been updated since the client read it.
            var strGroupHash = GenerateHash(sbGroupAddressList.ToString());
            if (strGroupHash == strGroupAddressHash) return "";

            // Pack the group address list structured data file
            objXML.BeginBlock("group_address_list", "", "");
            foreach (var addr in lstGroups)
            {
                var strLine = addr.GroupCallsign + "\t" + addr.Address;
                var strEncode = EncryptString(strLine, strDateTime);
                objXML.AddElement("ga", strEncode);
            }
            objXML.EndBlock();
            return "";
        }

        /// <summary>
        /// This method downloads the group address list from the Winlink API server, and
        /// restructures it so that the email client can use it.
        /// </summary>
        /// <param name="strSiteCallsign">This is the callsign of the user station.</param>
        /// <returns>The key is the group callsign, and the value is a string with one
        /// or more addresses separated by semicolons, then followed by a tab, then
        /// a "Contains" subject filter, a tab, and the entered-by callsign.</returns>
        public SortedDictionary<string, string> DownloadGroupAddresses(string strSiteCallsign)
        {
            // Get the group address list from the Winlink API server.
            List<GroupAddressRecord> lstGroups;
            if (m_blnUseLocalDatabase)
            {
                lstGroups = m_objSQLdatabase.GetGroupAddresses();
            }
            else
            {
                lstGroups = m_objWL2KInterop.DownloadGroupAddresses();
                if (lstGroups == null || lstGroups.Count == 0) return null;
            }

            // Break the group address list to lists of addresses.
            var sdGroupList = new SortedDictionary<string, GroupAddressClass>();
            string grptmp, adrtmp;
            GroupAddressClass rcrdtmp;
            foreach (var rcrd in lstGroups)
            {
                grptmp = rcrd.GroupCallsign.Trim().ToUpper();
                if (sdGroupList.ContainsKey(grptmp))
                {
                    rcrdtmp = sdGroupList[grptmp];
                }
                else
                {
                    rcrdtmp = new GroupAddressClass();
                    rcrdtmp.m_strCallsign = grptmp;
                    rcrdtmp.m_strSubjectFilter = rcrd.SubjectContains.Trim().ToUpper();
                    rcrdtmp.m_strEnteredBy = rcrd.EnteredBy.Trim().ToUpper();
                    sdGroupList.Add(grptmp, rcrdtmp);
                }
                adrtmp = rcrd.Address.Trim().ToUpper();
                if(!rcrdtmp.m_lstAddress.Contains(adrtmp))
                    rcrdtmp.m_lstAddress.Add(adrtmp);
            }

            // Fold the separate lines of addresses back together, with delimiters.
            var sdOut = new SortedDictionary<string, string>();
            string strTemp;
            string strTemp2;
            foreach (var kvp in sdGroupList)
            {
                grptmp = kvp.Key;
                rcrdtmp = kvp.Value;
                strTemp = "";
                foreach(var addr in rcrdtmp.m_lstAddress)
                {
                    if (strTemp != "") strTemp += ";";
                    strTemp += addr;
                }
                strTemp2 = strTemp + "\t" + rcrdtmp.m_strSubjectFilter + "\t" + rcrdtmp.m_strEnteredBy;
                if (!sdOut.ContainsKey(grptmp))
                    sdOut.Add(grptmp, strTemp2);
            }

            return sdOut;
        }

        /// <summary>
        /// This method computes a checksum number corresponding to the group address or
        /// user callsign.  This same calculation is performed on the Winlink server for
        /// each record in the group address list and the user password list.  When the
        /// email client downloads the list, it can check for changes by calculating the
        /// checksum number for each group address and user callsign, then checking the
        /// the checksum number against that of the server to see if anything has changed.
        /// </summary>
        /// <param name="strCallsign">The group address or user callsign for which a checksum
        /// should be calculated</param>
        /// <param name="intNumHashSections">The number of hash results</param>
        /// <returns>The checksum number</returns>
        public int CallsignChecksum(string strCallsign, int intNumHashSections)
        {
            // This calculates a weighted sum of the characters in the callsign.
            int intSum = 0;
            int intEnd = strCallsign.Length;
            for (int intIdx = 0; intIdx < intEnd; intIdx++)
            {
                intSum = intSum + ((int)strCallsign[intIdx]) * (intIdx % 3 + 1);
            }

            // Add in a portion of the carry.
            intSum = intSum + intSum / 400;

            // Returns the remainder after dividing intSum by HashSections.
            // This controls how many groups of group addresses and user
            // callsigns will be serialized and transmitted to the client.
            // Breaking the list up into sections helps in debugging, but
            // it also helps when transmitting the updates to the client.
            return intSum % intNumHashSections;
        }

        public bool MakingPropagationMatrix()
        {
            return m_blnMakingPropagationMatrix;
        }

        public bool MakingPropagationFiles()
        {
            return m_blnMakingPropagationFiles;
        }

        public bool HavePropagationMatrix()
        {
            if (m_blnMakingPropagationMatrix) return false;
            try
            {
                if (File.Exists(m_strDataDirectory + "PropagationMatrix.dat")) return true;
            }
            catch { }
            return false;
        }

        public bool HavePropagationFiles()
        {
            if (m_blnMakingPropagationFiles) return false;
            try
            {
                if (!File.Exists(m_strDataDirectory + "NetworkParameters.dat")) return false;
                if (!File.Exists(m_strDataDirectory + "ProgramVersions.dat")) return false;
                if (!File.Exists(m_strDataDirectory + "Channels.txt")) return false;
                if (!File.Exists(m_strDataDirectory + "AllChannels.dat")) return false;
                if (!File.Exists(m_strDataDirectory + "MPS.txt")) return false;
            }
            catch { return false; }
            return true;
        }

        public string DownloadPropagationInformation(string strSiteCallsign, string strSiteOptions,
            string strSiteServiceCodes)
        {
            MatrixLog("Download propagation information for " + strSiteCallsign + " at "
                + FormatStandardDate(DateTime.UtcNow) + "UTC");
            if (m_blnUseLocalDatabase) MatrixLog("Load propagation information from the local database.");
            else MatrixLog("Download propagation information from " + m_objWL2KInterop.GetApiServer() + " server.");

            if (m_blnMakingPropagationFiles)
            {
                MatrixLog("Propagation files cannot be downloaded, because the files are currently being created");
                return "Propagation files cannot be downloaded, because the files are currently being created";
            }

            // Load the network Advertised Parameters
            MatrixLog("Make network parameters file");
            string strError = MakeNetworkParametersFile(strSiteCallsign, false);
            if (strError != "")
            {
                MatrixLog("Error making network parameters file: " + strError);
                return strError;
            }

            MatrixLog("Load network parameters");
            strError = LoadNetworkParameters(strSiteCallsign, strSiteOptions,"");
            if (strError != "")
            {
                MatrixLog("Error loading network parameters: " + strError);
                return strError;
            }

            // Load the program version numbers
            MatrixLog("Load program versions file");
            LoadProgramVersions(strSiteCallsign, strSiteOptions, strSiteServiceCodes);

            // Download the list of channels
            MatrixLog("Make the Channels.txt file");
            strError = MakeChannelsFile(strSiteCallsign, strSiteServiceCodes);
            if (strError != "")
            {
                MatrixLog("Error making Channels.txt file: " + strError);
                return strError;
            }

            // Get the Message Pickup Stations (MPS)
            MatrixLog("Make the MPS.txt file");
            strError = MakeMPSFile(strSiteCallsign, strSiteServiceCodes);
            if (strError != "")
            {
                MatrixLog("Error making the MPS.txt file: " + strError);
            }

            MatrixLog("Successfully finished downloading propagation information");
            return "";
        }

        string MakeChannelsFile(string strCallsign, string strSiteServiceCodes)
        {
            // Determine the service codes to be associated with my site.
            // An RMS might have several service codes.
            string strServiceCodes = MakeServiceCodes(strCallsign, strSiteServiceCodes);

            // Construct a list of all of the gateway channels
            List<string> lstChannels = GetAllChannels(strServiceCodes, Enumerations.strModesHybrid);
            if (lstChannels == null) return "Unable to download list of RMS channels";

            // Write the channel list to a file.
            StringBuilder sbChannels = new StringBuilder();
            foreach (string s in lstChannels)
            {
                sbChannels.AppendLine(s);
            }
            string strFilepath = m_strDataDirectory + "Channels.txt";
            try
            {
                if (File.Exists(strFilepath)) File.Delete(strFilepath);
                File.WriteAllText(strFilepath, sbChannels.ToString());
            }
            catch
            {
                MatrixLog("Unable to create " + strFilepath);
                return "Unable to create " + strFilepath;
            }
            return "";
        }

        string MakeServiceCodes(string strCallsign, string strSiteServiceCodes)
        {
            // Determine the service codes to be associated with my site.
            // An RMS might have several service codes.
            var aryServiceCodes = strSiteServiceCodes.Split(' ');
            if(aryServiceCodes.Count() == 0) return "";

            // Copy the server service codes into the list
            m_lstServiceCodes = new List<string>();
            foreach (var svcode in aryServiceCodes)
            {
                m_lstServiceCodes.Add(svcode.Trim().ToUpper());
            }

            try
            {
                // Find any co-located RMS and extend the service code lists.
                foreach (var svrcode in aryServiceCodes)
                {
                    // Determine whether the search is for MARS or non-MARS service codes.
                    bool blnSearchMARS = IsMARSServiceCode(svrcode);

                    // Scan the list of co-located RMSes
                    foreach (var cclocated in m_dicCoLocatedRMS)
                    {
                        var rmsname = cclocated.Key;

                        // Does any of the service codes this RMS supports match the given
                        // service code?
                        if (m_dicRMSServiceCodes.ContainsKey(rmsname)
                            && m_dicRMSServiceCodes[rmsname].Contains(svrcode))
                        {
                            // If it matches a service code, then check all of the co-located
                            // RMSes for new service codes.
                            foreach (var colrms in cclocated.Value)
                            {
                                if (m_dicRMSServiceCodes.ContainsKey(colrms))
                                {
                                    // Add the service code if it IS NOT already in the user
                                    // specified list and it matches the requested MARS or 
                                    // NON-MARS list.
                                    foreach (var checkSvcCode in m_dicRMSServiceCodes[colrms])
                                    {
                                        // Check if it is a MARS service code.
                                        bool blnMARScode = IsMARSServiceCode(checkSvcCode);

                                        // Make sure that the associative RMS is in the right service
                                        // category.
                                        if (blnSearchMARS != blnMARScode) continue;

                                        // We don't want to add the service code to the list if it
                                        // is already there.
                                        if (m_lstServiceCodes.Contains(checkSvcCode)) continue;

                                        // Add it to the list.
                                        m_lstServiceCodes.Add(checkSvcCode);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception excp)
            {
                MatrixLog("MakeServiceCodes exception: " + excp.Message);
            }

            // Return the whole list as a string.
            string strRet = "";
            foreach (var svcCode in m_lstServiceCodes)
            {
                if (strRet.Length > 0) strRet += " ";
                strRet += svcCode;
            }
            return strRet;
        }

        /// <summary>
        /// This method downloads the list of MPS from a CMS server or the local database and
        /// writes the MPS.txt file, listing up to three valid RMS pickup stations for each
        /// callsign.
        /// </summary>
        public string MakeMPSFile(string strCallsign, string strServiceCodes)
        {
            MatrixLog("---  Begin making MPS.txt file.  Get list of all registered MPS.  ---");

            // Get the list of MPS
            List<MessagePickupStationRecord> lstMPS;
            if (m_blnUseLocalDatabase) lstMPS = m_objSQLdatabase.GetAllMPS();
            else lstMPS = m_objWL2KInterop.GetAllMPS(strCallsign);
            if (lstMPS == null)
            {
                MatrixLog("Unable to download MPS list from a CMS.");
                return "Unable to download MPS list from a CMS";
            }
            if (lstMPS.Count < 5000)
            {
                return "Received incomplete list of MPS with only " + lstMPS.Count + " entries.";
            }
            MatrixLog("Received list of " + lstMPS.Count + " MPS.  Writing AllMPS.txt file");

            // In debug mode, write the complete list of MPS to a file.
            if (blnDebugMode)
            {
                StringBuilder sbTemp = new StringBuilder();
                foreach (var mps in lstMPS)
                {
                    sbTemp.AppendLine(mps.Callsign + " : " + mps.MpsCallsign + " @ "
                        + FormatNetTime(mps.Timestamp));
                }
                try
                {
                    File.WriteAllText(m_strDataDirectory + "AllMPS.txt", sbTemp.ToString());
                }
                catch (Exception excp)
                {
                    MatrixLog("Unable to create " + m_strDataDirectory + "AllMPS.txt : " + excp.Message);
                }
            }

            // Create a dictionary of callsigns and MPS.
            MatrixLog("Build a dictionary of callsigns and MPS");
            string strCallsignBase, strMPS;
            var sdMessagePickupStations = new SortedDictionary<string, List<string>>();
            foreach (var rcrd in lstMPS)
            {
                // Strip off the SSID of the callsign
                strCallsignBase = BaseCallsign(rcrd.Callsign);
                if (strCallsignBase.Contains('.')) continue;

                // Skip over MPS from SSIDs of a regular stations
                if (strCallsignBase.Contains('-') && !m_objWL2KInterop.IsTacticalAddress(strCallsignBase)) continue;

                // Add the MPS to the accumulator
                strMPS = rcrd.MpsCallsign;

                // Check that the MPS station is registered, and it is an RMS
                if (!CheckMPSvalidRMS(strMPS)) continue;

                // Create a new entry or add this to an existing entry
                if (sdMessagePickupStations.ContainsKey(strCallsignBase))
                {
                    // Make sure we don't already have three backup stations
                    var lst = sdMessagePickupStations[strCallsignBase];
                    if (lst.Count < 3) lst.Add(strMPS);
                }
                else
                {
                    var lst = new List<string>();
                    lst.Add(strMPS);
                    sdMessagePickupStations.Add(strCallsignBase, lst);
                }
            }   // Done creating the list of MPS for each callsign.

            // Construct the dictionary of MPS suitable for direct inclusion in the file
            MatrixLog("Create the text for the file");
            var sbTemp2 = new StringBuilder();
            foreach (var rcrd in sdMessagePickupStations)
            {
                strCallsignBase = rcrd.Key + ":";
                bool blnFirst = true;
                var lstMPS2 = rcrd.Value;
                foreach (var s in lstMPS2)
                {
                    if (blnFirst) blnFirst = false;
                    else strCallsignBase += ";";
                    strCallsignBase += s;
                }
                sbTemp2.AppendLine(strCallsignBase);
            }

            // Save the MPS in a file for use later
            MatrixLog("Create the MPS.txt file.");
            string strFilepath = m_strDataDirectory + "MPS.txt";
            try
            {
                if (File.Exists(strFilepath)) File.Delete(strFilepath);
                File.WriteAllText(strFilepath, sbTemp2.ToString());
            }
            catch
            {
                MatrixLog("Unable to create " + strFilepath);
                return "Unable to create " + strFilepath;
            }
            MatrixLog("--  Finished creating the MPS.txt file.  Returning.");
            return "";
        }

        bool CheckMPSvalidRMS(string strMPS)
        {
            if (strMPS.Contains('-')) return false;
            if (m_dicRMS.ContainsKey(strMPS))
            {
                var strService = m_dicRMS[strMPS];
                if (strService.Length >= 2)
                {
                    if (strService[0] == 'L' || strService[0] == 'H' || strService[0] == 'R')
                    {
                        if (strService[1] == 'A' || strService[1] == 'M')
                        {
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        public string GetRMSStatus(string strRMSCallsign, string strSiteServiceCodes)
        {
            if (dicRelayProgramVersions == null 
                || lstAllChannels == null
                || lstAllNetParam == null)
            {
                return "You must rebuild the propagation matrix before you can use this feature.";
            }

            string[] aryFields;
            var sbTemp = new StringBuilder();
            sbTemp.AppendLine("--- Status information for " + strRMSCallsign + " at "
                + FormatStandardDate(DateTime.UtcNow) + " (UTC) ---");
            sbTemp.AppendLine();

            // Report whether the RMS is a valid hybrid RMS.
            if (CheckMPSvalidRMS(strRMSCallsign)) sbTemp.AppendLine("Valid hybrid RMS: Yes");
            else sbTemp.AppendLine("Valid hybrid RMS: No");
            sbTemp.AppendLine();


            // Report on the RMS Relay version status.
            sbTemp.AppendLine("-- RMS Relay Version");
            if (dicRelayProgramVersions.ContainsKey(strRMSCallsign))
            {
                aryFields = dicRelayProgramVersions[strRMSCallsign].Split(';');
                if (aryFields.Length >= 5)
                {
                    string strTemp = aryFields[3];
                    if (MatchServiceCodes(strSiteServiceCodes, strTemp))
                    {
                        sbTemp.AppendLine("   " + dicRelayProgramVersions[strRMSCallsign]);
                        aryFields = dicRelayProgramVersions[strRMSCallsign].Split(';');
                        sbTemp.AppendLine("     Last report: " + aryFields[0]);
                        sbTemp.AppendLine("     Version: " + aryFields[1]);
                        sbTemp.AppendLine("     Grid square: " + aryFields[4]);
                        sbTemp.AppendLine("     Service code: " + aryFields[3]);

                        // Print out a translation of the RMS.
                        string strOption = aryFields[2];
                        InterpretRelayOptions(sbTemp, strOption);
                    }
                }
            }
            else
            {
                sbTemp.AppendLine("  No version information for RMS Relay is available.");
            }
            sbTemp.AppendLine();


            // Report on the stations to which this RMS has listed available channels.
            sbTemp.AppendLine("-- Registered channels");
            DateTime dtmTemp;
            string strFreq, strMode, strTime;
            double dblFreq;
            int intTemp;
            foreach (string s in lstAllChannels)
            {
                aryFields = s.Split('|');
                if (aryFields.Length < 7) continue;
                if (aryFields[0] != strRMSCallsign) continue;
                dblFreq = Convert.ToDouble(aryFields[2]);
                strFreq = (dblFreq / 1000).ToString("0.000");
                intTemp = Convert.ToInt32(aryFields[3]);
                strMode = ModeToString(intTemp);
                dtmTemp = ParseNetworkTime(aryFields[6]);
                strTime = FormatStandardDate(dtmTemp);
                sbTemp.AppendLine("   " + strTime + " " + strFreq + " " + strMode + " "
                    + aryFields[5] + " " + aryFields[1] + " " + aryFields[4]);
            }   // Done reporting on avialble channels.
            sbTemp.AppendLine();

            sbTemp.AppendLine("-- Network Parameters");
            foreach (string s in lstAllNetParam)
            {
                aryFields = s.Split('^');
                if (aryFields.Length < 3) continue;
                if (aryFields[0] != strRMSCallsign) continue;
                sbTemp.AppendLine("   " + aryFields[1] + " " + aryFields[2]);
            }   // Done reporting on network parameters.

            // Return the accumulated log entries in a string.
            return sbTemp.ToString();
        }
    }   // End of the RouteCalculation class
}   // End of the RoutingLib namespace
