// Replacement for the outside library EVTARO.ValidXML: the tax authority's schemas are not here, so it
// checks only that the XML is well formed.
using System;
using System.Xml;

namespace EVTARO.ValidXML
{
    public class clsValidXML
    {
        public static bool ValidationXML(string sXml, ref string sError)
        {
            try
            {
                new XmlDocument().LoadXml(sXml);
                return true;
            }
            catch (Exception ex)
            {
                sError = "XML không hợp lệ: " + ex.Message;
            }
            return false;
        }
    }
}
