using System;
using System.Xml;

namespace XmlParsers
{
    /// <summary>
    /// Reads the server's XML replies into result objects; every method returns a result and never
    /// throws.
    /// </summary>
    internal class ResponseParser
    {
	
        /// <summary>
        /// Return code and message are always read; the four fields are read only when the code
        /// matches the success value.
        /// </summary>
        public static BasicResponse ParseBasicResponse(string e)
        {
            BasicResponse h = new BasicResponse();
            try
            {
                XmlDocument o = new XmlDocument();
                // With no resolver, LoadXml never fetches external DTDs or entities the reply
                // refers to.
                o.XmlResolver = null;
                o.LoadXml(e);
                // A missing node makes SelectSingleNode return null, so InnerText throws and the
                // catch below handles it.
                h.SetReturnCode(o.SelectSingleNode(Resources2.LocalStrings.GetString(0)).InnerText.Trim());
                h.SetReturnMessage(o.SelectSingleNode(Resources2.LocalStrings.GetString(50)).InnerText.Trim());
                // Equals is ordinal and exact, so the code must match after Trim, with no case
                // folding.
                if(h.GetReturnCode().Equals(Resources2.LocalStrings.GetString(98)))
                {
                    h.SetField1(o.SelectSingleNode(Resources2.LocalStrings.GetString(104)).InnerText.Trim());
                    h.SetField2(o.SelectSingleNode(Resources2.LocalStrings.GetString(148)).InnerText.Trim());
                    h.SetField3(o.SelectSingleNode(Resources2.LocalStrings.GetString(200)).InnerText.Trim());
                    h.SetField4(o.SelectSingleNode(Resources2.LocalStrings.GetString(248)).InnerText.Trim());
                }
            }
            catch(Exception u)
            {
                // On any failure the exception text replaces the message, but fields already set
                // stay set, so callers must check the return code and not field emptiness.
                h.SetReturnMessage(u.Message);
            }
            return h;
        }
	

        /// <summary>
        /// Same flow as ParseBasicResponse, with seven fields on success.
        /// </summary>
        public static DetailedResponse ParseDetailedResponse(string e)
        {
            DetailedResponse h = new DetailedResponse();
            try
            {
                XmlDocument o = new XmlDocument();
                o.XmlResolver = null;
                o.LoadXml(e);
                h.SetReturnCode(o.SelectSingleNode(Resources2.LocalStrings.GetString(0)).InnerText.Trim());
                h.SetReturnMessage(o.SelectSingleNode(Resources2.LocalStrings.GetString(50)).InnerText.Trim());
                if(h.GetReturnCode().Equals(Resources2.LocalStrings.GetString(98)))
                {
                    h.SetField1(o.SelectSingleNode(Resources2.LocalStrings.GetString(296)).InnerText.Trim());
                    h.SetField2(o.SelectSingleNode(Resources2.LocalStrings.GetString(340)).InnerText.Trim());
                    h.SetField3(o.SelectSingleNode(Resources2.LocalStrings.GetString(388)).InnerText.Trim());
                    h.SetField4(o.SelectSingleNode(Resources2.LocalStrings.GetString(434)).InnerText.Trim());
                    h.SetField5(o.SelectSingleNode(Resources2.LocalStrings.GetString(482)).InnerText.Trim());
                    h.SetField6(o.SelectSingleNode(Resources2.LocalStrings.GetString(530)).InnerText.Trim());
                    h.SetField7(o.SelectSingleNode(Resources2.LocalStrings.GetString(576)).InnerText.Trim());
                }
            }
            catch(Exception u)
            {
                h.SetReturnMessage(u.Message);
            }
            return h;
        }
	

        /// <summary>
        /// Same flow as ParseBasicResponse, with eight fields on success.
        /// </summary>
        public static ExtendedResponse ParseExtendedResponse(string e)
        {
            ExtendedResponse h = new ExtendedResponse();
            try
            {
                XmlDocument o = new XmlDocument();
                o.XmlResolver = null;
                o.LoadXml(e);
                h.SetReturnCode(o.SelectSingleNode(Resources2.LocalStrings.GetString(0)).InnerText.Trim());
                h.SetReturnMessage(o.SelectSingleNode(Resources2.LocalStrings.GetString(50)).InnerText.Trim());
                if(h.GetReturnCode().Equals(Resources2.LocalStrings.GetString(98)))
                {
                    h.SetField1(o.SelectSingleNode(Resources2.LocalStrings.GetString(624)).InnerText.Trim());
                    h.SetField2(o.SelectSingleNode(Resources2.LocalStrings.GetString(660)).InnerText.Trim());
                    h.SetField3(o.SelectSingleNode(Resources2.LocalStrings.GetString(704)).InnerText.Trim());
                    h.SetField4(o.SelectSingleNode(Resources2.LocalStrings.GetString(746)).InnerText.Trim());
                    h.SetField5(o.SelectSingleNode(Resources2.LocalStrings.GetString(792)).InnerText.Trim());
                    h.SetField6(o.SelectSingleNode(Resources2.LocalStrings.GetString(828)).InnerText.Trim());
                    h.SetField7(o.SelectSingleNode(Resources2.LocalStrings.GetString(874)).InnerText.Trim());
                    h.SetField8(o.SelectSingleNode(Resources2.LocalStrings.GetString(920)).InnerText.Trim());
                }
            }
            catch(Exception u)
            {
                h.SetReturnMessage(u.Message);
            }
            return h;
        }
	

        /// <summary>
        /// On success each child of the list node becomes one item, in document order.
        /// </summary>
        public static FileListResponse ParseItemListResponse(string e)
        {
            FileListResponse h = new FileListResponse();
            try
            {
                XmlDocument o = new XmlDocument();
                o.XmlResolver = null;
                o.LoadXml(e);
                h.SetReturnCode(o.SelectSingleNode(Resources2.LocalStrings.GetString(0)).InnerText.Trim());
                h.SetReturnMessage(o.SelectSingleNode(Resources2.LocalStrings.GetString(50)).InnerText.Trim());
                if(h.GetReturnCode().Equals(Resources2.LocalStrings.GetString(98)))
                {
                    // If the list node is absent, u is null and the loop throws into the catch.
                    XmlNode u = o.SelectSingleNode(Resources2.LocalStrings.GetString(966));
                    ResponseItem w;
                    // Every child node is treated as an item, so a comment or whitespace node
                    // inside the list also runs the item lookups and can end parsing.
                    foreach(XmlNode v in u.ChildNodes)
                    {
                        w = new ResponseItem();
                        w.SetField1(v.SelectSingleNode(Resources2.LocalStrings.GetString(998)).InnerText.Trim());
                        w.SetField2(v.SelectSingleNode(Resources2.LocalStrings.GetString(1006)).InnerText.Trim());
                        w.SetField3(v.SelectSingleNode(Resources2.LocalStrings.GetString(1020)).InnerText.Trim());
                        w.SetField4(v.SelectSingleNode(Resources2.LocalStrings.GetString(1036)).InnerText.Trim());
                        w.SetField5(v.SelectSingleNode(Resources2.LocalStrings.GetString(1044)).InnerText.Trim());
                        // Items added before a failing child are kept in the list when the catch
                        // runs.
                        h.GetItems().Add(w);
                    }
                }
            }
            catch(Exception x)
            {
                h.SetReturnMessage(x.Message);
            }
            return h;
        }

    }
}
