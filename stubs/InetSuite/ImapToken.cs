// Replacement for the IMAP server component library, written for this project: one parsed
// element of an IMAP command (atom, quoted string or literal, parenthesized list) and the parser
// that splits a command line into them (RFC 3501 9).
using System;
using System.Collections.Generic;
using System.Text;

namespace CleverComponents.InetSuite
{
    internal enum ImapTokenKind
    {
        Atom,
        String,
        List
    }

    internal class ImapToken
    {
        public ImapTokenKind Kind;
        public string Text = "";
        /// <summary>The raw octets of a literal, otherwise null.</summary>
        public byte[] Bytes;
        public List<ImapToken> Items;

        public bool IsAtom(string text)
        {
            return Kind == ImapTokenKind.Atom && string.Equals(Text, text, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>Writes the token back in command syntax (literals as quoted strings).</summary>
        public override string ToString()
        {
            switch (Kind)
            {
                case ImapTokenKind.Atom:
                    return Text;
                case ImapTokenKind.String:
                    return "\"" + Text.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
                default:
                    return "(" + Join(Items) + ")";
            }
        }

        public static string Join(List<ImapToken> tokens)
        {
            List<string> lstParts = new List<string>();
            foreach (ImapToken objToken in tokens) lstParts.Add(objToken.ToString());
            return string.Join(" ", lstParts);
        }

        /// <summary>
        /// Splits a command. Each "{n}" in the text takes the next entry of literals. An atom keeps
        /// a bracketed part whole, so BODY[HEADER.FIELDS (FROM)]&lt;0.10&gt; is one token.
        /// </summary>
        public static List<ImapToken> Parse(string text, List<byte[]> literals)
        {
            int intPos = 0;
            int intLiteral = 0;
            List<ImapToken> lstTokens = ParseList(text, literals, ref intPos, ref intLiteral, false);
            if (intPos < text.Length) throw new FormatException("Unbalanced parenthesis");
            return lstTokens;
        }

        private static List<ImapToken> ParseList(string text, List<byte[]> literals, ref int pos, ref int literal, bool inList)
        {
            List<ImapToken> lstTokens = new List<ImapToken>();
            while (true)
            {
                while (pos < text.Length && text[pos] == ' ') pos++;
                if (pos >= text.Length)
                {
                    if (inList) throw new FormatException("Missing closing parenthesis");
                    return lstTokens;
                }
                char chr = text[pos];
                if (chr == ')')
                {
                    if (!inList) return lstTokens;
                    pos++;
                    return lstTokens;
                }
                if (chr == '(')
                {
                    pos++;
                    lstTokens.Add(new ImapToken { Kind = ImapTokenKind.List, Items = ParseList(text, literals, ref pos, ref literal, true) });
                }
                else if (chr == '"')
                {
                    StringBuilder sbdValue = new StringBuilder();
                    pos++;
                    while (true)
                    {
                        if (pos >= text.Length) throw new FormatException("Unterminated quoted string");
                        chr = text[pos++];
                        if (chr == '"') break;
                        if (chr == '\\' && pos < text.Length) chr = text[pos++];
                        sbdValue.Append(chr);
                    }
                    lstTokens.Add(new ImapToken { Kind = ImapTokenKind.String, Text = sbdValue.ToString() });
                }
                else if (chr == '{')
                {
                    int intEnd = text.IndexOf('}', pos);
                    if (intEnd < 0 || literal >= literals.Count) throw new FormatException("Bad literal");
                    byte[] bytValue = literals[literal++];
                    pos = intEnd + 1;
                    lstTokens.Add(new ImapToken { Kind = ImapTokenKind.String, Bytes = bytValue, Text = Encoding.UTF8.GetString(bytValue) });
                }
                else
                {
                    int intStart = pos;
                    while (pos < text.Length && text[pos] != ' ' && text[pos] != '(' && text[pos] != ')')
                    {
                        if (text[pos] == '[')
                        {
                            int intClose = text.IndexOf(']', pos);
                            if (intClose < 0) throw new FormatException("Missing ]");
                            pos = intClose;
                        }
                        pos++;
                    }
                    lstTokens.Add(new ImapToken { Kind = ImapTokenKind.Atom, Text = text.Substring(intStart, pos - intStart) });
                }
            }
        }
    }
}
