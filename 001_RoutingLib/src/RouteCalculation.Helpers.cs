/*
 * Turns server XML into data files under m_strDataDirectory, loads the MPS tables from those
 * files, and answers lookups against them. The Unpack methods write NetworkParameters.dat,
 * ProgramVersions.dat and MPS.txt and raise caller flags. LoadMPS then reads MPS.txt and
 * MPSsupplemental.txt into m_dicMPS and m_dicSupplementalMPS, filtering against m_dicRMS and
 * m_dicRMSServiceCodes, so those must be filled first. GetMPS, GetMPSList, AddSupplementalMPS and
 * WriteSupplementalMPS all share the two tables under m_MPSlock. The remaining helpers convert
 * grid squares, numbers and times, map integer mode codes to labels, masks and levels, check call
 * signs, hash, encrypt and log.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Text;
using System.Linq;
using System.IO;
using System.Runtime.Remoting.Metadata.W3cXsd2001;

namespace RoutingLib
{
    public partial class RouteCalculation
    {
        /// <summary>
        /// Gathers the values of the children of "registered_parameters" and writes them, one per
        /// line, to NetworkParameters.dat. It returns "" on success or when the element is absent,
        /// and an error message otherwise. blnBuildPropagationMatrix is only ever set to true here,
        /// never cleared, so a caller can pass the same flag through several Unpack calls and see
        /// whether any of them changed data.
        /// </summary>
        private string UnpackNetNetworkParameters(XMLlib.XMLelement objHead, 
            ref bool blnBuildPropagationMatrix, ref bool blnUpdatedNetParameters)
        {
            try
            {
                // Cleared first so that every early return or failure reports no update.
                blnUpdatedNetParameters = false;

                XMLlib.XMLelement xTemp = objHead.Find("registered_parameters");

                if (xTemp == null)
                    return "";

                StringBuilder sb = new StringBuilder();

                foreach (XMLlib.XMLelement x in xTemp.Elements())
                {
                    string strTemp = x.ValueOf();

                    // Values are '$'-separated fields. A value whose second field is
                    // "RMSRelayVersion" is left out here; UnpackProgramVersions keeps exactly
                    // those. A value with no '$' has one field and is always kept.
                    string[] strValues = strTemp.Split('$');

                    if(strValues.Length < 2 || strValues[1] != "RMSRelayVersion")
                        sb.AppendLine(strTemp);
                }

                string strFile = m_strDataDirectory + "NetworkParameters.dat";

                try
                {
                    // The old file is deleted before writing. If the delete succeeds but the write
                    // throws, the old contents are gone, the flags stay false, and the message
                    // names the file.
                    if (File.Exists(strFile))
                        File.Delete(strFile);

                    File.WriteAllText(strFile, sb.ToString());

                    // Both flags are raised only after the file was written without an exception.
                    blnBuildPropagationMatrix = true;
                    blnUpdatedNetParameters = true;
                }
                catch
                {
                    return "Unable to create " + strFile;
                }

                return "";
            }
            catch (Exception ex)
            {
                return "Exception in UnpackNetNetworkParameters: " + ex.Message;
            }
        }

        /// <summary>
        /// Mirrors UnpackNetNetworkParameters, but reads the "program_versions" element and keeps
        /// only the values whose second '$' field is "RMSRelayVersion". It writes them to
        /// ProgramVersions.dat with the same flag and error conventions.
        /// </summary>
        private string UnpackProgramVersions(XMLlib.XMLelement objHead,
            ref bool blnBuildPropagationMatrix, ref bool blnUpdatedProgramVersions)
        {
            try
            {
                blnUpdatedProgramVersions = false;

                XMLlib.XMLelement xTemp = objHead.Find("program_versions");

                if (xTemp == null)
                    return "";

                StringBuilder sb = new StringBuilder();

                foreach (XMLlib.XMLelement x in xTemp.Elements())
                {
                    string strTemp = x.ValueOf();

                    string[] strValues = strTemp.Split('$');

                    // Exact, case-sensitive test on the second field. For example
                    // "X$RMSRelayVersion$..." is kept, while "X$rmsrelayversion" and "X" are
                    // dropped.
                    if (strValues.Length >= 2 && strValues[1] == "RMSRelayVersion")
                        sb.AppendLine(strTemp);
                }

                string strFile = m_strDataDirectory + "ProgramVersions.dat";

                try
                {
                    if (File.Exists(strFile))
                        File.Delete(strFile);

                    File.WriteAllText(strFile, sb.ToString());

                    blnBuildPropagationMatrix = true;
                    blnUpdatedProgramVersions = true;
                }
                catch
                {
                    return "Unable to create " + strFile;
                }

                return "";
            }
            catch (Exception ex)
            {
                return "Exception in UnpackProgramVersions: " + ex.Message;
            }
        }

        /// <summary>
        /// Copies every child value of "registered_mps" unfiltered into MPS.txt, the file LoadMPS
        /// later parses. Unlike the other Unpack methods, it does not touch the propagation-matrix
        /// flag.
        /// </summary>
        private string UnpackNetMPS(XMLlib.XMLelement objHead, ref bool blnUpdatedMPS)
        {
            try
            {
                blnUpdatedMPS = false;

                XMLlib.XMLelement xTemp = objHead.Find("registered_mps");

                if (xTemp == null)
                    return "";

                StringBuilder sb = new StringBuilder();

                foreach (XMLlib.XMLelement x in xTemp.Elements())
                    sb.AppendLine(x.ValueOf());

                string strFile = m_strDataDirectory + "MPS.txt";

                try
                {
                    if (File.Exists(strFile))
                        File.Delete(strFile);

                    File.WriteAllText(strFile, sb.ToString());

                    blnUpdatedMPS = true;
                }
                catch
                {
                    return "Unable to create " + strFile;
                }

                return "";
            }
            catch (Exception ex)
            {
                return "Exception in UnpackNetMPS: " + ex.Message;
            }
        }

        /// <summary>
        /// Hashes a file in the data directory, optionally writing the rebuilt text to
        /// strOutputFile as well. strOutputFile is used as given and is not joined to
        /// m_strDataDirectory. A missing file, any read or write failure, or any exception all
        /// yield "", so an empty result cannot tell the cases apart.
        /// </summary>
        public string GetDataHash(string strFileName, string strOutputFile = "")
        {
            try
            {
                string[] strLines;
                string strFile = m_strDataDirectory + strFileName;

                try
                {
                    if (!File.Exists(strFile))
                        return "";

                    strLines = File.ReadAllLines(strFile);
                }
                catch
                {
                    return "";
                }

                StringBuilder sb = new StringBuilder();

                // Rejoining with AppendLine rewrites every line ending as Environment.NewLine and
                // adds one after the last line. The hash therefore depends on the line text, not
                // on the file's original line-ending style.
                foreach (string strLine in strLines)
                    sb.AppendLine(strLine);

                // The default "" skips the copy. The copy holds the same normalized text that is
                // hashed.
                if (strOutputFile != "")
                {
                    try
                    {
                        if (File.Exists(strOutputFile))
                            File.Delete(strOutputFile);

                        File.WriteAllText(strOutputFile, sb.ToString());
                    }
                    catch
                    {
                        return "";
                    }
                }

                return GenerateHash(sb.ToString());
            }
            catch (Exception)
            {
                return "";
            }
        }

        public SortedDictionary<string, WinlinkInterop.Enumerations.clsSysop> GetSysops()
        {
            return null;
        }

        public SortedDictionary<string, WinlinkInterop.Enumerations.clsSysop> GetSysopsLocal()
        {
            return null;
        }

        /// <summary>
        /// Maps a mode code to its display label. Codes 17 and 31 both give "P4,P3,P2,P1". Codes
        /// 21, 22 and 53 have labels here but get mask 0 and level 0 from the other mode helpers.
        /// </summary>
        public string ModeToString(int intMode)
        {
            string strMode = "?";

            switch (intMode)
            {
                case 11:
                    strMode = "P1";
                    break;
                case 12:
                    strMode = "P2,P1";
                    break;
                case 13:
                    strMode = "P3,P2,P1";
                    break;
                case 31:
                    strMode = "P4,P3,P2,P1";
                    break;
                case 14:
                    strMode = "P2";
                    break;
                case 15:
                    strMode = "P3,P2";
                    break;
                case 16:
                    strMode = "P3";
                    break;
                case 17:
                    strMode = "P4,P3,P2,P1";
                    break;
                case 18:
                    strMode = "P4,P3,P2";
                    break;
                case 19:
                    strMode = "P4,P3";
                    break;
                case 20:
                    strMode = "P4";
                    break;
                case 21:
                    strMode = "W500";
                    break;
                case 22:
                    strMode = "W1600";
                    break;
                case 50:
                    strMode = "V2300";
                    break;
                case 53:
                    strMode = "V500";
                    break;
                case 54:
                    strMode = "V2750";
                    break;
                default:
                    // Any code not listed, including 0 and negatives, yields "-----", so the
                    // initial "?" is never returned.
                    strMode = "-----";
                    break;
            }

            return strMode;
        }

        private double ConvertStringToDouble(string s)
        {
            double dblDistance = 0;

            s = s.Replace(".", m_strDecimalSeparator);
            s = s.Replace(",", m_strDecimalSeparator);

            try
            {
                dblDistance = Convert.ToDouble(s);
            }
            catch
            {
                dblDistance = 0;
            }

            return dblDistance;
        }

        /// <summary>
        /// Formats with the current culture and then turns ',' into '.', so an F format always
        /// shows a dot. With a format that adds group separators, those commas would become dots
        /// too.
        /// </summary>
        private string ConvertDoubleToString(double d, string f)
        {

            string strTemp = d.ToString(f);
            strTemp = strTemp.Replace(',', '.');

            return strTemp;
        }

        /// <summary>
        /// Fixed-point text with a dot separator, right-aligned to intTotalWidth. For example,
        /// FormatDouble(7, 4, 0, true) gives "7" and then "7.", padded to "  7.". A result wider
        /// than intTotalWidth is not cut.
        /// </summary>
        private string FormatDouble(double dblValue, int intTotalWidth, int intDecPlaces, bool blnForceDecimal = false)
        {
            string strTemp = dblValue.ToString("F" + intDecPlaces.ToString()).Replace(',', '.');

            if ((intDecPlaces == 0) && blnForceDecimal)
                strTemp += ".";

            return strTemp.PadLeft(intTotalWidth);
        }

        /// <summary>
        /// Converts a 4- or 6-character grid square to the centre of that square as formatted text.
        /// It returns false, with zero coordinates, for invalid input or any exception. By default
        /// the output carries N/S and E/W suffixes. blnNegativeValues gives signed numbers without
        /// suffixes, and blnFixedLen pads to widths 6 and 7.
        /// </summary>
        private bool GridSquareToDecimalDegrees(string strGridSquare, out string strLatitude, out string strLongitude,
                bool blnFixedLen = false, bool blnNegativeValues = false)
        {
            // Validation sees the untrimmed text, so padding changes the length and fails the
            // 4-or-6 rule. The later Trim only affects text that already passed.
            string strError = ValidateGridSquare(strGridSquare);
            if (strError != "")
            {
                if (blnNegativeValues)
                {
                    strLatitude = "00.00";
                    strLongitude = "000.00";
                }
                else
                {
                    strLatitude = "00.00N";
                    strLongitude = "000.00W";
                }
                return false;
            }

            strLatitude = "a";

            try
            {
                strLatitude = "00.00N";
                strLongitude = "000.00W";

                string strTemp = strGridSquare.Trim().ToUpper();

                // Latitude from the second letter and the second digit. For "FN31": N is index 13,
                // so -100 + 10*14 + 1 = 41.
                double dblLatitude = -100 + (10 * ("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strTemp.Substring(1, 1)) + 1)) +
                    Convert.ToInt32(strTemp.Substring(3, 1));

                double dblLongitude;

                // Both branches compute 20*(index+1) - 200 + 2*digit from the first letter and
                // first digit. For "FN31": F is index 5, so -200 + 120 + 6 = -74.
                if (("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strTemp.Substring(0, 1)) + 1) < 10)
                    dblLongitude = -200 + (20 * (("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strTemp.Substring(0, 1))) + 1)) +
                        2 * Convert.ToInt32(strTemp.Substring(2, 1));
                else
                    dblLongitude = 20 * (("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strTemp.Substring(0, 1))) + 1) - 200 +
                        2 * Convert.ToInt32(strTemp.Substring(2, 1));

                // Without subsquare letters, the centre of the 1-by-2 degree square is used.
                // "FN31" becomes 41.5 and -73.
                if (strTemp.Length != 6)
                {
                    dblLatitude = dblLatitude + 0.5;
                    dblLongitude = dblLongitude + 1;
                }
                else
                {
                    // Subsquare letters add the centre of a 2.5-by-5 minute cell, given in minutes
                    // over 60. For "FN31PR": R gives (2.5*18 - 1.25)/60 ≈ 0.729, so the latitude
                    // is about 41.73. P gives (5*16 - 2.5)/60 ≈ 1.29, so the longitude is about
                    // -72.71.
                    dblLatitude = dblLatitude + ((2.5 * ("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strTemp.Substring(5, 1)) + 1)) - 1.25) / 60;
                    dblLongitude = dblLongitude + (-2.5 + 5 * ("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strTemp.Substring(4, 1)) + 1)) / 60;
                }

                // Without suffixes, the sign is carried by FormatDouble. With suffixes, the
                // magnitude is formatted and the letter appended. For example, -73 becomes "
                // 73.00W" (width 6 plus the letter).
                if (blnNegativeValues)
                {
                    strLatitude = FormatDouble(dblLatitude, 5, 2);
                    strLongitude = FormatDouble(dblLongitude, 6, 2);
                }
                else
                {
                    if (dblLatitude < 0)
                        strLatitude = FormatDouble(-dblLatitude, 5, 2) + "S";
                    else
                        strLatitude = FormatDouble(dblLatitude, 5, 2) + "N";

                    if (dblLongitude < 0)
                        strLongitude = FormatDouble(-dblLongitude, 6, 2) + "W";
                    else
                        strLongitude = FormatDouble(dblLongitude, 6, 2) + "E";
                }

                // PadLeft only adds width, so a longer value is kept whole.
                if (blnFixedLen)
                {
                    strLatitude = strLatitude.PadLeft(6);
                    strLongitude = strLongitude.PadLeft(7);
                }

                return true;
            }
            catch
            {
                strLatitude = "00.00N";
                strLongitude = "000.00W";
                return false;
            }
        }

        /// <summary>
        /// Returns "" when the grid is well formed, otherwise a message naming the first rule
        /// broken. Lowercase input passes because checks run on the upper-cased copy. Letters above
        /// 'R' in the field pair or above 'X' in the subsquare pair are rejected.
        /// </summary>
        private string ValidateGridSquare(string strGridSquare)
        {
            if ((strGridSquare.Length != 4) && (strGridSquare.Length != 6))
                return "Error: The grid square must be 4 or 6 characters long.";

            // Upper case the grid
            strGridSquare = strGridSquare.ToUpper();

            if (!Char.IsLetter(strGridSquare[0]) || !Char.IsLetter(strGridSquare[1]))
                return "Error: The first two characters of the grid square must be letters";

            // The first character must be in the range "A" to "R"
            if (strGridSquare[0] > 'R' || strGridSquare[1] > 'R')
                return "Error: The first two letters of the grid square must be in the range A to R";

            if (!Char.IsDigit(strGridSquare[2]) || !Char.IsDigit(strGridSquare[3]))
                return "Error: The third and fourth characters of a grid square must be digits";

            // Only +6 grid squares handled
            if (strGridSquare.Length == 6)
            {
                if (!Char.IsLetter(strGridSquare[4]) || !Char.IsLetter(strGridSquare[5]))
                    return "Error: The last two characters of the grid square must be letters";

                if (strGridSquare[4] > 'X' || strGridSquare[5] > 'X')
                    return "Error: The last two letters of the grid square must be in the range A to X";
            }

            return "";
        }



        /// <summary>
        /// Highest level for a mode code. 11 to 20 give 1 to 4, 50 and 54 give 9, and every other
        /// code gives 0. Together with GetMinPactorLevel it brackets the range of a mode; for
        /// example, code 18 spans 2 to 4.
        /// </summary>
        private int GetMaxPactorLevel(int intWinlinkMode)
        {
            int intMaxLevel;

            switch (intWinlinkMode)
            {
                case 11:
                    intMaxLevel = 1;
                    break;
                case 12:
                    intMaxLevel = 2;
                    break;
                case 13:
                    intMaxLevel = 3;
                    break;
                case 14:
                    intMaxLevel = 2;
                    break;
                case 15:
                    intMaxLevel = 3;
                    break;
                case 16:
                    intMaxLevel = 3;
                    break;
                case 17:
                    intMaxLevel = 4;
                    break;
                case 18:
                    intMaxLevel = 4;
                    break;
                case 19:
                    intMaxLevel = 4;
                    break;
                case 20:
                    intMaxLevel = 4;
                    break;
                case 50:
                    intMaxLevel = 9;
                    break;
                case 54:
                    intMaxLevel = 9;
                    break;
                default:
                    intMaxLevel = 0;
                    break;
            }

            return intMaxLevel;
        }

        /// <summary>
        /// Lowest level for a mode code, paired with GetMaxPactorLevel. For example, code 15 gives
        /// 2 here and 3 there. Unknown codes give 0.
        /// </summary>
        private int GetMinPactorLevel(int intWinlinkMode)
        {
            int intMinLevel;

            switch (intWinlinkMode)
            {
                case 11:
                    intMinLevel = 1;
                    break;
                case 12:
                    intMinLevel = 1;
                    break;
                case 13:
                    intMinLevel = 1;
                    break;
                case 14:
                    intMinLevel = 2;
                    break;
                case 15:
                    intMinLevel = 2;
                    break;
                case 16:
                    intMinLevel = 3;
                    break;
                case 17:
                    intMinLevel = 1;
                    break;
                case 18:
                    intMinLevel = 2;
                    break;
                case 19:
                    intMinLevel = 3;
                    break;
                case 20:
                    intMinLevel = 4;
                    break;
                case 50:
                    intMinLevel = 9;
                    break;
                case 54:
                    intMinLevel = 9;
                    break;
                default:
                    intMinLevel = 0;
                    break;
            }

            return intMinLevel;
        }

        /// <summary>
        /// Chooses the wide value when any of bits 4, 8 or 16 is set in the protocol mask. Code 15
        /// (mask 6) gives 6 &amp; 28 = 4, so 2.4. Code 14 (mask 2) gives 0.5. Code 50 (mask 16)
        /// gives 2.4. Unknown codes (mask 0) give 0.5.
        /// </summary>
        private double GetModeSignalWidth(int intMode)
        {
            int intProtocolMask = GetProtocolMask(intMode);

            // If P4 or P3 or P2 permitted, return 2.4
            if ((intProtocolMask & 28) != 0)
                return 2.4;

            return 0.5;
        }

        /// <summary>
        /// Bit set per mode code. 1, 2, 4 and 8 match the P1 to P4 entries in ModeToString, so code
        /// 18 ("P4,P3,P2") is 8+4+2 = 14. Codes 50 and 54 share bit 16, and any other code gives 0.
        /// </summary>
        private int GetProtocolMask(int intWinlinkMode)
        {
            int intMask;

            switch (intWinlinkMode)
            {
                case 11:
                    intMask = 1;
                    break;
                case 12:
                    intMask = 3;
                    break;
                case 13:
                    intMask = 7;
                    break;
                case 14:
                    intMask = 2;
                    break;
                case 15:
                    intMask = 6;
                    break;
                case 16:
                    intMask = 4;
                    break;
                case 17:
                    intMask = 15;
                    break;
                case 18:
                    intMask = 14;
                    break;
                case 19:
                    intMask = 12;
                    break;
                case 20:
                    intMask = 8;
                    break;
                case 50:
                    intMask = 16;
                    break;
                case 54:
                    intMask = 16;
                    break;
                default:
                    intMask = 0;
                    break;
            }

            return intMask;
        }

        /// <summary>
        /// Inclusive range 11 to 20. Codes 21, 22 and 31 are outside it even though ModeToString
        /// labels them.
        /// </summary>
        private bool IsPactorMode(int intMode)
        {
            return (intMode >= 11) && (intMode <= 20);
        }

        private bool IsVaraMode(int intMode)
        {
            return (intMode == 50) || (intMode == 54);
        }

        /// <summary>
        /// Groups mode codes into the same two protocol values that PactorLevelToProtocol returns,
        /// so a channel's mode and a level can be compared directly.
        /// </summary>
        private int ChannelModeToProtocol(int intMode)
        {
            if ((intMode >= 11) && (intMode <= 20))
                return intProtocolPactor;

            if ((intMode == 50) || (intMode == 54))
                return intProtocolVara;

            return 0x0000;
        }

        /// <summary>
        /// Level 9, which GetMaxPactorLevel gives for codes 50 and 54, maps to 0x0010. Levels 2 to
        /// 4 map to 0x0001, while level 1 and everything else give 0.
        /// </summary>
        private int PactorLevelToProtocol(int intLevel)
        {
            if (intLevel == intPactorLevelVara)
                return intProtocolVara;

            if ((intLevel >= 2) && (intLevel <= 4))
                return intProtocolPactor;

            return 0x0000;
        }

        /// <summary>
        /// Builds a row-filter expression over a ServiceCode column. Empty or blank input selects
        /// 'PUBLIC' in either case, without parentheses. Otherwise each space-separated code
        /// becomes an OR term, so "PUBLIC EMCOMM" gives "(ServiceCode = 'PUBLIC' OR ServiceCode =
        /// 'EMCOMM')". Single quotes are doubled so a code cannot end the literal.
        /// </summary>
        private string SelectServiceCodes(string strServiceCodes)
        {
            string strSelect = "";

            if (strServiceCodes.Trim() == "")
                strSelect = "ServiceCode = 'PUBLIC' OR ServiceCode = 'public'";
            else
            {
                // Splitting on single spaces keeps empty entries, so a double space adds the term
                // ServiceCode = ''.
                string[] strCodes = strServiceCodes.Split(' ');

                foreach (string strCode in strCodes)
                {
                    if (strSelect == "")
                        strSelect = "(";
                    else
                        strSelect += " OR ";

                    strSelect += "ServiceCode = '" + strCode.Replace("'", "''") + "'";
                }

                strSelect += ")";
            }

            return strSelect;
        }

        /// <summary>
        /// True when any space-separated code appears in both lists, compared exactly and
        /// case-sensitively. For example, "PUBLIC" and "public" do not match. A null on either side
        /// gives false.
        /// </summary>
        public bool MatchServiceCodes(string strOurServiceCodes, string strServiceCodes)
        {
            if ((strOurServiceCodes == null) || (strServiceCodes == null))
                return false;

            string[] strOurCodes = strOurServiceCodes.Split(' ');
            string[] strCodes = strServiceCodes.Split(' ');

            foreach (string strCode in strCodes)
            {
                foreach (string strOurCode in strOurCodes)
                {
                    if (strOurCode == strCode)
                        return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Pattern test on the raw string, with no trimming or case change. The string needs 4 to 6
        /// characters, a first character of K, W, N or A, exactly one digit, and that digit at
        /// index 1 or 2. It must not start with a listed prefix. Extra rules apply when the digit
        /// is at index 2 and the length is 5 or 6.
        /// </summary>
        private bool IsUSham(string strCallsign)
        {
            string[] strMarsCallPrefixes = new[] {"AM", "AN", "AO", "AP", "AQ", "AR", "AS", "AT", "AU",
                "AV", "AW", "AX", "AY", "AZ" };

            if (string.IsNullOrEmpty(strCallsign))
                return false;

            // Length must be 4, 5, or 6 chars.
            int intLen = strCallsign.Length;
            if ((intLen < 4) || (intLen > 6))
                return false;

            // The first character must be K, W, N, or A
            Char chrTemp;

            chrTemp = strCallsign[0];

            if ((chrTemp != 'K') && (chrTemp != 'W') && (chrTemp != 'N') && (chrTemp != 'A'))
                return false;

            // Single digit
            int intCount = 0;
            // Counting across the whole string rejects two digits, for example a letter, digit,
            // letter and digit.
            for (int i = 0; i < intLen; i++)
            {
                if (Char.IsDigit(strCallsign[i]))
                    intCount++;
            }

            if (intCount != 1)
                return false;

            // The second or third character must a be digit
            if (!Char.IsDigit(strCallsign[1]) && !Char.IsDigit(strCallsign[2]))
                return false;

            // Two-letter prefixes AM to AZ are rejected before the length rules.
            for (int i = 0; i < strMarsCallPrefixes.Length; i++)
            {
                if (strCallsign.Substring(0, 2) == strMarsCallPrefixes[i])
                    return false;
            }

            // With the digit at index 2, six-character signs starting A or N fail. Five-character
            // ones fail if they start with A or their second letter is after 'L'. For example, a
            // 'K', an 'M', a digit and two letters is rejected.
            if (Char.IsDigit(strCallsign[2]) && (intLen == 6))
                if ((strCallsign[0] == 'A') || (strCallsign[0] == 'N'))
                    return false;

            if (Char.IsDigit(strCallsign[2]) && (intLen == 5))
                if ((strCallsign[0] == 'A') || (strCallsign[1] > 'L'))
                    return false;

            return true;
        }

        /// <summary>
        /// Upper-cases and trims, then accepts three shapes. The first is a six-character
        /// "NN"+letter+digit+letter+letter. The others need a first letter of N, M or A, then
        /// either two letters, two digits and two letters, or three letters and a digit. Both
        /// regexes are anchored only at the start, so trailing characters are allowed.
        /// </summary>
        private bool PermissibleMARScallsign(string strCallsign)
        {
            if (strCallsign == null)
                return false;

            strCallsign = strCallsign.Trim().ToUpper();

            if (strCallsign.Length < 4)
                return false;

            // Checked before the first-letter test, though "NN" already starts with N. Non-digit
            // here means any non-digit character, not only letters.
            if ((strCallsign.Length == 6) && strCallsign.StartsWith("NN") && !Char.IsDigit(strCallsign[2]) &&
                Char.IsDigit(strCallsign[3]) && !Char.IsDigit(strCallsign[4]) && !Char.IsDigit(strCallsign[5]))
                return true;

            if ((strCallsign[0] != 'N') && (strCallsign[0] != 'M') && (strCallsign[0] != 'A'))
                return false;

            // The length test keeps this six-symbol pattern from being tried on shorter strings.
            Regex r = new Regex("^[A-Z][A-Z][0-9][0-9][A-Z][A-Z]");
            if ((strCallsign.Length >= 6) && r.IsMatch(strCallsign))
                return true;

            // For example "AAA1" or "MAB2X" match. Any length of 4 or more can pass here.
            r = new Regex("^[A-Z][A-Z][A-Z][0-9]");
            if (r.IsMatch(strCallsign))
                return true;

            return false;
        }

        /// <summary>
        /// Accepts fixed SHARES-style shapes, then falls back to the MARS rules. At length 6,
        /// "NCS", "WGY" or "YSC" must be followed by three digits; &amp;&amp; binds tighter than
        /// ||, so each prefix is paired with its own digits. At other lengths of 5 or more, "KNY"
        /// or "KGD" must be followed by two digits.
        /// </summary>
        private bool PermissibleSHAREScallsign(string strCallsign)
        {
            if (strCallsign == null)
                return false;

            strCallsign = strCallsign.Trim().ToUpper();

            if (strCallsign.Length == 6)
            {
                // Any six-character string that fails these prefixes skips the KNY/KGD test and
                // goes straight to the MARS check.
                if (strCallsign.StartsWith("NCS") && Char.IsDigit(strCallsign[3]) && Char.IsDigit(strCallsign[4])
                    && Char.IsDigit(strCallsign[5]) || strCallsign.StartsWith("WGY") && Char.IsDigit(strCallsign[3]) &&
                    Char.IsDigit(strCallsign[4]) && Char.IsDigit(strCallsign[5]) || strCallsign.StartsWith("YSC") &&
                    Char.IsDigit(strCallsign[3]) && Char.IsDigit(strCallsign[4]) && Char.IsDigit(strCallsign[5]))
                    return true;
            }
            else if (strCallsign.Length >= 5)
            {
                if (strCallsign.StartsWith("KNY") || strCallsign.StartsWith("KGD"))
                {
                    if (Char.IsDigit(strCallsign[3]) && Char.IsDigit(strCallsign[4]))
                        return true;
                }
            }

            // The string passed here is already trimmed and upper-cased.
            return PermissibleMARScallsign(strCallsign);
        }

        /// <summary>
        /// Returns a new list with only the call signs m_objWL2KInterop reports as not valid for
        /// SHARES, in input order. The input list is not changed.
        /// </summary>
        public List<string> RemoveSHAREScallsigns(List<string> lstCallsigns)
        {
            List<string> lstAssigned = new List<string>();

            foreach (string strCallsign in lstCallsigns)
            {
                if (!m_objWL2KInterop.IsValidSHARESCallsign(strCallsign))
                    lstAssigned.Add(strCallsign);
            }

            return lstAssigned;
        }

        /// <summary>
        /// Returns a new list with only the call signs m_objWL2KInterop reports as not valid ham
        /// call signs, despite the name lstHam. The input list is unchanged.
        /// </summary>
        public List<string> RemoveHamCallsigns(List<string> lstCallsigns)
        {
            List<string> lstHam = new List<string>();

            foreach (string strCallsign in lstCallsigns)
            {
                if (!m_objWL2KInterop.IsValidHamCallsign(strCallsign))
                    lstHam.Add(strCallsign);
            }

            return lstHam;
        }

        /// <summary>
        /// Substring tests, so a code containing one of the four fields inside a longer word also
        /// counts, and the case must match.
        /// </summary>
        private bool IsMARSServiceCode(string strServiceCodes)
        {
            return strServiceCodes.Contains(strMARSServiceCode) ||
                strServiceCodes.Contains(strSHARESServiceCode) ||
                strServiceCodes.Contains(strSHARESBackboneServiceCode) ||
                strServiceCodes.Contains(strCFARSServiceCode);
        }

        public string CurrentNetTime()
        {
            return FormatNetTime(DateTime.UtcNow);
        }

        /// <summary>
        /// Fourteen digits, year to second, with no separators and no time-zone marker.
        /// CurrentNetTime passes UTC, and ParseNetworkTime reads the same shape.
        /// </summary>
        public string FormatNetTime(DateTime dttDateTime)
        {
            return dttDateTime.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Any input that is not exactly 14 characters, or that fails the invariant-culture parse,
        /// yields 1 January 1999 instead of throwing. The result has an unspecified DateTimeKind.
        /// </summary>
        public DateTime ParseNetworkTime(string strDate)
        {
            DateTime dttDefault = new DateTime(1999, 1, 1);

            if ((strDate == null) || (strDate.Length != 14))
                return dttDefault;

            DateTime dttResult;
            CultureInfo ci = CultureInfo.InvariantCulture;

            try
            {
                dttResult = DateTime.ParseExact(strDate, "yyyyMMddHHmmss", ci);
            }
            catch
            {
                return dttDefault;
            }

            return dttResult;
        }

        /// <summary>
        /// Logistic curve from quality to reliability. At quality 34.59 the exponent is 0, so
        /// 91.517 - 45.556 ≈ 45.96, which gives 46. At quality 0 it is about 0.6, which gives 1.
        /// High quality approaches 91.517, which rounds to 92. Convert.ToInt32 rounds to nearest,
        /// with ties going to even.
        /// </summary>
        private int EstimatePathReliabilityFromQuality(int intPathQuality)
        {
            int intReliability = Convert.ToInt32(91.517 - 91.1125789 / (1 + Math.Exp(0.175417473 *
                (intPathQuality - 34.5939375))));

            return intReliability;
        }

        /// <summary>
        /// Hashes the ASCII bytes through MD5lib.MD5 and returns them as hex. GetDataHash relies on
        /// this to fingerprint data files.
        /// </summary>
        public string GenerateHash(string strSource)
        {
            // Convert the string to a byte array. Any character outside
            // the ASCII range is replaced with '?' when converted.
            byte[] strSourceBytes = Encoding.ASCII.GetBytes(strSource);

            MD5lib.MD5 objMD5 = new MD5lib.MD5();
            byte[] bytHash = objMD5.MD5ByteHash(strSourceBytes);

            // BitConverter writes upper-case pairs joined by '-', and removing the dashes leaves
            // one continuous upper-case hex string.
            return BitConverter.ToString(bytHash).Replace("-", "");
        }

        /// <summary>
        /// Encrypts with MD5lib.Encryption and returns the bytes as hex text. DecryptString
        /// reverses it with the same key.
        /// </summary>
        public string EncryptString(string plainText, string secretKey)
        {
            byte[] encryptedBytes = Encrypt(plainText, secretKey);
            return ByteArrayToHexString(encryptedBytes);
        }

        /// <summary>
        /// Any exception inside the library becomes a null byte array instead of propagating.
        /// </summary>
        private byte[] Encrypt(string plainText, string secretKey)
        {
            try
            {
                MD5lib.Encryption objEncryption = new MD5lib.Encryption();
                return objEncryption.EncryptLegacyString(plainText, secretKey);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Hex text in, plain text out. Null, empty or unparseable hex, or any failure inside
        /// Decrypt, all give "", so an empty result cannot be told apart from an empty original.
        /// </summary>
        public string DecryptString(string strEncText, string strKey)
        {
            if ((strEncText == null) || (strEncText == ""))
                return "";

            byte[] encryptedBytes = HexStringToByteArray(strEncText);

            if ((encryptedBytes == null) || (encryptedBytes.Length == 0))
                return "";

            string strText = Decrypt(encryptedBytes, strKey);

            return strText;
        }

        private string Decrypt(byte[] encryptedBytes, string secretKey)
        {
            try
            {
                MD5lib.Encryption objEncryption = new MD5lib.Encryption();
                return objEncryption.DecryptLegacyString(encryptedBytes, secretKey);
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// SoapHexBinary renders the bytes as upper-case hex with no separators. Any exception
        /// gives null.
        /// </summary>
        public string ByteArrayToHexString(byte[] bytInput)
        {
            try
            {
                var temp = new SoapHexBinary(bytInput);
                return temp.ToString();
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Accepts the hex form produced by ByteArrayToHexString. Text that SoapHexBinary cannot
        /// parse makes this return null rather than throw.
        /// </summary>
        public byte[] HexStringToByteArray(string strInput)
        {
            try
            {
                var temp = SoapHexBinary.Parse(strInput);
                byte[] bytes = temp.Value;

                return bytes;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Removes today's matrix log, with the date taken in UTC, so the next MatrixLog call
        /// starts a fresh file. An empty m_strLogsDirectory turns logging off, and every error is
        /// ignored.
        /// </summary>
        public void NewMatrixLog()
        {
            if (m_strLogsDirectory == "")
                return;

            try
            {
                string strFileName = m_strLogsDirectory + "Matrix " + DateTime.UtcNow.ToString("yyyyMMdd") + ".log";

                File.Delete(strFileName);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Appends one time-stamped line to the UTC-dated log, so the log rolls over at UTC
        /// midnight. Lines end with "\n", not Environment.NewLine, and any write failure is
        /// ignored.
        /// </summary>
        public void MatrixLog(string strMessage)
        {
            if (m_strLogsDirectory == "")
                return;

            try
            {
                string strFileName = m_strLogsDirectory + "Matrix " + DateTime.UtcNow.ToString("yyyyMMdd") + ".log";

                string strText = DateTime.UtcNow.ToString("yyyy/MM/dd HH:mm:ss") + " " + strMessage + "\n";

                File.AppendAllText(strFileName, strText);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Rebuilds both MPS tables from files and swaps them in together. MPS.txt lines are
        /// "recipient:rms;rms". Each RMS must exist in m_dicRMS and share a code with
        /// strServiceCodes. MPSsupplemental.txt adds one RMS per recipient without those checks. It
        /// returns an error text only when MPS.txt cannot be read; the supplemental file is
        /// optional.
        /// </summary>
        public string LoadMPS(string strServiceCodes)
        {
            string strFile = m_strDataDirectory + "MPS.txt";
            string[] strLines;
            try
            {
                if (!File.Exists(strFile))
                    return "Unable to open " + strFile;

                strLines = File.ReadAllLines(strFile);
            }
            catch
            {
                return "Unable to open " + strFile;
            }

            Dictionary<string, List<string>> dicMPS = new Dictionary<string, List<string>>();

            foreach (string strLine in strLines)
            {
                // Lines shorter than 3 characters, and lines starting with '!', are skipped as
                // blanks or comments.
                if ((strLine.Length < 3) || (strLine[0] == '!'))
                    continue;

                string[] strKeyValue = strLine.Split(':');

                if (strKeyValue.Length >= 2)
                {
                    string sCallsign = strKeyValue[0];

                    // Only the text before the first '.' names the recipient, so "X" and "X.Y"
                    // merge into one list. Text after a second ':' is ignored.
                    string[] strBits = sCallsign.Split('.');

                    string strRecipient = strBits[0];
                    string[] strMPSs = strKeyValue[1].Split(';');

                    List<string> sMPSList;

                    if (dicMPS.ContainsKey(strRecipient))
                        sMPSList = dicMPS[strRecipient];
                    else
                        sMPSList = new List<string>();

                    // Duplicates are skipped. A list fetched from dicMPS is the stored instance,
                    // so these adds update the table directly.
                    foreach (string strMPS in strMPSs)
                    {
                        if (m_dicRMS.ContainsKey(strMPS))
                        {
                            if (MatchMPSServiceCodes(strServiceCodes, strMPS) && !sMPSList.Contains(strMPS))
                                sMPSList.Add(strMPS);
                        }
                    }

                    // A recipient with no surviving RMS is never added, so GetMPS falls through to
                    // its later lookups for it.
                    if (sMPSList.Count > 0)
                    {
                        if (dicMPS.ContainsKey(strRecipient))
                            dicMPS[strRecipient] = sMPSList;
                        else
                            dicMPS.Add(strRecipient, sMPSList);
                    }
                }
            }

            // The supplemental table starts empty on every load, so in-memory additions not yet
            // written to the file are dropped here.
            Dictionary<string, List<string>> dicSupplementalMPS = new Dictionary<string, List<string>>();

            strFile = m_strDataDirectory + "MPSsupplemental.txt";
            try
            {
                if (!File.Exists(strFile))
                {
                    // Both fields are replaced together under m_MPSlock, so readers never see a
                    // new MPS table paired with an old supplemental one.
                    lock (m_MPSlock)
                    {
                        m_dicMPS = dicMPS;
                        m_dicSupplementalMPS = dicSupplementalMPS;
                    }

                    return "";
                }

                strLines = File.ReadAllLines(strFile);
            }
            catch
            {
                // this file should not interfere with MPS
                lock (m_MPSlock)
                {
                    m_dicMPS = dicMPS;
                    m_dicSupplementalMPS = dicSupplementalMPS;
                }

                return "";
            }

            foreach (string strLine in strLines)
            {
                if ((strLine.Length < 3) || (strLine[0] == '!'))
                    continue;

                string[] strKeyValue = strLine.Split(':');

                if (strKeyValue.Length >= 2)
                {
                    string sCallsign = strKeyValue[0];

                    // The first line for a call sign wins, and later duplicates are ignored.
                    // Unlike MPS.txt, the full key is used and dots are not stripped.
                    if ((sCallsign != "") && !dicSupplementalMPS.ContainsKey(sCallsign))
                    {
                        string[] strMPSs = strKeyValue[1].Split(';');

                        if (strMPSs.Count() > 0)
                        {
                            List<string> sMPSList = new List<string>();
                            // Split always returns at least one element, so the first listed RMS
                            // is stored. For "X:" that is an empty string.
                            sMPSList.Add(strMPSs[0]);

                            if (sMPSList.Count > 0)
                                dicSupplementalMPS.Add(sCallsign, sMPSList);
                        }
                    }
                }
            }

            // Reached after a full read of both files; the swap is the same as in the early-return
            // paths.
            lock (m_MPSlock)
            {
                m_dicMPS = dicMPS;
                m_dicSupplementalMPS = dicSupplementalMPS;
            }

            return "";
        }

        /// <summary>
        /// True when any space-separated code in strOurServiceCodes is in the list stored for
        /// strRMS in m_dicRMSServiceCodes. The comparison is exact. An RMS with no entry always
        /// fails, so LoadMPS drops it.
        /// </summary>
        private bool MatchMPSServiceCodes(string strOurServiceCodes, string strRMS)
        {
            if (!m_dicRMSServiceCodes.ContainsKey(strRMS))
                return false;

            List<string> strServiceCodes = m_dicRMSServiceCodes[strRMS];
            string[] strOurCodes = strOurServiceCodes.Split(' ');

            foreach (string strOurCode in strOurCodes)
            {
                if (strServiceCodes.Contains(strOurCode))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Copies the dictionary under the lock, so callers can enumerate it while LoadMPS swaps
        /// tables. The lists inside are still the same instances as in m_dicMPS.
        /// </summary>
        public Dictionary<string, List<string>> GetMPSList()
        {
            lock (m_MPSlock)
            {
                 return new Dictionary<string, List<string>>(m_dicMPS);
            }
        }

        /// <summary>
        /// Exact, case-sensitive search of the list GetMPS builds for the user.
        /// </summary>
        public bool CheckMPSForCallsign(string strUserCallsign, string strRMSCallsign)
        {
            List<string> strMPSList = GetMPS(strUserCallsign);

            if ((strMPSList != null) && (strMPSList.Count > 0))
            {
                foreach (string strCallsign in strMPSList)
                {
                    if (strCallsign == strRMSCallsign)
                        return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Resolves the RMS list for a call sign. The master, hybrid and CMS names map to
        /// themselves. Otherwise the order is the MPS table first, then a known RMS mapping to
        /// itself, then the supplemental table, which is used only when m_blnUseSupplementalMPS is
        /// set. Anything else gives an empty list.
        /// </summary>
        public List<string> GetMPS(string strCallsign)
        {
            List<string> lstMPS;

            // These special names are answered before the lock, without looking at either table.
            if (strCallsign == strMasterRMS)
            {
                lstMPS = new List<string>();
                lstMPS.Add(strMasterRMS);
                return lstMPS;
            }

            if (strCallsign == strHybridRMS)
            {
                lstMPS = new List<string>();
                lstMPS.Add(strHybridRMS);
                return lstMPS;
            }

            if (strCallsign == strCmsRMS)
            {
                lstMPS = new List<string>();
                lstMPS.Add(strCmsRMS);
                return lstMPS;
            }

            // Lookup and sort happen under the lock, so a concurrent LoadMPS or AddSupplementalMPS
            // cannot swap or change a list mid-read.
            lock (m_MPSlock)
            {
                if (m_dicMPS.ContainsKey(strCallsign))
                    lstMPS = m_dicMPS[strCallsign];
                else if (m_dicRMS.ContainsKey(strCallsign))
                {
                    lstMPS = new List<string>();
                    lstMPS.Add(strCallsign);
                }
                else if (m_blnUseSupplementalMPS && m_dicSupplementalMPS.ContainsKey(strCallsign))
                    lstMPS = m_dicSupplementalMPS[strCallsign];
                else
                    lstMPS = new List<string>();

                // Sort reorders the stored list in place, so the table itself stays sorted after
                // the first lookup.
                if (lstMPS != null)
                    lstMPS.Sort();

                // The caller gets a copy, so changing the result cannot alter the shared tables.
                return new List<string>(lstMPS ?? new List<string>());
            }
        }

        /// <summary>
        /// Records one RMS for a recipient in the supplemental table and rewrites
        /// MPSsupplemental.txt. It returns true only when a new recipient is added. Replacing the
        /// RMS of a recipient already present also rewrites the file, but returns false.
        /// </summary>
        public bool AddSupplementalMPS(string strRecipient, string strRMS, bool blnForceAdd)
        {
            List<string> strRMSs;
            bool blnUpdated = false;

            blnForceAdd = false;

            if ((strRecipient == null) || (strRMS == null))
                return false;

            strRecipient = strRecipient.Trim();
            strRMS = strRMS.Trim();

            // Blank values, the literal "RMS", the CMS name as RMS, special recipients, "SMTP..."
            // recipients and a recipient equal to its RMS are all refused, both before and after
            // trimming.
            if ((strRecipient == "") || (strRMS == "") || (strRMS == "RMS") || (strRMS == strCmsRMS) || 
                (strRecipient == "SERVICE") || (strRecipient == strMasterRMS) || (strRecipient == strHybridRMS) || 
                strRecipient.StartsWith("SMTP") || (strRecipient == "INQUIRY") || (strRecipient == strRMS))
                return false;

            lock (m_MPSlock)
            {
                // A recipient already served by the MPS table is never given a supplemental entry.
                if (!blnForceAdd && m_dicMPS.ContainsKey(strRecipient))
                    return false;

                if (!m_dicSupplementalMPS.ContainsKey(strRecipient))
                {
                    strRMSs = new List<string>();
                    strRMSs.Add(strRMS);
                    m_dicSupplementalMPS.Add(strRecipient, strRMSs);
                    WriteSupplementalMPS();
                    blnUpdated = true;
                }
                else
                {
                    strRMSs = m_dicSupplementalMPS[strRecipient];

                    // The recipient keeps at most one RMS: a different RMS replaces the list
                    // contents instead of extending it. The same RMS again changes nothing.
                    if (!strRMSs.Contains(strRMS))
                    {
                        m_dicSupplementalMPS.Remove(strRecipient);
                        strRMSs.Clear();
                        strRMSs.Add(strRMS);
                        m_dicSupplementalMPS.Add(strRecipient, strRMSs);
                        WriteSupplementalMPS();
                    }
                }
            }

            return blnUpdated;
        }

        /// <summary>
        /// Overwrites MPSsupplemental.txt with one "recipient:rms;rms" line per entry, the format
        /// LoadMPS reads back. It returns false when the write throws.
        /// </summary>
        private bool WriteSupplementalMPS()
        {
            StringBuilder sb = new StringBuilder();
            bool blnFirstRMS = true;
            bool blnReturnCode = true;

            // AddSupplementalMPS calls this while already holding m_MPSlock. C# locks are
            // re-entrant for the same thread, so taking it again does not deadlock.
            lock (m_MPSlock)
            {
                foreach (KeyValuePair<string, List<string>> kvp in m_dicSupplementalMPS)
                {
                    sb.Append(kvp.Key + ":");
                    blnFirstRMS = true;

                    foreach (string strRMS in kvp.Value)
                    {
                        if (blnFirstRMS)
                        {
                            sb.Append(strRMS);
                            blnFirstRMS = false;
                        }
                        else
                            sb.Append(";" + strRMS);
                    }

                    sb.AppendLine("");
                }

                string strFile = m_strDataDirectory + "MPSsupplemental.txt";

                try
                {
                    File.WriteAllText(strFile, sb.ToString());
                    blnReturnCode = true;
                }
                catch
                {
                    blnReturnCode = false;
                }
            }

            return blnReturnCode;
        }

        /// <summary>
        /// Writes one "callsign;name;email;HF|Packet;MARS|Amateur" line per channel whose base call
        /// sign has a sysop entry. The channel list comes from GetChannelRMS and the version
        /// options from GetRMSRelayVersions for strSiteCallsign. It returns "" on success or an
        /// error text, and defaults to MPSsysop.txt in the data directory.
        /// </summary>
        public string MakeMPSSysopFile(string strSiteCallsign, string strServiceCodes, bool blnGetAllChannels,
            double dblMaxHoursOld = 0, string strFileName = null)
        {
            if ((strFileName == null) || (strFileName == ""))
                strFileName = m_strDataDirectory + "MPSsysop.txt";

            string strCallsign, strBaseCallsign, strOptions;
            bool blnMARSService, blnHF;

            int intMode;

            SortedDictionary<string, WinlinkInterop.Enumerations.clsSysop> dicSysops = GetSysops();

            if (dicSysops == null)
                return "Error: Unable to retrieve sysop list";

            List<clsChannel> lstChannels = GetChannelRMS(strSiteCallsign, strServiceCodes);

            if (lstChannels == null)
                return "Unable to get information about channels";

            SortedDictionary<string, clsRMSRelayVersion> dicVers = GetRMSRelayVersions(strSiteCallsign);

            if (dicVers == null)
                return "Unable to get RMS Relay version info";

            StringBuilder sb = new StringBuilder();

            foreach (clsChannel channel in lstChannels)
            {
                strCallsign = channel.m_strCallsign;
                strBaseCallsign = channel.m_strBaseCallsign;
                intMode = channel.m_intMode;

                // Mode codes below 11 are labelled Packet; 11 and above are labelled HF.
                if (intMode < 11)
                    blnHF = false;
                else
                    blnHF = true;

                blnMARSService = IsMARSServiceCode(channel.m_strServiceCode);

                if (dicSysops.ContainsKey(strBaseCallsign))
                {
                    WinlinkInterop.Enumerations.clsSysop sysop = dicSysops[strBaseCallsign];

                    if (dicVers.ContainsKey(strBaseCallsign))
                    {
                        strOptions = dicVers[strBaseCallsign].m_strOptions;

                        // When version info exists, options must be at least two characters, start
                        // with '*', and not have 'C' second; otherwise the channel is skipped. A
                        // sysop with no version entry is always written.
                        if ((strOptions.Length < 2) || (strOptions[0] != '*') || (strOptions[1] == 'C'))
                            continue;
                    }

                    // Fields are joined with ';' without escaping, so a name or e-mail containing
                    // ';' shifts the columns.
                    sb.Append(strCallsign + ";");
                    sb.Append(sysop.strName + ";");
                    sb.Append(sysop.strEmail + ";");

                    if (blnHF)
                        sb.Append("HF;");
                    else
                        sb.Append("Packet;");

                    if (blnMARSService)
                        sb.Append("MARS");
                    else
                        sb.Append("Amateur");

                    sb.AppendLine("");
                }
            }

            try
            {
                File.WriteAllText(strFileName, sb.ToString());
            }
            catch
            {
                return "Error creating file: " + strFileName;
            }

            return "";
        }
    }
}
