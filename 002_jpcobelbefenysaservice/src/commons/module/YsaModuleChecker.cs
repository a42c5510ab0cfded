/*
 * Compares a local module-list XML against the files on disk by MD5 and collects the mismatches in
 * a separate diff document. init must run first. It hashes and loads the list, remembers its path,
 * and starts the diff with the list's release version and an empty files element. chkUpdateHash
 * then resolves each file-info entry under an application path and adds a diff entry for every
 * file that is missing or whose hash differs. The version getters and setters edit the loaded
 * list, saveXml writes it back to the path given to init, and getXml and getDiffXml return the two
 * documents as text.
 */
using System;
using System.IO;
using System.Xml;

using System.Diagnostics;
using System.Reflection;
using log4net;
using jp.co.belbefen.ysa.service.commons.utils;

namespace jp.co.belbefen.ysa.service.commons.module
{
    /// <summary>
    /// モジュール管理xml
    /// </summary>
    public class YsaModuleChecker
    {
        /// <summary>
        /// ログ
        /// </summary>
        private static readonly ILog logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// The module list is loaded by init, read by chkUpdateHash and edited by the version
        /// setters.
        /// </summary>
        private XmlDocument moduleXml = new XmlDocument();      // ロードXML

        /// <summary>
        /// 更新ファイルを格納
        /// </summary>
        private XmlDocument domDiff = new XmlDocument();        // 差分管理XML

        /// <summary>
        /// Set only by a successful init, and used by saveXml as the save target.
        /// </summary>
        private string xmlFile = "";
        private string belbefenDir = "";
        public bool changeModule = false;
        /// <summary>
        /// The count grows across every chkUpdateHash call on this instance; nothing here sets it
        /// back to zero.
        /// </summary>
        public int diffFileCount = 0;
        public string localModuleXmlHash = "";
        public Boolean init(String file,String belbefenDir)
        {
            // A missing file returns false before any field is touched.
            if (System.IO.File.Exists(file) == false)
            {
                return false;
            }
            try
            {
                // The hash is taken from the file on disk before loading, so it matches the stored
                // bytes and not any later edits.
                localModuleXmlHash = Md5.getHashKey(new System.IO.FileInfo(file));
                moduleXml.Load(file);
                xmlFile = file;
                this.belbefenDir = belbefenDir;
                domDiff.LoadXml("<ysa-soft-version></ysa-soft-version>");
                XmlElement releseVersionNode = domDiff.CreateElement("relese-version");

                // This reads the just-loaded list; a missing relese-version element or non-numeric
                // text throws and ends in the catch below.
                releseVersionNode.InnerText = Convert.ToString(getReleseVersion());
                domDiff.SelectSingleNode("ysa-soft-version").AppendChild(releseVersionNode);
                domDiff.SelectSingleNode("ysa-soft-version").AppendChild(domDiff.CreateElement("files"));
            }
            catch(Exception e)
            {
                // Any failure during loading or setup deletes the module-list file before the
                // exception is rethrown.
                System.IO.File.Delete(file);
                throw e;
            }
            return true;
        }
        public void saveXml()
        {
            moduleXml.Save(xmlFile);
        }
        public int getReleseVersion()
        {
            XmlNode releseVersNode = moduleXml.SelectSingleNode("/ysa-soft-version/relese-version");
            String releseVersion = releseVersNode.InnerText;
            // Text such as "12" gives 12; text that is not an integer throws FormatException.
            return Convert.ToInt32(releseVersion);
        }
        public void setReleseVersion(int ver)
        {
            XmlNode releseVersNode = moduleXml.SelectSingleNode("/ysa-soft-version/relese-version");
            releseVersNode.InnerText = ver +"";
        }

        public String getUpdaterVersion()
        {
            // If local-versions/updater-soft-version is absent, the node is null and reading
            // InnerText throws.
            XmlNode updaterVersNode = moduleXml.SelectSingleNode("/ysa-soft-version/local-versions/updater-soft-version");
            String updaterVersion = updaterVersNode.InnerText;
            if (updaterVersion == null)
            {
                return "";
            }
            return updaterVersion;
        }
        public void setUpdaterVersion(String ver)
        {
            XmlNode updaterVersNode = moduleXml.SelectSingleNode("/ysa-soft-version/local-versions/updater-soft-version");
            updaterVersNode.InnerText = ver;
        }

