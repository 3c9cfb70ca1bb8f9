/*
 * Turns XML text into a tree of XMLelement and XMLattribute objects, and builds XML text by
 * appending indented lines to a buffer. Parse2 and Parse both read nodes with XmlReader. Parse2
 * rebuilds nesting from each node's reported depth and keeps a stack of parents. Parse counts open
 * elements itself and keeps a stack of ancestors. The writing methods share sbdXml, intLevel,
 * stackBlockName and strCurrentBlock, so BeginRecord must run first to create them, and each
 * BeginBlock needs a matching EndBlock. Values are escaped by CleanArgument on the way out and
 * stripped of control characters by CleanValue on the way in.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.IO;

namespace XMLlib
{

    public class XMLclass
    {
        /// <summary>
        /// Output buffer for the writing methods; it is created by BeginRecord and every
        /// Add/Set/Block call appends to it.
        /// </summary>
        private StringBuilder sbdXml;
        /// <summary>
        /// Current write nesting level: BeginBlock raises it, EndBlock lowers it, and LevelSpaces
        /// multiplies it by intIndent.
        /// </summary>
        private int intLevel;
        /// <summary>
        /// Names of the enclosing blocks, pushed by BeginBlock so that EndBlock can restore the
        /// outer block's name after closing the inner one.
        /// </summary>
        private Stack<string> stackBlockName;
        private int intIndent = 2;            // Indent 2 spaces
        /// <summary>
        /// Name of the innermost open block, which EndBlock uses to write the closing tag.
        /// </summary>
        private string strCurrentBlock = "";
        /// <summary>
        /// Holds whatever was last passed to SetDebugInfo, returned by GetDebugInfo.
        /// </summary>
        private string strDebugInfo = "";

        #region SEARCH------------------------------------- PARSING
        //===========================================================================
        ///  <summary>
        ///  Parse xml text into nodes (recursively) 
        ///  </summary>
        ///  <param name="strXml"></param>
        ///  <returns>instance of XMLelement</returns>
        //===========================================================================
        public XMLelement Parse2(string strXml, bool blnRemoveCrLf = true)
        {
            // Despite its name, elmRoot is used below as the current parent and changes as the
            // parse descends; elmBase keeps the document element.
            XMLelement elmRoot = null;    // XML Document
            XMLelement elmBase = null;    // XML Document
            XMLelement elmLast;           // Current Element
            XMLelement elmNew;            // New Element
            XMLattribute attrNew;         // New Attribute

            int intAttr;
            int intDepth;

            Boolean blnExitLoop = false;
            Boolean blnReturn;

            int intNode = 0;

            // Parents saved when the parse descends one level, popped again when a shallower
            // element appears.
            Stack<XMLelement> stackParent = new Stack<XMLelement>();

            StringReader strReader = new StringReader(strXml);
            XmlReaderSettings settings = new XmlReaderSettings();
            // DTDs are processed, and with no XmlResolver no external resources are fetched.
            settings.DtdProcessing = DtdProcessing.Parse;
            settings.XmlResolver = null;
            XmlReader xmlRead = XmlReader.Create(strReader, settings);

            elmRoot = null;
            elmLast = null;

            // Loop through all entries in xml file
            while (!blnExitLoop)
            {
                blnReturn = true;
                // An exception from Read is swallowed and the loop tries the next Read.
                try { blnReturn = xmlRead.Read(); }

                // Corrupt file
                catch (Exception e) { continue; }
                // Read returns false at the end of input, which ends the loop.
                if (blnReturn == false) { break; }
                intNode++;
                // The document element has depth 0, its children depth 1, and so on.
                intDepth = xmlRead.Depth;

                switch (xmlRead.NodeType)
                {
                    case XmlNodeType.Element:

                        // New element
                        elmNew = new XMLelement();
                        elmNew.strName = xmlRead.Name;
                        elmNew.intDepth = intDepth;
                        for (intAttr = 0;
                            intAttr < xmlRead.AttributeCount;
                            intAttr++)
                        {
                            // Moving onto the attribute makes Name and Value report the attribute
                            // instead of the element.
                            xmlRead.MoveToAttribute(intAttr);
                            attrNew = new XMLattribute();
                            attrNew.strName = xmlRead.Name;
                            attrNew.strValue = xmlRead.Value;
                            elmNew.lstAttributes.Add(attrNew);
                        }

                        // First element will be the root
                        if (elmRoot == null)
                        {
                            // The first element becomes both the current parent and the value
                            // returned at the end.
                            elmRoot = elmNew;
                            elmBase = elmNew;
                        }

                        // Compare the depths
                        else
                        {
                            // A node deeper than one below the current parent is a child of the
                            // last element, so that element becomes the parent. For
                            // <a><b><c/></b></a>, c at depth 2 exceeds a's 0+1, so a is pushed and
                            // b becomes the parent.
                            if (intDepth > elmRoot.intDepth + 1)
                            {
                                stackParent.Push(elmRoot);
                                elmRoot = elmLast;
                            }
                            else
                            {
                                // A shallower node pops parents until the current one sits one
                                // level above it. A sibling of b at depth 1 after c pops back to
                                // a, since 1 < 1 is false once a is the parent.
                                while (intDepth < elmRoot.intDepth + 1 && stackParent.Count > 0)
                                {
                                    elmRoot = stackParent.Pop();
                                }
                            }
                        }

                        // Add new element as child of root element
                        if (elmNew != elmRoot)
                        {
                            // Skipped only for the first element, so the root is never added as
                            // its own child.
                            elmRoot.lstElements.Add(elmNew);
                        }

                        // Set current element as last element
                        elmLast = elmNew;
                        break;

                    // Text in node
                    case XmlNodeType.Text:
                        // Text is stored on the element most recently started and replaces any
                        // earlier text on it; CDATA nodes are not taken here.
                        elmLast.strValue = CleanValue(xmlRead.Value, blnRemoveCrLf);
                        break;

                    // End tags need no action here, because nesting comes from Depth.
                    case XmlNodeType.EndElement:
                        break;
                }
            }
            // Null if no element was read.
            return elmBase;
        }

        //===========================================================================
        ///  <summary>
        ///  New faster parsing algorithm, does not use xmlreader
        ///  </summary>
        //===========================================================================
        public XMLelement Parse(string strXml, bool blnRemoveCrLf = true)
        {
            XMLelement elmBase = null;    // XML Document
            XMLelement elmNew;            // New Element

            XMLattribute attrNew;         // New Attribute

            Boolean blnExitLoop = false;
            // Ancestors of the current element (elmBase); its count stays one below intDepth while
            // the parse is inside the document element.
            Stack<XMLelement> stackElements = new Stack<XMLelement>();

            // Number of open elements; returning to 0 means the document element has closed.
            int intDepth = 0;
            int intNodes = 0;
            bool blnRead = true;
            bool blnIsEmptyElement = false;

            StringReader strReader = new StringReader(strXml);
            XmlReaderSettings settings = new XmlReaderSettings();
            settings.DtdProcessing = DtdProcessing.Parse;
            settings.XmlResolver = null;
            // With character checking off, the reader does not reject characters outside the XML
            // range; CleanValue later drops control characters.
            settings.CheckCharacters = false;
            XmlReader xmlRead = XmlReader.Create(strReader, settings);

            elmBase = null;

            // Loop through all entries in xml file
            while (!blnExitLoop)
            {

                // Read error check
                blnRead = true;
                // Any read error ends parsing, keeping the tree built so far; the loop after the
                // switch unwinds to the outermost element.
                try { blnRead = xmlRead.Read(); }
                catch { blnRead = false; }
                if (!blnRead) { break; }
                intNodes++;

                switch (xmlRead.NodeType)
                {
                    case XmlNodeType.Element:
                        intDepth++;

                        // Create new element
                        elmNew = new XMLelement();

                        // Add element to previous element
                        if (elmBase != null)
                        {
                            // The new element joins its parent, and the parent is saved so the
                            // matching end tag can return to it.
                            elmBase.lstElements.Add(elmNew);
                            stackElements.Push(elmBase);
                        }

                        // Set new element as base element for next
                        elmBase = elmNew;

                        // Set name of new element
                        elmBase.strName = xmlRead.Name;

                        // Add attributes
                        blnIsEmptyElement = xmlRead.IsEmptyElement;
                        for (int intAttr = 0; intAttr < xmlRead.AttributeCount; intAttr++)
                        {
                            xmlRead.MoveToAttribute(intAttr);
                            attrNew = new XMLattribute();
                            attrNew.strName = xmlRead.Name;
                            attrNew.strValue = xmlRead.Value;
                            elmBase.lstAttributes.Add(attrNew);
                        }

                        // Auto end element if empty element
                        if (blnIsEmptyElement)
                        {
                            // A self-closing element yields no EndElement node, so it is closed
                            // here. For <a><b/></a>, depth goes 1, 2, back to 1, and a is popped
                            // as current again.
                            intDepth--;
                            // If the self-closing element was the document element itself, parsing
                            // stops with elmBase still on it.
                            if (intDepth <= 0) { blnExitLoop = true; }
                            else { elmBase = stackElements.Pop();  }
                        }
                        break;

                    // End element
                    case XmlNodeType.EndElement:
                        // At depth 0 the document element has closed; elmBase is left pointing at
                        // it and is returned.
                        intDepth--;
                        if (intDepth <= 0) { blnExitLoop = true; }
                        else { elmBase = stackElements.Pop(); }
                        break;

                    // Text in node
                    case XmlNodeType.Text:
                    case XmlNodeType.CDATA:
                        // Pieces are concatenated, so <a>x<![CDATA[y]]></a> gives a value of "xy";
                        // text after a child's end tag goes to the restored parent.
                        elmBase.strValue += CleanValue(xmlRead.Value, blnRemoveCrLf);
                        break;
                }
            }

            // Check if depth not okay, terminate the rest
            while (intDepth > 0 && stackElements.Count > 0)
            {
                intDepth--;
                elmBase = stackElements.Pop();
            }

            // Null when no element was read.
            return elmBase;
        }
        #endregion

        #region XML SAVE
        //===========================================================================
        ///  <summary>
        ///  Begin new xml document
        ///  </summary>
        //===========================================================================
        public void BeginRecord(int intIndentArg = 2)
        {
            // Resets all writer state, so a new document can be started on the same instance.
            strCurrentBlock = "";
            intIndent = intIndentArg;
            sbdXml = new StringBuilder();
            stackBlockName = new Stack<string>();
            // The declaration is always the first line of the buffer.
            sbdXml.AppendLine(@"<?xml version=""1.0""?>");
            intLevel = 0;
        }

        //===========================================================================
        ///  <summary>
        ///  XML document size
        ///  </summary>
        //===========================================================================
        public int Size()
        {
            // Counts characters of the text built so far, not encoded bytes.
            return sbdXml.ToString().Length;
        }

        //===========================================================================
        ///  <summary>
        ///  End and return new xml document
        ///  </summary>
        //===========================================================================
        public string EndRecord()
        {
            // Open blocks are not closed and the buffer is not reset, so later calls keep
            // appending to the same text.
            return sbdXml.ToString();
        }
        //===========================================================================
        ///  <summary>
        ///  Begin new block
        ///  </summary>
        //===========================================================================
        public void BeginBlock(string strElementName, string strAttributeName = "", string strAttributeValue = "")
        {
            // The outer block's name is saved before being replaced; the first call pushes the
            // empty string.
            stackBlockName.Push(strCurrentBlock);
            strCurrentBlock = strElementName;
            sbdXml.Append(LevelSpaces() + "<" + strElementName);
            // At most one attribute; an empty attribute name means none is written.
            if (strAttributeName != "")
            {
                // CleanArgument escapes &, < and > and non-ASCII characters first, then quotes
                // become &quot; so the value can sit inside double quotes. Element and attribute
                // names are not escaped.
                sbdXml.Append(" " + strAttributeName + @"=""" + CleanArgument(strAttributeValue).Replace("\"", "&quot;") + @"""");
            }
            sbdXml.AppendLine(">");
            // Children of this block are indented one level further.
            intLevel++;
        }

        //===========================================================================
        ///  <summary>
        ///  End a block
        ///  </summary>
        //===========================================================================
        public void EndBlock()
        {
            // The level is lowered before LevelSpaces, so the closing tag lines up with its
            // opening tag.
            intLevel--;
            sbdXml.AppendLine(LevelSpaces() + "</" + strCurrentBlock + ">");
            // Popping the empty string pushed by the outermost BeginBlock leaves strCurrentBlock
            // empty after the last block closes.
            if (stackBlockName.Count() > 0)
            {
                strCurrentBlock = stackBlockName.Pop();
            }
        }

        //===========================================================================
        ///  <summary>
        ///  Set value of a block
        ///  </summary>
        //===========================================================================
        public void SetValue(string strValue)
        {
            // Written on its own line without indentation; line breaks in the value are kept,
            // since CleanArgument keeps CR and LF by default.
            sbdXml.AppendLine(CleanArgument(strValue));
        }

        //===========================================================================
        ///  <summary>
        ///  Add an element of current block, null resut in no element
        ///  </summary>
        //===========================================================================
        public void AddElement(string strElementName, string strValue)
        {
            // Only null suppresses the element; an empty string still writes <name></name>.
            if (strValue != null)
            {
                sbdXml.AppendLine(
                LevelSpaces() + "<" + strElementName + ">" +
                CleanArgument(strValue) +
                "</" + strElementName + ">");
            }
        }

        //===========================================================================
        ///  <summary>
        ///  Add an element of current block, null or empty in no element, 
        ///    if not empty
        ///  </summary>
        //===========================================================================
        public void AddOptionalElement(string strElementName, string strValue)
        {
            // Both null and empty strings suppress the element.
            if (strValue != null && strValue != "")
            {
                sbdXml.AppendLine(
                LevelSpaces() + "<" + strElementName + ">" +
                CleanArgument(strValue) +
                "</" + strElementName + ">");
            }
        }
        #endregion

        #region XML CLEANING
        //===========================================================================
        ///  <summary>
        ///  Internal function, resolve level indenting
        ///  </summary>
        //===========================================================================
        private string LevelSpaces()
        {
            // E.g. intIndent 2 at level 3 gives 6 spaces.
            if (intLevel == 0) { return ""; }
            return new string(' ', intIndent * intLevel);
        }

        //===========================================================================
        ///  <summary>
        ///  Internal function, clean node value from xml reader
        ///  </summary>
        //===========================================================================
        private string CleanValue(string strInput, bool blnRemoveCrLf = true)
        {
            StringBuilder tmpOutput = new StringBuilder();
            for (int intIndex = 0; intIndex < strInput.Length; intIndex++)
            {
                char chrChar = strInput[intIndex];
                // The reader has already turned entities back into characters, so they stay as they are.
                if (chrChar == '\n')
                {
                    // LF is dropped when blnRemoveCrLf is true; otherwise it becomes
                    // Environment.NewLine. CR is always dropped, so CRLF becomes a single newline.
                    if (!blnRemoveCrLf) { tmpOutput.AppendLine(); }
                }
                else if (chrChar == '\r')
                {
                }
                else if (Char.IsControl(chrChar))
                {
                    // Skip control characters
                }
                else
                {
                    // Tabs are not kept, because Char.IsControl matches them in the branch above.
                    tmpOutput.Append(chrChar);    // Add char
                }
            }
            return tmpOutput.ToString();
        }

        //===========================================================================
        ///  <summary>
        ///  Internal function, clean value given as argument
        ///  </summary>
        //===========================================================================
        private string CleanArgument(string strInput, bool blnRemoveCrLf = false)
        {
            StringBuilder tmpOutput = new StringBuilder();
            for (int intIndex = 0; intIndex < strInput.Length; intIndex++)
            {
                char chrChar = strInput[intIndex];
                // Each character is examined once, so an escaped & is never escaped again.
                if (chrChar == '&')
                {
                    tmpOutput.Append("&amp;");
                }
                else if (chrChar == '<')
                {
                    tmpOutput.Append("&lt;");
                }
                else if (chrChar == '>')
                {
                    tmpOutput.Append("&gt;");
                }
                else if (chrChar == '\n')
                {
                    if (!blnRemoveCrLf) { tmpOutput.Append('\n'); }
                }
                else if (chrChar == '\r')
                {
                    if (!blnRemoveCrLf) { tmpOutput.Append('\r'); }
                }
                else if (chrChar == '\t')
                {
                    // A tab written as a character reference survives XML attribute-value
                    // normalization, which would turn a literal tab into a space.
                    tmpOutput.Append("&#9;");
                }
                else if (!Char.IsSurrogate(chrChar) && (chrChar > 127 || Char.IsControl(chrChar)))
                {
                    // Non-ASCII and control characters become decimal references, e.g. 'é' (233)
                    // becomes "&#233;". Surrogate halves are passed through unchanged so pairs
                    // stay together.
                    tmpOutput.Append("&#" + ((int)chrChar) + ";");
                }
                else
                {
                    tmpOutput.Append(chrChar);
                }
            }
            // TrimEnd with an empty array trims whitespace, so trailing spaces and line breaks are
            // removed: "abc \n" becomes "abc".
            return tmpOutput.ToString().TrimEnd(new char[] { });
        }

        //===========================================================================
        ///  <summary>
        ///  Internal function, store debug information
        ///  </summary>
        //===========================================================================
        private void SetDebugInfo(string strDebugArg = "")
        {
            // Overwrites any earlier debug text; an empty argument clears it.
            strDebugInfo = strDebugArg;
        }

        //===========================================================================
        ///  <summary>
        ///  Get debug information from various nasty functions
        ///  </summary>
        //===========================================================================
        public string GetDebugInfo()
        {
            return strDebugInfo;
        }
        #endregion

    }
}
