/*
 * Holds the system header of an update message and converts it to and from XML. buildXml appends
 * six child elements to a given node, and paseXml reads them back. The value of reqtype decides
 * which optional element paseXml reads: uploadFile for uploads, downloadPath for downloads.
 * sad_ver and sc_ver are neither written nor read here.
 */
using System;
using System.Xml;
using jp.co.belbefen.ysa.service.commons.utils;

namespace jp.co.belbefen.ysa.service.client.update.mesasgeing
{

    public class YsaUpdateMessageItemSystem
    {
        /// <summary>
        /// Set by paseXml to the node's full outer XML; it stays null on objects built in other
        /// ways.
        /// </summary>
        public string srcXml;

		public string reqtype = "";
		public string target = "";
		public string function = "";
		public string version = "";
        public string uploadFile = "";
        public string downloadPath = "";
        public string sad_ver="";
        public string sc_ver ="";


		/// <summary>
		/// システム項目をXMLに出力する
		/// </summary>
		/// <param name="dom"></param>
		/// <param name="system"></param>
		public void buildXml(XmlDocument dom, XmlNode system)
		{
			// All six elements are always written, including empty ones, and in a fixed order.
			system.AppendChild(dom.CreateNode(XmlNodeType.Element, "reqtype", "")).InnerText = reqtype;
			system.AppendChild(dom.CreateNode(XmlNodeType.Element, "target", "")).InnerText = target;
			system.AppendChild(dom.CreateNode(XmlNodeType.Element, "function", "")).InnerText = function;
			system.AppendChild(dom.CreateNode(XmlNodeType.Element, "version", "")).InnerText = version;
            system.AppendChild(dom.CreateNode(XmlNodeType.Element, "uploadFile", "")).InnerText = uploadFile;
            system.AppendChild(dom.CreateNode(XmlNodeType.Element, "downloadPath", "")).InnerText = downloadPath;

		}

		public static YsaUpdateMessageItemSystem paseXml(XmlNode node)
		{
			YsaUpdateMessageItemSystem system = new YsaUpdateMessageItemSystem();

			// These four elements are required, because a missing one makes SelectSingleNode
			// return null and InnerText throw. The two optional ones go through
			// XmlUtil.getInnerText instead.
			system.reqtype = node.SelectSingleNode("reqtype").InnerText;
			system.target = node.SelectSingleNode("target").InnerText;
			system.function = node.SelectSingleNode("function").InnerText;
			system.version = node.SelectSingleNode("version").InnerText;
            // For any other reqtype, uploadFile and downloadPath stay "".
            if (system.reqtype.Equals(YsaUpdateMessageDef.MSG_TYPE_UPLOAD))
            {
                system.uploadFile = XmlUtil.getInnerText(node.SelectSingleNode("uploadFile"));
            }
            if (system.reqtype.Equals(YsaUpdateMessageDef.MSG_TYPE_DOWNLOAD))
            {
                system.downloadPath = XmlUtil.getInnerText(node.SelectSingleNode("downloadPath"));
            }

            system.srcXml = node.OuterXml;
			return system;
		}
	}
}
