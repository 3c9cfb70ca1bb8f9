// Replacement for the IMAP server component library, written for this project: a small MIME
// reader (RFC 2045/2046, 5322) that gives Imap4Server what FETCH needs: header fields, body
// sections, ENVELOPE and BODYSTRUCTURE (RFC 3501 7.4.2).
using System;
using System.Collections.Generic;
using System.Text;

namespace CleverComponents.InetSuite
{
    internal class MimePart
    {
        private class HeaderField
        {
            public string Name;
            public string Value;
            public string Raw;
        }

        private readonly byte[] bytData;
        private readonly List<HeaderField> lstFields = new List<HeaderField>();
        public readonly int Start;
        public readonly int BodyStart;
        public readonly int End;
        public string MediaType = "TEXT";
        public string SubType = "PLAIN";
        private readonly List<KeyValuePair<string, string>> lstParams = new List<KeyValuePair<string, string>>();
        /// <summary>The parts of a multipart entity, otherwise null.</summary>
        public List<MimePart> Parts;
        /// <summary>The enclosed message of a message/rfc822 entity, otherwise null.</summary>
        public MimePart Message;

        public MimePart(byte[] data) : this(data, 0, data.Length)
        {
        }

        private MimePart(byte[] data, int start, int end)
        {
            bytData = data;
            Start = start;
            End = end;
            int intHeaderEnd = start;
            if (end - start >= 2 && data[start] == '\r' && data[start + 1] == '\n')
            {
                BodyStart = start + 2;
            }
            else
            {
                intHeaderEnd = IndexOf(data, "\r\n\r\n", start, end);
                BodyStart = intHeaderEnd < 0 ? end : intHeaderEnd + 4;
                intHeaderEnd = intHeaderEnd < 0 ? end : intHeaderEnd + 2;
            }
            ReadFields(Encoding.UTF8.GetString(data, start, intHeaderEnd - start));

            string strType = Field("Content-Type");
            if (strType != null)
            {
                string strMain = ParseParams(strType, lstParams);
                int intSlash = strMain.IndexOf('/');
                if (intSlash > 0)
                {
                    MediaType = strMain.Substring(0, intSlash).Trim().ToUpperInvariant();
                    SubType = strMain.Substring(intSlash + 1).Trim().ToUpperInvariant();
                }
            }
            if (MediaType == "MULTIPART")
            {
                string strBoundary = Param("BOUNDARY");
                if (strBoundary != null) Parts = SplitParts("--" + strBoundary);
                if (Parts == null || Parts.Count == 0)
                {
                    Parts = null;
                    MediaType = "TEXT";
                    SubType = "PLAIN";
                }
            }
            else if (MediaType == "MESSAGE" && SubType == "RFC822")
            {
                Message = new MimePart(data, BodyStart, end);
            }
        }

        private void ReadFields(string header)
        {
            foreach (string strLine in header.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries))
            {
                if ((strLine[0] == ' ' || strLine[0] == '\t') && lstFields.Count > 0)
                {
                    HeaderField objLast = lstFields[lstFields.Count - 1];
                    objLast.Value += strLine;
                    objLast.Raw += strLine + "\r\n";
                    continue;
                }
                int intColon = strLine.IndexOf(':');
                if (intColon <= 0) continue;
                lstFields.Add(new HeaderField { Name = strLine.Substring(0, intColon).Trim(), Value = strLine.Substring(intColon + 1), Raw = strLine + "\r\n" });
            }
            foreach (HeaderField objField in lstFields) objField.Value = objField.Value.Trim();
        }

        public string Field(string name)
        {
            foreach (HeaderField objField in lstFields)
            {
                if (string.Equals(objField.Name, name, StringComparison.OrdinalIgnoreCase)) return objField.Value;
            }
            return null;
        }

        private string Param(string name)
        {
            foreach (KeyValuePair<string, string> kvp in lstParams)
            {
                if (kvp.Key == name) return kvp.Value;
            }
            return null;
        }

