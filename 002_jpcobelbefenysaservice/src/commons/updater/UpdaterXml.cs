/*
 * Reads an update manifest XML file. loadXml must be called first to fill the document.
 * getReleseVersion then returns the text of /ysa-updater/relese-version. getUpdateFiles turns each
 * /ysa-updater/files/file-info node into an UpdaterFileItem holding path, name, version and action
 * as strings.
 */
using System.Collections.Generic;
using System.Xml;

namespace jp.co.belbefen.ysa.service.commons.updater
{
    /// <summary>
    /// アップデートXMLクラス
    /// </summary>
    public class UpdaterXml
    {
        /// <summary>
        /// XML
        /// </summary>
        private XmlDocument dom = new XmlDocument();

        public void loadXml(string filepath)
        {
            // A missing file or malformed XML throws here, and nothing in this class catches it.
            dom.Load(filepath);
        }

        /// <summary>
        /// ファイルバージョンの取得
        /// </summary>
        /// <returns></returns>
        public string getReleseVersion()
        {
            // バージョン
            XmlNode node = dom.SelectSingleNode("/ysa-updater/relese-version");
            
            // If the node is absent, it is null and reading InnerText throws a
            // NullReferenceException.
            return node.InnerText;
        }

        /// <summary>
        /// アップデートファイルの取得
        /// </summary>
        /// <returns></returns>
        public List<UpdaterFileItem> getUpdateFiles()
        {
            // Items come out in document order.
            XmlNodeList nodes = dom.SelectNodes("/ysa-updater/files/file-info");
            List<UpdaterFileItem> itemList = new List<UpdaterFileItem>();

            foreach (XmlNode node in nodes)
            {
                // All four children are required; a missing one throws a NullReferenceException.
                string filePath = node.SelectSingleNode("./file-path").InnerText;
                string fileName = node.SelectSingleNode("./file-name").InnerText;
                string fileVersion = node.SelectSingleNode("./file-version").InnerText;
                string fileAction = node.SelectSingleNode("./action").InnerText;

                UpdaterFileItem item = new UpdaterFileItem(filePath,
                                                           fileName,
                                                           fileVersion,
                                                           fileAction);
                itemList.Add(item);
            }

            return itemList;
        }
    }

    public class UpdaterFileItem
    {
        public string path;
        public string file;
        public string ver;
        public string action;

        /// <summary>
        /// Stores the values exactly as given, with no checks.
        /// </summary>
        public UpdaterFileItem(string path, string file, string ver, string action)
        {
            this.path = path;
            this.file = file;
            this.ver = ver;
            this.action = action;
        }
    }
}
