// Replacement for the WinlinkInterop library, written for this project: the helpers of the relay
// program that need no server (dates, random numbers, callsign, service-code, file-type and grid
// square checks, string encryption).
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace WinlinkInterop
{
    public partial class WinlinkInterop
    {
        #region Dates and random numbers
        private static readonly string[] strDateFormats = {
            "yyyy/MM/dd HH:mm:ss", "yyyy/MM/dd HH:mm", "yyyy/MM/dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
            "yyyy-MM-ddTHH:mm:ssK", "yyyy-MM-ddTHH:mm:ss", "ddd, d MMM yyyy HH:mm:ss zzz", "d MMM yyyy HH:mm:ss zzz",
            "ddd, d MMM yyyy HH:mm zzz", "d MMM yyyy HH:mm zzz" };

        // A date in one of the usual message forms ("yyyy/MM/dd HH:mm[:ss]", ISO 8601, RFC 5322), taken
        // as UTC when it names no zone; dttDefault when the text is no date.
        public DateTime ParseGeneralDate(string strDate, DateTime dttDefault)
        {
            string strText = Regex.Replace((strDate ?? "").Trim(), @"\s*\(.*\)$", "");
            strText = Regex.Replace(strText, @"([+-]\d\d)(\d\d)$", "$1:$2");
            strText = Regex.Replace(strText, @" (UT|UTC|GMT|Z)$", " +00:00");
            DateTime dttResult;
            DateTimeStyles enmStyles = DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal | DateTimeStyles.AllowWhiteSpaces;
            if (DateTime.TryParseExact(strText, strDateFormats, CultureInfo.InvariantCulture, enmStyles, out dttResult))
                return dttResult;
            return dttDefault;
        }

        // A random number from 0 to intMax - 1.
        public int RandomInt32(int intMax)
        {
            if (intMax <= 1)
                return 0;
            byte[] bytRandom = new byte[4];
            using (RNGCryptoServiceProvider objRandom = new RNGCryptoServiceProvider())
                objRandom.GetBytes(bytRandom);
            return (int)(BitConverter.ToUInt32(bytRandom, 0) % (uint)intMax);
        }
        #endregion

        #region Callsigns, service codes, grid squares
        // Army (AAA-AFZ prefixes) and Navy-Marine Corps (NNN) MARS station callsigns, optional -SSID.
        private static readonly Regex rgxMARSCallsign = new Regex(@"^(A[A-F][A-Z][0-9][A-Z]{1,3}|NNN[0-9][A-Z]{2,4})(-([0-9]|1[0-5]))?$");
        private static readonly Regex rgxUSHamCallsign = new Regex(@"^([KNW][A-Z]?|A[A-L])[0-9][A-Z]{1,3}(-([0-9]|1[0-5]))?$");
        private static readonly Regex rgxServiceCode = new Regex(@"^[A-Z0-9-]{1,16}$");
        private static readonly Regex rgxPrefix = new Regex(@"^([A-Z0-9]?[A-Z]{1,2})([0-9])[A-Z]");

        public bool IsValidMARSCallsign(string strCallsign)
        {
            return rgxMARSCallsign.IsMatch((strCallsign ?? "").Trim().ToUpperInvariant());
        }

        public bool IsUSHAMCallSign(string strCallsign)
        {
            return rgxUSHamCallsign.IsMatch((strCallsign ?? "").Trim().ToUpperInvariant());
        }

        // "" when strCallsign is a valid callsign or (unless blnCallsignOnly) tactical address,
        // otherwise the reason it is not.
        public string ValidateCallsignOrTactical(string strCallsign, bool blnCallsignOnly)
        {
            string strCall = (strCallsign ?? "").Trim().ToUpperInvariant();
            if (strCall == "")
                return "No callsign given";
            if (IsValidHamCallsign(strCall) || IsValidMARSCallsign(strCall))
                return "";
            if (blnCallsignOnly)
                return strCall + " is not a valid callsign";
            if (IsTacticalAddress(strCall))
                return "";
            return strCall + " is neither a valid callsign nor a tactical address (a letter followed by 2 to 11 letters or digits, with an optional -suffix)";
        }

        // True when every code is well formed (letters, digits, '-', at most 16) and amateur codes
        // (PUBLIC, EMCOMM) are not mixed with SHARES or MARS codes.
        public bool ValidateServiceCodes(string strServiceCodes)
        {
            if (!Codes(strServiceCodes).All(c => rgxServiceCode.IsMatch(c)))
                return false;
            return !(IsHamServiceCode(strServiceCodes) && IsSHARESorMARSServiceCode(strServiceCodes));
        }

        // Callsign prefixes of countries wholly in one hemisphere: expected longitude (W/E) and
        // latitude (N/S), ' ' where the country spans both.
        private static readonly Tuple<Regex, char, char>[] objHemispheres = {
            Tuple.Create(new Regex("^([KNW][A-Z]?|A[A-L])$"), 'W', 'N'),
            Tuple.Create(new Regex("^(V[A-GOY]|C[F-KYZ]|X[J-O])$"), 'W', 'N'),
            Tuple.Create(new Regex("^(VK|AX)$"), 'E', 'S'),
            Tuple.Create(new Regex("^ZL$"), ' ', 'S'),
            Tuple.Create(new Regex("^(J[A-S]|[78][J-N])$"), 'E', 'N'),
            Tuple.Create(new Regex("^(P[P-Y]|Z[V-Z])$"), 'W', ' '),
            Tuple.Create(new Regex("^(L[O-W]|A[YZ])$"), 'W', 'S'),
            Tuple.Create(new Regex("^Z[R-U]$"), 'E', 'S'),
            Tuple.Create(new Regex("^(D[A-R]|I[A-Z]?)$"), 'E', 'N'),
        };

        // "" when the grid square lies in the hemispheres of the callsign's country (or either is not
        // known), otherwise a question for the operator.
        public string CheckGridSquareHemisphere(string strCallsign, string strGridSquare)
        {
            string strGrid = (strGridSquare ?? "").Trim().ToUpperInvariant();
            Match objMatch = rgxPrefix.Match((strCallsign ?? "").Trim().ToUpperInvariant());
            if (strGrid.Length < 2 || strGrid[0] < 'A' || strGrid[0] > 'R' || strGrid[1] < 'A' || strGrid[1] > 'R' || !objMatch.Success)
                return "";
            string strPrefix = objMatch.Groups[1].Value;
            char chrDigit = objMatch.Groups[2].Value[0];
            // US Pacific islands other than Hawaii, and Antarctica, lie elsewhere.
            if ((strPrefix.Length == 2 && strPrefix[1] == 'H' && chrDigit != '6' && chrDigit != '7') || (strPrefix == "KC" && chrDigit == '4'))
                return "";
            Tuple<Regex, char, char> objCountry = objHemispheres.FirstOrDefault(t => t.Item1.IsMatch(strPrefix));
            if (objCountry == null)
                return "";
            char chrLongitude = strGrid[0] < 'J' ? 'W' : 'E';
            char chrLatitude = strGrid[1] < 'J' ? 'S' : 'N';
            if ((objCountry.Item2 == ' ' || objCountry.Item2 == chrLongitude) && (objCountry.Item3 == ' ' || objCountry.Item3 == chrLatitude))
                return "";
            return "The grid square " + strGrid + " is in the " + (chrLatitude == 'N' ? "northern" : "southern") + " and " +
                (chrLongitude == 'W' ? "western" : "eastern") + " hemispheres, which does not fit the callsign " + strCallsign.Trim().ToUpperInvariant() +
                ".  Do you want to use this grid square?";
        }
        #endregion

        #region Attachment file types
        private static readonly string[] strApprovedFileTypes = {
            ".txt", ".log", ".csv", ".rtf", ".pdf", ".doc", ".docx", ".xls", ".xlsx", ".ppt", ".pptx", ".odt", ".ods", ".odp",
            ".jpg", ".jpeg", ".png", ".gif", ".bmp", ".tif", ".tiff", ".wav", ".mp3", ".zip", ".7z", ".gpx", ".kml", ".kmz", ".xml", ".json" };

        // "" when the file's type is on the approved list (or it has none), otherwise its extension.
        public string CheckDangerousFileType(string strFileName)
        {
            string strExtension = Path.GetExtension(strFileName ?? "").ToLowerInvariant();
            return strExtension == "" || strApprovedFileTypes.Contains(strExtension) ? "" : strExtension;
        }

        // The extension CheckDangerousFileType returned, for display, e.g. "EXE file (.exe)".
        public string FormatUnapprovedFileType(string strExtension)
        {
            string strExt = (strExtension ?? "").Trim().TrimStart('.');
            return strExt == "" ? "" : strExt.ToUpperInvariant() + " file (." + strExt.ToLowerInvariant() + ")";
        }
        #endregion

        #region String encryption
        // "*" followed by the hex of the AES encryption (MD5lib.Encryption) of strPlain with strKey.
        public string EncryptString(string strPlain, string strKey)
        {
            return "*" + BitConverter.ToString(new MD5lib.Encryption().EncryptLegacyString(strPlain ?? "", strKey ?? "")).Replace("-", "");
        }

        // The reverse of EncryptString; "" for any text that is not such an encryption with strKey.
        public string DecryptString(string strEncrypted, string strKey)
        {
            try
            {
                string strHex = strEncrypted ?? "";
                if (!strHex.StartsWith("*") || strHex.Length < 3 || strHex.Length % 2 != 1 || !Regex.IsMatch(strHex.Substring(1), "^[0-9A-Fa-f]+$"))
                    return "";
                byte[] bytCipher = Enumerable.Range(0, strHex.Length / 2).Select(i => Convert.ToByte(strHex.Substring(1 + 2 * i, 2), 16)).ToArray();
                return new MD5lib.Encryption().DecryptLegacyString(bytCipher, strKey ?? "");
            }
            catch
            {
                return "";
            }
        }
        #endregion
    }
}
