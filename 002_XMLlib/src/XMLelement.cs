using System;
using System.Collections.Generic;
using System.Linq;

namespace XMLlib
{
    public class XMLelement
    {
        public string strName;
        public List<XMLattribute> lstAttributes;
        public string strValue;
        public List<XMLelement> lstElements;
        public int intDepth;

        public XMLelement()
        {
            strName = "";
            lstAttributes = new List<XMLattribute>();
            strValue = "";
            lstElements = new List<XMLelement>();
            intDepth = 0;
        }

        public XMLelement Find(string strName)
        {
            foreach (XMLelement elm in lstElements)
            {
                if (elm.strName == strName) { return elm; }
            }
            return null;
        }

        //===========================================================================
        ///  <summary>
        ///  Get child elements
        ///  </summary>
        //===========================================================================
        public List<XMLelement> Elements(string strName = "")
        {
            if (lstElements == null)
            {
                return new List<XMLelement>();
            }
            if (strName == "") { return lstElements; }
            List<XMLelement> lstFound = new List<XMLelement>();
            foreach (XMLelement elm in lstElements)
            {
                if (elm.strName == strName) { lstFound.Add(elm); }
            }
            return lstFound;
        }

        //===========================================================================
        ///  <summary>
        ///  Get value from a named element and a named argument
        ///  </summary>
        ///  <param name="strElementName"></param>
        ///  <param name="strAttributeName"></param>
        ///  <returns>if found element with attribute return attribute 
        ///     value, otherwise return strDefValue </returns>
        //===========================================================================
        public string AttributeOf(string strElementName, string strAttributeName, string strDefValue = "")
        {
            XMLelement elm = Find(strElementName);
            if (elm == null) { return strDefValue; }
            foreach (XMLattribute attr in elm.lstAttributes)
            {
                if (attr.strName == strAttributeName) { return attr.strValue; }
            }
            return strDefValue;

        }
        //===========================================================================
        ///  <summary>
        ///  Get value from a named element
        ///  </summary>
        ///  <param name="strElementName"></param>
        ///  <returns> if found element with value return value, otherwise 
        ///    return strDefValue</returns>
        //===========================================================================
        public string ValueOf(string strElementName = "", string strDefValue = "")
        {
            if (strElementName == "") { return strValue; }
            XMLelement elm = Find(strElementName);
            if (elm == null) { return strDefValue; }
            return elm.strValue;
        }
        //===========================================================================

        ///  <summary>
        ///  Get Value from a named element and convert to int
        ///  </summary>
        ///  <param name="strElementName"></param>
        ///  <returns> if found element with value return value converted to int, 
        ///    otherwise return intDefValue </returns>
        //===========================================================================
        public int intValueOf(string strElementName = "", int intDefValue = 0)
        {
            if (strElementName == "")
            {
                try
                {
                    return Convert.ToInt32(strValue);
                }
                catch
                {
                    return intDefValue;
                }
            }
            else
            {
                XMLelement elm = Find(strElementName);
                if (elm == null) { return intDefValue; }
                try
                {
                    return Convert.ToInt32(elm.strValue);
                }
                catch
                {
                    return intDefValue;
                }
            }
        }

        //===========================================================================
        ///  <summary>
        ///  Get Value from a named element and convert to double
        ///  </summary>
        ///  <param name="strElementName"></param>
        ///  <returns> if found element with value return value converted to double, 
        ///    otherwise return dblDefValue </returns>
        //===========================================================================
        public double dblValueOf(string strElementName = "", double dblDefValue = 0.0)
        {
            string strDecimal = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.
            NumberDecimalSeparator;

            if (strElementName == "")
            {
                try
                {
                    string strValue2 = strValue.Replace(",", strDecimal);
                    strValue2 = strValue2.Replace(".", strDecimal);
                    return Convert.ToDouble(strValue2);
                }
                catch
                {
                    return dblDefValue;
                }
            }
            else
            {
                XMLelement elm = Find(strElementName);
                if (elm == null) { return dblDefValue; }
                try
                {
                    string strValue = elm.strValue.Replace(".", strDecimal);
                    strValue = strValue.Replace(",", strDecimal);
                    return Convert.ToDouble(strValue);
                }
                catch
                {
                    return dblDefValue;
                }
            }
        }

        //===========================================================================
        ///  <summary>
        ///  Get Value from a named element and convert to bool
        ///  </summary>
        ///  <param name="strElementName"></param>
        ///  <returns> if found element with value return value converted to bool, 
        ///    otherwise blnDefValue </returns>
        //===========================================================================
        public bool blnValueOf(string strElementName = "", bool blnDefValue = false)
        {
            if (strElementName == "")
            {
                try
                {
                    return Convert.ToBoolean(strValue);
                }
                catch
                {
                    return blnDefValue;
                }
            }
            else
            {
                XMLelement elm = Find(strElementName);
                if (elm == null) { return blnDefValue; }
                try
                {
                    return Convert.ToBoolean(elm.strValue);
                }
                catch
                {
                    return blnDefValue;
                }
            }
        }
    }
    public class XMLattribute
    {
        public string strName;
        public string strValue;
        public XMLattribute()
        {
            strName = "";
            strValue = "";
        }
    }
}
