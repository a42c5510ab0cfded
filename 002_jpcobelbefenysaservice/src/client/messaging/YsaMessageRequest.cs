/*
 * Builds a request from an XML document: the node at /YsaRequest/info goes to info and
 * /YsaRequest/request/system goes to system, each parsed by that type's own paseXml.
 */
using System.Xml;
using jp.co.belbefen.ysa.service.client.update.mesasgeing;

namespace jp.co.belbefen.ysa.service.client.messaging
{
    public class YsaMessageRequest
    {
        private static string DEF_REQUEST_VER_100 = "1.00";
        private static string DEF_REQUEST_VER_101 = "1.01";

        public YsaMessageItemInfo info;
        public YsaUpdateMessageItemSystem system;



        /// <summary>
        /// 電文(XML)
        /// </summary>
        public static YsaMessageRequest paseXml(XmlDocument dom)
        {
            YsaMessageRequest result = new YsaMessageRequest();
            // SelectSingleNode gives null when the path is absent. That null is passed on as it
            // is.
            result.info   = YsaMessageItemInfo.paseXml(dom.SelectSingleNode("/YsaRequest/info"));
            result.system = YsaUpdateMessageItemSystem.paseXml(dom.SelectSingleNode("/YsaRequest/request/system"));

            return result;
        }
    }
}