        /// <summary>Splits "a/b; x=1; y=\"2\"" into "a/b" and the parameters (names upper case).</summary>
        private static string ParseParams(string value, List<KeyValuePair<string, string>> parameters)
        {
            List<string> lstItems = new List<string>();
            StringBuilder sbdItem = new StringBuilder();
            bool blnQuoted = false;
            foreach (char chr in value)
            {
                if (chr == '"') blnQuoted = !blnQuoted;
                if (chr == ';' && !blnQuoted)
                {
                    lstItems.Add(sbdItem.ToString());
                    sbdItem.Clear();
                }
                else
                {
                    sbdItem.Append(chr);
                }
            }
            lstItems.Add(sbdItem.ToString());
            for (int i = 1; i < lstItems.Count; i++)
            {
                int intEquals = lstItems[i].IndexOf('=');
                if (intEquals <= 0) continue;
                string strValue = lstItems[i].Substring(intEquals + 1).Trim();
                if (strValue.Length >= 2 && strValue[0] == '"' && strValue[strValue.Length - 1] == '"') strValue = strValue.Substring(1, strValue.Length - 2);
                parameters.Add(new KeyValuePair<string, string>(lstItems[i].Substring(0, intEquals).Trim().ToUpperInvariant(), strValue));
            }
            return lstItems[0].Trim();
        }

        /// <summary>Cuts the body at the delimiter lines; the CRLF before a delimiter belongs to it.</summary>
        private List<MimePart> SplitParts(string delimiter)
        {
            List<MimePart> lstParts = new List<MimePart>();
            int intPartStart = -1;
            int intLine = BodyStart;
            while (intLine < End)
            {
                int intLineEnd = IndexOf(bytData, "\r\n", intLine, End);
                int intNext = intLineEnd < 0 ? End : intLineEnd + 2;
                if (StartsWith(bytData, delimiter, intLine, End))
                {
                    if (intPartStart >= 0) lstParts.Add(new MimePart(bytData, intPartStart, Math.Max(intPartStart, intLine - 2)));
                    if (StartsWith(bytData, delimiter + "--", intLine, End)) return lstParts;
                    intPartStart = intNext;
                }
                intLine = intNext;
            }
            if (intPartStart >= 0) lstParts.Add(new MimePart(bytData, Math.Min(intPartStart, End), End));
            return lstParts;
        }

        /// <summary>
        /// The octets of a section (RFC 3501 6.4.5): "", "HEADER", "TEXT", "HEADER.FIELDS (...)",
        /// "HEADER.FIELDS.NOT (...)", or part numbers such as "2.1" with those or "MIME" after them.
        /// Null when the section does not exist.
        /// </summary>
        public byte[] Section(string section)
        {
            List<string> lstNames = null;
            int intList = section.IndexOf('(');
            if (intList >= 0)
            {
                lstNames = new List<string>();
                foreach (string strName in section.Substring(intList + 1).TrimEnd(')').Split(' '))
                {
                    if (strName.Trim('"').Length > 0) lstNames.Add(strName.Trim('"'));
                }
                section = section.Substring(0, intList).Trim();
            }
            MimePart objPart = this;
            bool blnPath = false;
            string strRest = section;
            while (strRest.Length > 0 && char.IsDigit(strRest[0]))
            {
                int intDot = strRest.IndexOf('.');
                string strNumber = intDot < 0 ? strRest : strRest.Substring(0, intDot);
                strRest = intDot < 0 ? "" : strRest.Substring(intDot + 1);
                int intNumber;
                if (!int.TryParse(strNumber, out intNumber)) return null;
                objPart = objPart.Child(intNumber);
                if (objPart == null) return null;
                blnPath = true;
            }
            strRest = strRest.ToUpperInvariant();
            if (strRest == "") return blnPath ? Slice(objPart.BodyStart, objPart.End) : Slice(Start, End);
            if (strRest == "MIME") return blnPath ? Slice(objPart.Start, objPart.BodyStart) : null;
            MimePart objMessage = blnPath ? objPart.Message : this;
            if (objMessage == null) return null;
            switch (strRest)
            {
                case "HEADER":
                    return Slice(objMessage.Start, objMessage.BodyStart);
                case "TEXT":
                    return Slice(objMessage.BodyStart, objMessage.End);
                case "HEADER.FIELDS":
                case "HEADER.FIELDS.NOT":
                    if (lstNames == null) return null;
                    StringBuilder sbdFields = new StringBuilder();
                    foreach (HeaderField objField in objMessage.lstFields)
                    {
                        bool blnListed = lstNames.Exists(strName => string.Equals(strName, objField.Name, StringComparison.OrdinalIgnoreCase));
                        if (blnListed == (strRest == "HEADER.FIELDS")) sbdFields.Append(objField.Raw);
                    }
                    sbdFields.Append("\r\n");
                    return Encoding.UTF8.GetBytes(sbdFields.ToString());
            }
            return null;
        }

