/*
 * Defines the message type strings and turns an XML element into a flat record of user id, serial
 * number and save time. The element's full markup is kept in srcXml next to the extracted values.
 */
using System;
using System.Xml;

namespace jp.co.belbefen.ysa.service.client.messaging
{
    public static class YsaMessageDef
    {
        public static String MSG_TYPE_UPLOAD = "upload";
        public static String MSG_TYPE_DOWNLOAD = "download";
        public static String MSG_TYPE_REQUEST = "request";


    }
    public class YsaMessageItemInfo
    {
       public String userId = "";
        public String sno = "";
        public String savetime = "";
        public String sad_ver = "";
        public String sc_ver = "";
        public String srcXml = "";
        /// <summary>
        /// Throws if user-id, serial-no or savetime is missing; sad_ver and sc_ver are never read
        /// here and stay empty.
        /// </summary>
        public static YsaMessageItemInfo paseXml(XmlNode node)
        {
            YsaMessageItemInfo  msgInfo = new YsaMessageItemInfo();
            // The names are relative XPath, so user-id, serial-no and savetime must be direct
            // children of node; deeper descendants are not found.
            msgInfo.userId = node.SelectSingleNode("user-id").InnerText;
            msgInfo.sno = node.SelectSingleNode("serial-no").InnerText;
            msgInfo.savetime = node.SelectSingleNode("savetime").InnerText;
            // OuterXml includes the element's own start and end tags, not just its children.
            msgInfo.srcXml = node.OuterXml;
            return msgInfo;
        }
    }

  

}
