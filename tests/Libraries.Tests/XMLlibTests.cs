using XMLlib;
using Xunit;

namespace Libraries.Tests
{
    public class XMLlibTests
    {
        [Fact]
        public void RecordBuiltByXMLclassParsesBack()
        {
            XMLclass objXML = new XMLclass();
            objXML.BeginRecord();
            objXML.BeginBlock("po_sync");
            objXML.BeginBlock("transaction", "type", "add_message");
            objXML.AddElement("mid", "ABC123DEF456");
            objXML.AddElement("subject", "Weekly net report");
            objXML.AddElement("size", "4096");
            objXML.AddElement("note", "Q&A <net>");
            objXML.EndBlock();
            objXML.EndBlock();
            string strXml = objXML.EndRecord();

            XMLelement objRoot = new XMLclass().Parse(strXml);
            Assert.Equal("po_sync", objRoot.strName);
            XMLelement objBlock = objRoot.Find("transaction");
            Assert.NotNull(objBlock);
            Assert.Equal("ABC123DEF456", objBlock.ValueOf("mid"));
            Assert.Equal("Weekly net report", objBlock.ValueOf("subject"));
            Assert.Equal(4096, objBlock.dblValueOf("size", 0));
            Assert.Equal("Q&A <net>", objBlock.ValueOf("note"));
            Assert.Equal("none", objBlock.ValueOf("missing", "none"));
        }

        [Fact]
        public void QuotesCharactersOutsideTheBasicPlaneAndCdataParseBack()
        {
            XMLclass objXML = new XMLclass();
            objXML.BeginRecord();
            objXML.BeginBlock("po_sync");
            objXML.BeginBlock("transaction", "type", "say \"hi\"");
            objXML.AddElement("subject", "smile \U0001F600 and \u0101");
            objXML.EndBlock();
            objXML.EndBlock();
            XMLelement objRoot = new XMLclass().Parse(objXML.EndRecord());
            Assert.Equal("say \"hi\"", objRoot.AttributeOf("transaction", "type"));
            Assert.Equal("smile \U0001F600 and \u0101", objRoot.Find("transaction").ValueOf("subject"));

            // CDATA is kept as text is.
            Assert.Equal(new XMLclass().Parse("<note>a&lt;b</note>").ValueOf(), new XMLclass().Parse("<note><![CDATA[a<b]]></note>").ValueOf());
        }
    }
}
