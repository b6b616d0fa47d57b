/*
 * Turns XML reply strings into typed response objects. Each parser loads the text with a null
 * resolver, then reads a return code and a message from fixed paths. Only when the code equals
 * Constant.CHECKSUCCESS does it read the type-specific fields, or for the list parser one item per
 * child node. Node paths come from Resources2.LocalStrings by index, so changing a path means
 * changing that resource entry. No parser throws: a failure keeps whatever was already set and
 * overwrites the return message with the exception text.
 */
using System;
using System.Xml;
using AppConfig;

namespace XmlParsers
{
    internal class ResponseParser
    {
	
        /// <summary>
        /// Basic form: code and message, plus four fields on success.
        /// </summary>
        public static BasicResponse ParseBasicResponse(string xml)
        {
            BasicResponse response = new BasicResponse();
            try
            {
                XmlDocument doc = new XmlDocument();
                // With no resolver, DTDs and external entities referenced by the reply are not
                // fetched while loading.
                doc.XmlResolver = null;
                doc.LoadXml(xml);
                // SelectSingleNode returns null for a missing path, so InnerText throws. For
                // example, a reply carrying a code but no message node keeps the code and gets the
                // exception text as its message.
                response.SetReturnCode(doc.SelectSingleNode(Resources2.LocalStrings.GetString(0)).InnerText.Trim());
                response.SetReturnMessage(doc.SelectSingleNode(Resources2.LocalStrings.GetString(50)).InnerText.Trim());
                // Ordinal string comparison; any other code, including one that differs only in
                // case, leaves every extra field at its default.
                if(response.GetReturnCode().Equals(Constant.CHECKSUCCESS))
                {
                    response.SetField1(doc.SelectSingleNode(Resources2.LocalStrings.GetString(104)).InnerText.Trim());
                    response.SetField2(doc.SelectSingleNode(Resources2.LocalStrings.GetString(148)).InnerText.Trim());
                    response.SetField3(doc.SelectSingleNode(Resources2.LocalStrings.GetString(200)).InnerText.Trim());
                    response.SetField4(doc.SelectSingleNode(Resources2.LocalStrings.GetString(248)).InnerText.Trim());
                }
            }
            catch(Exception ex)
            {
                // Callers should check the return code, not the message, because the message now
                // holds exception text. For malformed XML the code is never set.
                response.SetReturnMessage(ex.Message);
            }
            return response;
        }
	

        /// <summary>
        /// Same pattern as the basic parser, reading seven success fields from their own paths.
        /// </summary>
        public static DetailedResponse ParseDetailedResponse(string xml)
        {
            DetailedResponse response = new DetailedResponse();
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(xml);
                response.SetReturnCode(doc.SelectSingleNode(Resources2.LocalStrings.GetString(0)).InnerText.Trim());
                response.SetReturnMessage(doc.SelectSingleNode(Resources2.LocalStrings.GetString(50)).InnerText.Trim());
                if(response.GetReturnCode().Equals(Constant.CHECKSUCCESS))
                {
                    response.SetField1(doc.SelectSingleNode(Resources2.LocalStrings.GetString(296)).InnerText.Trim());
                    response.SetField2(doc.SelectSingleNode(Resources2.LocalStrings.GetString(340)).InnerText.Trim());
                    response.SetField3(doc.SelectSingleNode(Resources2.LocalStrings.GetString(388)).InnerText.Trim());
                    response.SetField4(doc.SelectSingleNode(Resources2.LocalStrings.GetString(434)).InnerText.Trim());
                    response.SetField5(doc.SelectSingleNode(Resources2.LocalStrings.GetString(482)).InnerText.Trim());
                    response.SetField6(doc.SelectSingleNode(Resources2.LocalStrings.GetString(530)).InnerText.Trim());
                    response.SetField7(doc.SelectSingleNode(Resources2.LocalStrings.GetString(576)).InnerText.Trim());
                }
            }
            catch(Exception ex)
            {
                response.SetReturnMessage(ex.Message);
            }
            return response;
        }
	

        /// <summary>
        /// Same pattern again, with eight success fields.
        /// </summary>
        public static ExtendedResponse ParseExtendedResponse(string xml)
        {
            ExtendedResponse response = new ExtendedResponse();
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(xml);
                response.SetReturnCode(doc.SelectSingleNode(Resources2.LocalStrings.GetString(0)).InnerText.Trim());
                response.SetReturnMessage(doc.SelectSingleNode(Resources2.LocalStrings.GetString(50)).InnerText.Trim());
                if(response.GetReturnCode().Equals(Constant.CHECKSUCCESS))
                {
                    response.SetField1(doc.SelectSingleNode(Resources2.LocalStrings.GetString(624)).InnerText.Trim());
                    response.SetField2(doc.SelectSingleNode(Resources2.LocalStrings.GetString(660)).InnerText.Trim());
                    response.SetField3(doc.SelectSingleNode(Resources2.LocalStrings.GetString(704)).InnerText.Trim());
                    response.SetField4(doc.SelectSingleNode(Resources2.LocalStrings.GetString(746)).InnerText.Trim());
                    response.SetField5(doc.SelectSingleNode(Resources2.LocalStrings.GetString(792)).InnerText.Trim());
                    response.SetField6(doc.SelectSingleNode(Resources2.LocalStrings.GetString(828)).InnerText.Trim());
                    response.SetField7(doc.SelectSingleNode(Resources2.LocalStrings.GetString(874)).InnerText.Trim());
                    response.SetField8(doc.SelectSingleNode(Resources2.LocalStrings.GetString(920)).InnerText.Trim());
                }
            }
            catch(Exception ex)
            {
                response.SetReturnMessage(ex.Message);
            }
            return response;
        }
	

        /// <summary>
        /// Builds a FileListResponse holding one ResponseItem per child of the list node.
        /// </summary>
        public static FileListResponse ParseItemListResponse(string xml)
        {
            FileListResponse response = new FileListResponse();
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(xml);
                response.SetReturnCode(doc.SelectSingleNode(Resources2.LocalStrings.GetString(0)).InnerText.Trim());
                response.SetReturnMessage(doc.SelectSingleNode(Resources2.LocalStrings.GetString(50)).InnerText.Trim());
                if(response.GetReturnCode().Equals(Constant.CHECKSUCCESS))
                {
                    // If the list node is absent, list is null and the loop throws into the catch.
                    XmlNode list = doc.SelectSingleNode(Resources2.LocalStrings.GetString(966));
                    ResponseItem item;
                    // A child lacking any of its five sub-nodes throws and ends the loop; items
                    // added before it stay in the list, in document order.
                    foreach(XmlNode child in list.ChildNodes)
                    {
                        item = new ResponseItem();
                        item.SetField1(child.SelectSingleNode(Resources2.LocalStrings.GetString(998)).InnerText.Trim());
                        item.SetField2(child.SelectSingleNode(Resources2.LocalStrings.GetString(1006)).InnerText.Trim());
                        item.SetField3(child.SelectSingleNode(Resources2.LocalStrings.GetString(1020)).InnerText.Trim());
                        item.SetField4(child.SelectSingleNode(Resources2.LocalStrings.GetString(1036)).InnerText.Trim());
                        item.SetField5(child.SelectSingleNode(Resources2.LocalStrings.GetString(1044)).InnerText.Trim());
                        // GetItems is appended to directly, so the response must hand out its live
                        // list for the items to be kept.
                        response.GetItems().Add(item);
                    }
                }
            }
            catch(Exception ex)
            {
                response.SetReturnMessage(ex.Message);
            }
            return response;
        }

    }
}