        private MimePart Child(int number)
        {
            MimePart objMessage = Message ?? this;
            if (objMessage.Parts != null) return number >= 1 && number <= objMessage.Parts.Count ? objMessage.Parts[number - 1] : null;
            return number == 1 ? objMessage : null;
        }

        private byte[] Slice(int start, int end)
        {
            byte[] bytResult = new byte[end - start];
            Array.Copy(bytData, start, bytResult, 0, bytResult.Length);
            return bytResult;
        }

        public string Envelope()
        {
            string strFrom = Field("From");
            return "(" + NString(Field("Date")) + " " + NString(Field("Subject")) + " " + Addresses(strFrom) + " " +
                Addresses(Field("Sender") ?? strFrom) + " " + Addresses(Field("Reply-To") ?? strFrom) + " " +
                Addresses(Field("To")) + " " + Addresses(Field("Cc")) + " " + Addresses(Field("Bcc")) + " " +
                NString(Field("In-Reply-To")) + " " + NString(Field("Message-ID")) + ")";
        }

        /// <summary>BODYSTRUCTURE without extension data (that is also the BODY form).</summary>
        public string Structure()
        {
            StringBuilder sbdResult = new StringBuilder("(");
            if (Parts != null)
            {
                foreach (MimePart objPart in Parts) sbdResult.Append(objPart.Structure());
                return sbdResult.Append(" ").Append(Quote(SubType)).Append(")").ToString();
            }
            sbdResult.Append(Quote(MediaType)).Append(" ").Append(Quote(SubType)).Append(" ");
            List<KeyValuePair<string, string>> lstOut = new List<KeyValuePair<string, string>>(lstParams);
            if (MediaType == "TEXT" && Param("CHARSET") == null) lstOut.Add(new KeyValuePair<string, string>("CHARSET", "US-ASCII"));
            if (lstOut.Count == 0)
            {
                sbdResult.Append("NIL");
            }
            else
            {
                List<string> lstItems = new List<string>();
                foreach (KeyValuePair<string, string> kvp in lstOut) lstItems.Add(Quote(kvp.Key) + " " + NString(kvp.Value));
                sbdResult.Append("(").Append(string.Join(" ", lstItems)).Append(")");
            }
            sbdResult.Append(" ").Append(NString(Field("Content-ID"))).Append(" ").Append(NString(Field("Content-Description")));
            sbdResult.Append(" ").Append(Quote((Field("Content-Transfer-Encoding") ?? "7BIT").ToUpperInvariant()));
            sbdResult.Append(" ").Append(End - BodyStart);
            if (Message != null) sbdResult.Append(" ").Append(Message.Envelope()).Append(" ").Append(Message.Structure()).Append(" ").Append(Lines());
            else if (MediaType == "TEXT") sbdResult.Append(" ").Append(Lines());
            return sbdResult.Append(")").ToString();
        }

        private int Lines()
        {
            int intLines = 0;
            for (int i = BodyStart; i < End; i++)
            {
                if (bytData[i] == '\n') intLines++;
            }
            if (End > BodyStart && bytData[End - 1] != '\n') intLines++;
            return intLines;
        }

