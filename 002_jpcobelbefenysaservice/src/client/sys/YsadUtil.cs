/*
 * Keeps static state for starting an external executable and reading its licence data. init stores
 * the executable path, reads a version string from a CSV file, decrypts the licence file and pulls
 * an install key and serial number out of its XML. runDirect then starts the executable from that
 * stored path; the form overload ends the application when the process exits, and kill stops a
 * running one. Because the path is shared static state, init must run first or the start uses an
 * empty file name.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using jp.co.belbefen.ysa.service.commons.utils;

namespace jp.co.belbefen.ysa.service.client.sys
{
    public static class YsadUtil
    {

        /// <summary>
        /// Holds only the most recently started process; each runDirect replaces it.
        /// </summary>
        static Process directProcess = null;
        static string ysadExecPath = "" ;
        static string yasdLicencePath = "";
        static XmlDocument dom = new XmlDocument();

        /**********************************************************************************************/
        static public string serialNo = "";
        static public string installKey = "";
        static public string sadVertion = "";

        /**********************************************************************************************/
        /// <summary>
        /// 初期化処理を行う
        /// </summary>
        public static bool init(String directPath, String directVersionFilePath)
        {
            try
            {
                ysadExecPath = directPath;

                if (!File.Exists(ysadExecPath))
                {
                    return false;
                }

                FileVersionInfo versionInfo = FileVersionInfo.GetVersionInfo(ysadExecPath);
                // CsvUtil.ReadCsv yields "" when the version file cannot be read, so init still
                // continues.
                sadVertion = CsvUtil.ReadCsv(directVersionFilePath);

                yasdLicencePath = YsaProperty.V_SC_CFG_FILE_INFO_SERIAL;

                String xmlStr = DesCriptUtil.DecryptFile(yasdLicencePath);

                dom.LoadXml(xmlStr);

                // LicenseKey is read after InstallKey, so when both nodes exist it overwrites both
                // fields.
                if (dom.SelectSingleNode("/YSASSDIRECT/InstallKey") != null) {
                        // InstallKey
                        installKey = dom.SelectSingleNode("/YSASSDIRECT/InstallKey").InnerText;
                        // The serial is the second dash-separated part, e.g. "AB-1234-XY" gives
                        // "1234"; a key without a dash throws and init returns false after
                        // installKey was set.
                        serialNo = installKey.Split('-')[1];
                }
                if (dom.SelectSingleNode("/YSASSDIRECT/LicenseKey") != null) {
                        // LicenseKey
                        installKey = dom.SelectSingleNode("/YSASSDIRECT/LicenseKey").InnerText;
                        serialNo = installKey.Split('-')[1];
                }
                // True even if neither node exists, leaving installKey and serialNo at their
                // earlier values.
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }


        /// <summary>
        /// Does nothing if no process was started or it has already exited.
        /// </summary>
        public static void kill()
        {
            if (directProcess != null && !directProcess.HasExited)
            {
                directProcess.Kill();
            }
        }

        private static void processExited(Object sender, EventArgs e)
        {
            Application.Exit();
        }

        /// <summary>
        /// YSAS-Dを起動する
        /// </summary>
        /// <param name="form">対象フォーム</param>
        /// <returns></returns>
        public static Boolean runDirect(Form form)
        {
            directProcess = new Process();
            directProcess.StartInfo.FileName = ysadExecPath;
            // Makes the Exited handler run on the form's UI thread.
            directProcess.SynchronizingObject = form;
            directProcess.Exited += new EventHandler(processExited);
            // Without this the Exited event is never raised.
            directProcess.EnableRaisingEvents = true;
            directProcess.Start();

            return true;
        }

        /// <summary>
        /// YSAS-Dを起動する
        /// </summary>
        /// <returns></returns>
        public static Boolean runDirect()
        {
            // No exit handler here, so the application keeps running after the process ends.
            directProcess = new Process();
            directProcess.StartInfo.FileName = ysadExecPath;
            directProcess.Start();

            return true;
        }
    }
}
