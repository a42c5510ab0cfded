/*
 * Builds the XML reply for a request. A response copies the request's info and system parts and
 * carries status, error code and message, which default to true, 0 and empty. getXml joins these
 * into a YsaResponse document. info.srcXml and system.srcXml go in as raw XML text, so each must
 * be a well-formed fragment. The text is then parsed, and only when system/reqtype equals the
 * download message type is the saved file path added as CDATA under system/downloadFile.
 */
using System;
using System.Text;
using System.Xml;
using System.Xml.Schema;
using jp.co.belbefen.ysa.service.client.update.mesasgeing;

namespace jp.co.belbefen.ysa.service.client.messaging {
    public class YsaMessageResponse {
        public String status = "true";
        public String errorcode = "0";
        public String message = "";
        public String saveFile = "";
        public YsaMessageItemInfo info;
        public YsaUpdateMessageItemSystem system;
        /// <summary>
        /// info and system are taken straight from the request, and getXml reads both. saveFile
        /// stays empty with this overload, so a download reply gets an empty CDATA section.
        /// </summary>
        public static YsaMessageResponse create(YsaMessageRequest req) {
            YsaMessageResponse res = new YsaMessageResponse();
            res.info = req.info;
            res.system = req.system;
            return res;
        }
        public static YsaMessageResponse create(YsaMessageRequest req, String saveFile) {
            YsaMessageResponse res = new YsaMessageResponse();
            res.info = req.info;
            res.system = req.system;
            res.saveFile = saveFile;
           return res;
        }

        /// <summary>
        /// xml生成
        /// </summary>
        /// <returns></returns>
        public string getXml() {
            StringBuilder sb = new StringBuilder();
            sb.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
            // status, errorcode and message are appended without escaping, so any markup
            // characters in them are parsed as XML by LoadXml below.
            sb.Append("<YsaResponse>");
            sb.Append(info.srcXml);
            sb.Append("<response>");
            sb.Append(system.srcXml);
            sb.Append("<status>").Append(this.status).Append("</status>");
            sb.Append("<errorcode>").Append(this.errorcode).Append("</errorcode>");
            sb.Append("<message>").Append(this.message).Append("</message>");
            sb.Append("<result>").Append("</result>");
            sb.Append("</response>");
            sb.Append("</YsaResponse>");
            XmlDocument doc = new XmlDocument();
            XmlCDataSection cdata = null;

            doc.LoadXml(sb.ToString());
            XmlNode node = doc.SelectSingleNode("/YsaResponse/response/system/reqtype");
            // Any request type other than download returns the parsed document as it is.
            if (!node.InnerText.Equals(YsaMessageDef.MSG_TYPE_DOWNLOAD)) {
                return doc.OuterXml;
            }
            // When system has no downloadFile element, one is created and appended as the last
            // child of system.
            if (doc.SelectSingleNode("/YsaResponse/response/system/downloadFile") == null) {
                XmlNode sysNode = doc.SelectSingleNode("/YsaResponse/response/system");
                XmlNode fileNode = doc.CreateElement("downloadFile");
                cdata = doc.CreateCDataSection(saveFile);
                fileNode.AppendChild(cdata);
                sysNode.AppendChild(fileNode);
            } else {
                // When downloadFile already exists, the CDATA is appended after its current
                // content rather than replacing it, so the element's text becomes the old text
                // followed by saveFile.
                cdata = doc.CreateCDataSection(saveFile);
                doc.SelectSingleNode("/YsaResponse/response/system/downloadFile").AppendChild(cdata);
            }
            return doc.OuterXml;
        }
    }
}
