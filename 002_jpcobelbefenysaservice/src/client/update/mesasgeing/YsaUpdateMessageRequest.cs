/*
 * Builds an update request as an XML document held in dom. A constructor creates a
 * YsaUpdateRequest root with a version attribute and the serial number; the three-argument form
 * also adds sad-ver, sc-ver and the OS version. It then adds a request element with empty system
 * and param children. Callers fill the public system item and, if needed, paramXml, then call
 * toXml. toXml writes the system item into request/system, puts paramXml inside request/param and
 * returns the whole document text. The same dom stays live across calls, so each toXml rewrites
 * nodes in place.
 */
using System;
using System.Linq;
using System.Xml;
using jp.co.belbefen.ysa.service.commons.utils;
using System.Reflection;
using log4net;

namespace jp.co.belbefen.ysa.service.client.update.mesasgeing
{
    /// <summary>
    /// YSA UPDATE エンジン　リクエストメッセージ(Datagram XML)のオブジェクトクラスです。
    /// </summary>
    public class YsaUpdateMessageRequest
    {
        private static readonly ILog logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        public XmlDocument dom = null;                                // DOM Object
        /// <summary>
        /// Both constructors write this value into the root's version attribute.
        /// </summary>
        private static String DEF_REQUEST_VER_100 = "1.00";
        private static String DEF_REQUEST_VER_101 = "1.01";

        public string serialNo;

        public string paramXml = "";
        
        /// <summary>
        /// --Constructor
        /// DatagramStringオブジェクトを生成する。
        /// 必須項目になるDATAGRAMのルート部は、ここで生成作成する。
        /// </summary>
        /// <param name="serialNo">システム装置の装置USB製造番号を渡すことを要求する。</param>
        public YsaUpdateMessageRequest(String serialNo)
        {
            this.serialNo = serialNo;
            //DATAGRAMクラスのデータがXMLの表記でDom[xmlDomDoc]に格納される。
            dom = new XmlDocument();

            // OuterXml later includes this declaration, so the text from toXml starts with it.
            dom.LoadXml(@"<?xml version=""1.0"" encoding=""UTF-8""?><YsaUpdateRequest></YsaUpdateRequest>");

            // The empty namespace keeps the elements unqualified, so the plain XPath paths used in
            // toXml find them.
            XmlNode serialNoNode = dom.CreateNode(XmlNodeType.Element, "serial-no", "");
            serialNoNode.InnerText = serialNo;
            XmlAttribute attr = dom.CreateAttribute("version");
            attr.Value = DEF_REQUEST_VER_100;
            dom.SelectSingleNode("/YsaUpdateRequest").Attributes.Append(attr);
            dom.SelectSingleNode("/YsaUpdateRequest").AppendChild(serialNoNode);

            // AppendChild returns the node it appended, so requestNode is the new request element
            // and not the root.
            XmlNode requestNode = dom.SelectSingleNode("/YsaUpdateRequest").AppendChild(dom.CreateNode(XmlNodeType.Element, "request", ""));
            requestNode.AppendChild(dom.CreateNode(XmlNodeType.Element, "system", ""));
            requestNode.AppendChild(dom.CreateNode(XmlNodeType.Element, "param", ""));

            // A fresh system item exists from construction on, so toXml works even if the caller
            // never replaces it.
            system = new YsaUpdateMessageItemSystem();
        }

        /// <summary>
        /// --Constructor
        /// 必須項目になるDATAGRAMのルート部は、ここで生成作成する。
        /// </summary>
        /// <param name="serialNo">システム装置の装置USB製造番号を渡すことを要求する。</param>
        /// <param name="sad_ver">システム装置のS-AD先頭ブートローダTool版数を渡すことを要求する。</param>
        /// <param name="sc_ver">システム装置のS-C TOOL版数を渡すことを要求する。</param>
        public YsaUpdateMessageRequest(String serialNo, String sad_ver, String sc_ver)
        {
            // The OS version is read before the document is built and later written as win-ver.
            String osVersion = OsUtil.getVertion();
            this.serialNo = serialNo;
            //DATAGRAMクラスのデータがXMLの表記でDom[xmlDomDoc]に格納される。
            dom = new XmlDocument();
            dom.LoadXml(@"<?xml version=""1.0"" encoding=""UTF-8""?><YsaUpdateRequest></YsaUpdateRequest>");

            XmlAttribute attr = dom.CreateAttribute("version");
            attr.Value = DEF_REQUEST_VER_100;
            dom.SelectSingleNode("/YsaUpdateRequest").Attributes.Append(attr);

            XmlNode serialNoNode = dom.CreateNode(XmlNodeType.Element, "serial-no", "");
            serialNoNode.InnerText = serialNo;
            dom.SelectSingleNode("/YsaUpdateRequest").AppendChild(serialNoNode);

            // Children are appended in the order serial-no, sad-ver, sc-ver, win-ver, request, and
            // the serialized XML keeps that order.
            XmlNode sadVerNode = dom.CreateNode(XmlNodeType.Element, "sad-ver", "");
            sadVerNode.InnerText = sad_ver;
            dom.SelectSingleNode("/YsaUpdateRequest").AppendChild(sadVerNode);

            XmlNode scVerNode = dom.CreateNode(XmlNodeType.Element, "sc-ver", "");
            scVerNode.InnerText = sc_ver;
            dom.SelectSingleNode("/YsaUpdateRequest").AppendChild(scVerNode);

            XmlNode winVerNode = dom.CreateNode(XmlNodeType.Element, "win-ver", "");
            winVerNode.InnerText = osVersion;
            dom.SelectSingleNode("/YsaUpdateRequest").AppendChild(winVerNode);

            XmlNode requestNode = dom.SelectSingleNode("/YsaUpdateRequest").AppendChild(dom.CreateNode(XmlNodeType.Element, "request", ""));
            requestNode.AppendChild(dom.CreateNode(XmlNodeType.Element, "system", ""));
            requestNode.AppendChild(dom.CreateNode(XmlNodeType.Element, "param", ""));

            system = new YsaUpdateMessageItemSystem();
        }

        /// <summary>
        /// リクエストメッセージ部SYSTEM要素を返します。
        /// </summary>
        /// <returns>リクエストメッセージオブジェクト（System）に格納した情報をXMLで表記したString型に返します。</returns>
        public String toXml()
        {

            XmlNode systemNode = dom.SelectSingleNode("/YsaUpdateRequest/request/system");
            // buildXml runs on every toXml call against the same system node, so the node is
            // emptied first and a repeated call builds the same entries once.
            systemNode.RemoveAll();
            system.buildXml(dom, systemNode);
            // An empty paramXml leaves param as an empty element.
            if (paramXml != "")
            {
                XmlNode paramNode = dom.SelectSingleNode("/YsaUpdateRequest/request/param");
                // InnerXml parses the string as a fragment and replaces any earlier children. Text
                // that is not well-formed throws XmlException here.
                paramNode.InnerXml = paramXml;
            }
            return dom.OuterXml;
        }

        /// <summary>
        /// buildXml on this object writes its entries under request/system during each toXml call.
        /// </summary>
        public YsaUpdateMessageItemSystem system;
    }
}