        private void addDiffModule(String filePath, String fileName)
        {
            // Any diff entry marks the instance as changed.
            changeModule = true;
            XmlNode fileInfoNode = domDiff.CreateElement("file-info");
            XmlNode filePathNode = domDiff.CreateElement("file-path");
            // The diff keeps the raw file-path from the list, not the path normalized in
            // chkUpdateHash.
            filePathNode.InnerText = filePath;

            XmlNode fileNameNode = domDiff.CreateElement("file-name");
            fileNameNode.InnerText = fileName;

            XmlNode fileVersionNode = domDiff.CreateElement("file-version");
            // Every diff entry gets file-version "0", whatever the list holds.
            fileVersionNode.InnerText = "0";

            fileInfoNode.AppendChild(filePathNode);
            fileInfoNode.AppendChild(fileNameNode);
            fileInfoNode.AppendChild(fileVersionNode);

            domDiff.SelectSingleNode("ysa-soft-version/files").AppendChild(fileInfoNode);
        }

        /// <summary>
        /// 指定のパスとモジュール監理XMLチェックしてモジュールの差分ファイルをリストを作る。
        /// </summary>
        /// <param name="appPath"></param>
        /// <returns></returns>
        public bool chkUpdateHash(String appPath)
        {
            XmlNodeList fileNodeList = moduleXml.SelectNodes("/ysa-soft-version/files/file-info");
            DateTime startTime = DateTime.Now;
            int existingFileCount = 0;
            foreach (XmlNode node in fileNodeList)
            {
                // Each file-info entry must have file-path and file-name children, or InnerText is
                // read on null and throws.
                string filePath = node.SelectSingleNode("./file-path").InnerText;
                string tmpPath = filePath;

                //---------------------------------------------
                //filepathは、”\”や”/”で始まるので
                //正しく動作しないための補正処理
                //---------------------------------------------
                if (tmpPath.Length > 0 && tmpPath[0] == '\\')
                {
                    tmpPath = tmpPath.Substring(1, tmpPath.Length - 1);
                }
                if (tmpPath.Length > 0 && tmpPath[0] == '/')
                {
                    tmpPath = tmpPath.Substring(1, tmpPath.Length - 1);
                    tmpPath = tmpPath.Replace("/", @"\");
                }
                
                string fileName = node.SelectSingleNode("./file-name").InnerText;
                // An entry with no hash element is compared using an empty string.
                XmlNode hashNode = node.SelectSingleNode("./hash");
                string hash = "";
                if (hashNode != null)
                {
                    hash = hashNode.InnerText;
                }
                // For example, appPath "C:\app", file-path "/lib/sub" and file-name "a.dll" give
                // "C:\app\lib\sub\a.dll".
                tmpPath = Path.Combine(Path.Combine(appPath, tmpPath), fileName);
                if (System.IO.File.Exists(tmpPath))
                {
                    string fHash = Md5.getHashKey(new System.IO.FileInfo(tmpPath));
                    // Only files that exist locally are counted, not all listed entries.
                    existingFileCount++;
                    // string.Equals is ordinal, so the stored hash must match the computed one in
                    // letter case as well.
                    if (!hash.Equals(fHash))
                    {
                        diffFileCount++;
                        logger.Debug("change module : " + tmpPath + "src : " + hash + " local :" + fHash);
                        addDiffModule(filePath, fileName);
                    }
                }
                else
                {
                    // A listed file that is absent counts as a difference, just like a changed
                    // one.
                    diffFileCount++;
                    logger.Debug("missing module : " + tmpPath + "src : " + hash);
                    addDiffModule(filePath, fileName);
                }
            }
            DateTime endTime = DateTime.Now;
            logger.Debug(existingFileCount);
            logger.Debug(startTime.ToLongTimeString());
            logger.Debug(endTime.ToLongTimeString());
            // The result is true only when no differences have been counted so far, including
            // those from earlier calls.
            if (diffFileCount != 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// XML取得
        /// </summary>
        /// <returns></returns>
        public string getXml()
        {
            return moduleXml.OuterXml;
        }

        /// <summary>
        /// 差分XML取得
        /// </summary>
        /// <returns></returns>
        public string getDiffXml()
        {
            return domDiff.OuterXml;
        }

    }
}