        /// <summary>An address list as ((name adl mailbox host) ...), with group start/end entries; NIL when empty.</summary>
        private static string Addresses(string value)
        {
            if (string.IsNullOrWhiteSpace(value)) return "NIL";
            StringBuilder sbdResult = new StringBuilder();
            foreach (string strEntry in SplitAddresses(value))
            {
                string strAddress = strEntry.Trim();
                int intColon = GroupColon(strAddress);
                if (intColon > 0)
                {
                    sbdResult.Append("(NIL NIL ").Append(NString(strAddress.Substring(0, intColon).Trim())).Append(" NIL)");
                    strAddress = strAddress.Substring(intColon + 1).Trim();
                }
                bool blnGroupEnd = strAddress.EndsWith(";");
                strAddress = strAddress.TrimEnd(';').Trim();
                if (strAddress.Length > 0)
                {
                    string strName = null;
                    string strSpec = strAddress;
                    int intAngle = strAddress.LastIndexOf('<');
                    if (intAngle >= 0)
                    {
                        strName = strAddress.Substring(0, intAngle).Trim();
                        if (strName.Length >= 2 && strName[0] == '"' && strName[strName.Length - 1] == '"') strName = strName.Substring(1, strName.Length - 2).Replace("\\\"", "\"").Replace("\\\\", "\\");
                        if (strName.Length == 0) strName = null;
                        strSpec = strAddress.Substring(intAngle + 1).TrimEnd('>').Trim();
                    }
                    int intComment = strSpec.IndexOf('(');
                    if (intComment >= 0) strSpec = strSpec.Substring(0, intComment).Trim();
                    int intAt = strSpec.LastIndexOf('@');
                    string strMailbox = intAt < 0 ? strSpec : strSpec.Substring(0, intAt);
                    string strHost = intAt < 0 ? "" : strSpec.Substring(intAt + 1);
                    sbdResult.Append("(").Append(NString(strName)).Append(" NIL ").Append(NString(strMailbox)).Append(" ").Append(NString(strHost)).Append(")");
                }
                if (blnGroupEnd) sbdResult.Append("(NIL NIL NIL NIL)");
            }
            return sbdResult.Length == 0 ? "NIL" : "(" + sbdResult + ")";
        }

        /// <summary>The colon that opens a group ("name: a@b, c@d;"): unquoted, before any '&lt;' and '@'; -1 if none.</summary>
        private static int GroupColon(string address)
        {
            bool blnQuoted = false;
            for (int i = 0; i < address.Length; i++)
            {
                char chr = address[i];
                if (chr == '"') blnQuoted = !blnQuoted;
                else if (!blnQuoted && (chr == '<' || chr == '@')) return -1;
                else if (!blnQuoted && chr == ':') return i;
            }
            return -1;
        }

        /// <summary>Splits at commas that are outside quotes, angle brackets and comments.</summary>
        private static List<string> SplitAddresses(string value)
        {
            List<string> lstResult = new List<string>();
            StringBuilder sbdItem = new StringBuilder();
            bool blnQuoted = false;
            int intDepth = 0;
            foreach (char chr in value)
            {
                if (chr == '"') blnQuoted = !blnQuoted;
                else if (!blnQuoted && (chr == '<' || chr == '(')) intDepth++;
                else if (!blnQuoted && (chr == '>' || chr == ')') && intDepth > 0) intDepth--;
                if (chr == ',' && !blnQuoted && intDepth == 0)
                {
                    lstResult.Add(sbdItem.ToString());
                    sbdItem.Clear();
                }
                else
                {
                    sbdItem.Append(chr);
                }
            }
            lstResult.Add(sbdItem.ToString());
            return lstResult.FindAll(strItem => strItem.Trim().Length > 0);
        }

        /// <summary>A quoted string, or a literal when the text has line breaks, quotes of its own or non-ASCII characters.</summary>
        public static string Quote(string value)
        {
            foreach (char chr in value)
            {
                if (chr < 32 || chr > 126) return "{" + Encoding.UTF8.GetByteCount(value) + "}\r\n" + value;
            }
            return "\"" + value.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
        }

        public static string NString(string value)
        {
            return value == null ? "NIL" : Quote(value);
        }

        private static int IndexOf(byte[] data, string pattern, int start, int end)
        {
            for (int i = start; i <= end - pattern.Length; i++)
            {
                if (StartsWith(data, pattern, i, end)) return i;
            }
            return -1;
        }

        private static bool StartsWith(byte[] data, string pattern, int start, int end)
        {
            if (end - start < pattern.Length) return false;
            for (int i = 0; i < pattern.Length; i++)
            {
                if (data[start + i] != pattern[i]) return false;
            }
            return true;
        }
    }
}
