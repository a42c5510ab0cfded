/*
 * Represents a reply to an update request. create copies the serial number and system header from
 * a request and keeps the defaults: status "true", errorcode "0" and an empty message. pase loads
 * a reply XML string into the private document and reads status and message from
 * /YsaUpdateResponse/response. The getters query that loaded document, so they only work on
 * objects made by pase. On an object from create the document is empty and the lookups find
 * nothing.
 */
using System;
using System.Xml;

namespace jp.co.belbefen.ysa.service.client.update.mesasgeing
{
    public class YsaUpdateMessageResponse
    {

        /// <summary>
        /// Filled only by pase; create leaves it empty.
        /// </summary>
        XmlDocument dom = new XmlDocument();
        public String serialNo;
        public YsaUpdateMessageItemSystem system;
        public String status = "true";
        public String errorcode = "0";
        public String message ="";

        /// <summary>
        /// リクエストからレスポンスを作成する。
        /// </summary>
        public static YsaUpdateMessageResponse create(YsaUpdateMessageRequest req)
        {
            YsaUpdateMessageResponse res = new YsaUpdateMessageResponse();
            res.serialNo = req.serialNo;
            res.system = req.system;
            return res;
        }

        /// <summary>
        /// XML文字列からレスポンスを作成する。
        /// </summary>
        public static YsaUpdateMessageResponse pase(String xml)
        {
            YsaUpdateMessageResponse res = new YsaUpdateMessageResponse();
            res.dom.LoadXml(xml);
            // A missing status or message element makes InnerText throw on null. pase leaves
            // serialNo and system unset.
            res.status = res.dom.SelectSingleNode("/YsaUpdateResponse/response/status").InnerText;
            res.message = res.dom.SelectSingleNode("/YsaUpdateResponse/response/message").InnerText;
            return res;
        }

        /// <summary>
        /// 返ってきたXMLから結果の値を取得する。
        /// </summary>
        public string GetResultXml()
        {
            XmlNode resultNode = dom.SelectSingleNode("/YsaUpdateResponse/response/result");
            // InnerText joins the text of all descendants without tags. Use GetResultTargetNode
            // when the structure matters.
            return resultNode.InnerText;

        }
        /// <summary>
        /// 返ってきたXML全体を取得する。
        /// </summary>
        public string GetOuterXml()
        {
            return dom.SelectSingleNode("/YsaUpdateResponse").OuterXml;

        }
        /// <summary>
        /// 返ってきたXMLの結果から指定したノードの値を取得する。
        /// </summary>
        public string GetResultTargetNodeText(string xpath)
        {
            XmlNode resultNode = dom.SelectSingleNode("/YsaUpdateResponse/response/result");
            // The xpath is resolved relative to the result node, for example "item/name"; a
            // missing node returns "".
            XmlNode elm = resultNode.SelectSingleNode(xpath);
            if (elm == null)
            {
                return "";
            }
            return elm.InnerText;

        }
        /// <summary>
        /// 返ってきたXMLの結果から指定したノードを取得する。
        /// </summary>
        public XmlNode GetResultTargetNode(string xpath)
        {
            XmlNode resultNode = dom.SelectSingleNode("/YsaUpdateResponse/response/result");
            // Returns null when nothing matches.
            return resultNode.SelectSingleNode(xpath);

        }

    }
}
