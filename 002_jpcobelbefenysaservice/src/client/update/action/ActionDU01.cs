/*
 * Client side of the DU01 update exchange: each public method builds one YsaUpdateMessageRequest
 * tagged with target DU01 and its own function code, sends it through YsaUpdateMessageSender, and
 * turns the reply into a flag, XML text, a release-info object or a downloaded file. Request
 * methods get an XML response parsed by YsaUpdateMessageResponse; download methods get a local
 * path under the temporary config folder, which DUF050 unpacks into the company folder and DUF060
 * copies over the module info file. The con parameter is not read by any method here. DUF000
 * through DUF030 let exceptions escape, while DUF040 onward catch them and return false.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Security.Principal;
using System.Text;
using System.Windows.Forms;
using Ionic.Zip;
using jp.co.belbefen.ysa.service.client.net;
using jp.co.belbefen.ysa.service.client.sys;
using jp.co.belbefen.ysa.service.client.update.mesasgeing;
using jp.co.belbefen.ysa.service.commons.utils;
using log4net;

namespace jp.co.belbefen.ysa.service.client.update.action
{
    /// <summary>
    /// update action DU01.
    /// </summary>
    public class ActionDU01
    {
        // ロガー
        private static readonly ILog logger = LogManager.GetLogger
            (MethodBase.GetCurrentMethod().DeclaringType);

        // MESSAGE TARGET
        private static String DEF_MSG_TARGET_DU01 = "DU01";
	    /// <summary>
	    /// Function codes placed in req.system.function; each do method sends the code that matches
	    /// its own name.
	    /// </summary>
	    private static String DEF_MSG_FUNC_DUF000 = "DUF000";
        private static String DEF_MSG_FUNC_DUF010 = "DUF010";
        private static String DEF_MSG_FUNC_DUF020 = "DUF020";
        private static String DEF_MSG_FUNC_DUF030 = "DUF030";
        private static String DEF_MSG_FUNC_DUF040 = "DUF040";
        private static String DEF_MSG_FUNC_DUF050 = "DUF050";
        private static String DEF_MSG_FUNC_DUF060 = "DUF060";
        private static String DEF_MSG_FUNC_DUF070 = "DUF070";
        private static String DEF_MSG_FUNC_DUF080 = "DUF080";
        private static String DEF_MSG_FUNC_DUF999 = "DUF999";


        /// <summary>
        /// uploadErrorLog.
        /// </summary>
        /// <param name="errFilePath"></param>
        /// <returns></returns>
        public bool doDUF000(HttpSsoConnection con, String serialNo, String errFilePath)
        {
            logger.Info("update.doDUF000!");

            // The serial is passed to the constructor and also assigned to req.serialNo below, as
            // in every method of this class.
            YsaUpdateMessageRequest req = new YsaUpdateMessageRequest(
            serialNo,
            YsadUtil.sadVertion,
            YsaApplication.getYsaClientVertion());

            req.serialNo = serialNo;
            // Marks the request as an upload and carries errFilePath as the file path of the
            // request.
            req.system.reqtype = YsaUpdateMessageDef.MSG_TYPE_UPLOAD;
            req.system.target = DEF_MSG_TARGET_DU01;
            req.system.function = DEF_MSG_FUNC_DUF000;
            req.system.version = "1.0";
            req.system.uploadFile = errFilePath;

            // メッセージ送信.
            String res = YsaUpdateMessageSender.sendMessageAndGetResponce(req);

            YsaUpdateMessageResponse ysaUpdMsgRes = YsaUpdateMessageResponse.pase(res);
            // Status "0" means success; any other value logs the message and the full response XML
            // and returns false. Exceptions from sending or parsing reach the caller.
            if (!ysaUpdMsgRes.status.Equals("0"))
            {
                logger.Error("get licence error > msg > " + ysaUpdMsgRes.message);
                logger.Error(">> " + ysaUpdMsgRes.GetOuterXml());
                return false;
            }
            return true;
        }

        /// <summary>
        /// check update
        /// </summary>
        /// <param name="con"></param>
        /// <param name="serialNo"></param>
        /// <returns></returns>
        public String doDUF010(HttpSsoConnection con, String serialNo)
        {
            logger.Info("update.doDUF010!");

            YsaUpdateMessageRequest req = new YsaUpdateMessageRequest(
            serialNo,
            YsadUtil.sadVertion,
            YsaApplication.getYsaClientVertion());

            req.serialNo = serialNo;
            req.system.reqtype = YsaUpdateMessageDef.MSG_TYPE_REQUEST;
            req.system.target = DEF_MSG_TARGET_DU01;
            req.system.function = DEF_MSG_FUNC_DUF010;
            req.system.version = "1.0";

            // メッセージ送信.
            String res = YsaUpdateMessageSender.sendMessageAndGetResponce(req);

            YsaUpdateMessageResponse ysaUpdMsgRes = YsaUpdateMessageResponse.pase(res);
            // The result XML is read before the status check and returned even when status is not
            // "0", so callers cannot treat a non-null return as success.
            String targetXml = ysaUpdMsgRes.GetResultXml();

            if (!ysaUpdMsgRes.status.Equals("0"))
            {
                logger.Error("get licence error > msg > " + ysaUpdMsgRes.message);
                logger.Error(">> " + ysaUpdMsgRes.GetOuterXml());
            }
            return targetXml;
        }


        /// <summary>
        /// get release info
        /// </summary>
        /// <returns></returns>
        public Du01ReleseInfo doDUF020(HttpSsoConnection con, String serialNo)
        {
            logger.Info("update.doDUF020!");

            YsaUpdateMessageRequest req = new YsaUpdateMessageRequest(serialNo,
                                YsadUtil.sadVertion,
                                YsaApplication.getYsaClientVertion());

            req.serialNo = serialNo;
            req.system.reqtype = YsaUpdateMessageDef.MSG_TYPE_REQUEST;
            req.system.target = DEF_MSG_TARGET_DU01;
            req.system.function = DEF_MSG_FUNC_DUF020;
            req.system.version = "1.0";

            // OSのログインアカウントを送付する。
            WindowsIdentity id = System.Security.Principal.WindowsIdentity.GetCurrent();
            System.Security.Principal.WindowsPrincipal principal
                = new System.Security.Principal.WindowsPrincipal(id);
            StringBuilder sb = new StringBuilder();
            // CDATA lets this free text go into paramXml without XML escaping.
            sb.Append("<user-info><![CDATA[\n");
            sb.AppendFormat("WinVer: {0}\n", OsUtil.getVertion());
            sb.AppendFormat("user name : {0}\n", principal.Identity.Name);
            sb.AppendFormat("role in Administrators :{0}\n",
                            principal.IsInRole(WindowsBuiltInRole.Administrator));
            sb.AppendFormat("role in PowerUser：{0}\n",
                            principal.IsInRole(WindowsBuiltInRole.PowerUser));
         　 sb.AppendFormat("role in User：{0}\n",
                            principal.IsInRole(WindowsBuiltInRole.User));
            // The identity is disposed once the roles are read; principal is not used after this
            // point.
            id.Dispose();
            sb.Append("]]></user-info>");
	        req.paramXml = sb.ToString();

            // メッセージ送信.
            String res = YsaUpdateMessageSender.sendMessageAndGetResponce(req);

            // The status is not checked here; an error reply still yields a Du01ReleseInfo built
            // from whatever the result nodes hold.
            YsaUpdateMessageResponse ysaUpdMsgRes = YsaUpdateMessageResponse.pase(res);

            // Each value is read by a relative XPath from the result node; the eight values are
            // passed to Du01ReleseInfo by position, so their order must match its constructor.
            String relese_version
                        = ysaUpdMsgRes.GetResultTargetNodeText("./relese-version");
            String update_required_sc
                        = ysaUpdMsgRes.GetResultTargetNodeText("./update-required-sc");
            String update_required_d
                        = ysaUpdMsgRes.GetResultTargetNodeText("./update-required-d");
            String update_required_updater
                        = ysaUpdMsgRes.GetResultTargetNodeText("./update-required-updater");
            String ysas_soft_version
                        = ysaUpdMsgRes.GetResultTargetNodeText("./ysas-soft-version");
            String ysad_soft_version
                        = ysaUpdMsgRes.GetResultTargetNodeText("./ysad-soft-version");
            String updater_soft_version
                        = ysaUpdMsgRes.GetResultTargetNodeText("./updater-soft-version");
            String module_xml_hash
                        = ysaUpdMsgRes.GetResultTargetNodeText("./module-xml-hash");

            Du01ReleseInfo relUpdInf
	                = new Du01ReleseInfo(relese_version, update_required_sc,
                                        update_required_d, update_required_updater,
    		                            ysas_soft_version, ysad_soft_version,
                                        updater_soft_version, module_xml_hash);

            logger.Debug(relUpdInf.ToString());

            return relUpdInf;
        }

        /// <summary>
        /// get company module xml
        /// </summary>
        /// <returns></returns>
        public String doDUF030(HttpSsoConnection con, String serialNo)
        {
            logger.Info("update.doDUF030!");

            YsaUpdateMessageRequest req = new YsaUpdateMessageRequest(serialNo,
                            YsadUtil.sadVertion,
                            YsaApplication.getYsaClientVertion());

            req.serialNo = serialNo;
            req.system.reqtype = YsaUpdateMessageDef.MSG_TYPE_REQUEST;
            req.system.target = DEF_MSG_TARGET_DU01;
            req.system.function = DEF_MSG_FUNC_DUF030;
            req.system.version = "1.0";

            // メッセージ送信.
            String res = YsaUpdateMessageSender.sendMessageAndGetResponce(req);

            YsaUpdateMessageResponse ysaUpdMsgRes = YsaUpdateMessageResponse.pase(res);
            // Returns the result XML with no status check or logging, unlike DUF010.
            String targetXml = ysaUpdMsgRes.GetResultXml();

            return targetXml;
        }

        /// <summary>
        /// get company module xml
        /// </summary>
        /// <returns></returns>
        public bool doDUF040(HttpSsoConnection con, String serialNo, String moduleXml)
        {
          try
          {
            logger.Info("update.doDUF040 !");

            YsaUpdateMessageRequest req 
                            = new YsaUpdateMessageRequest(serialNo,
                                                        YsadUtil.sadVertion,
                                                        YsaApplication.getYsaClientVertion());

            req.serialNo = serialNo;
            req.system.reqtype = YsaUpdateMessageDef.MSG_TYPE_DOWNLOAD;
            req.system.target = DEF_MSG_TARGET_DU01;
            req.system.function = DEF_MSG_FUNC_DUF040;
            req.system.version = "1.0";
            // The downloaded file goes into the temporary config folder; the caller's module XML
            // is sent as the request parameter.
            req.system.downloadPath = YsaProperty.V_SC_CFG_DIR_TMP;
            req.paramXml = moduleXml;

            String downloadFile 
                            = YsaUpdateMessageSender.sendMessageAndDownLoadFile(req);
            // Success means only that the sender returned a path; the file itself is not checked,
            // unlike in DUF050 and DUF060.
            if(downloadFile == null)
            {
                return false;
            }
            return true;
          }
          catch (Exception E)
          {
            logger.Debug(E.StackTrace);
            return false;
          }
        }


        /// <summary>
        /// get module xml
        /// </summary>
        /// <returns></returns>
        public bool doDUF050(HttpSsoConnection con, String serialNo, String localVersion)
        {
	      try
	      {
            logger.Info("update.doDUF050 !");
	
            YsaUpdateMessageRequest req
                                = new YsaUpdateMessageRequest(serialNo,
                                                        YsadUtil.sadVertion,
                                                        YsaApplication.getYsaClientVertion());

            req.serialNo = serialNo;
            req.system.reqtype = YsaUpdateMessageDef.MSG_TYPE_DOWNLOAD;
            req.system.target = DEF_MSG_TARGET_DU01;
            req.system.function = DEF_MSG_FUNC_DUF050;
            req.system.version = "1.0";
            req.system.downloadPath = YsaProperty.V_SC_CFG_DIR_TMP;
            // The caller's version is wrapped in an element, e.g. "1.2" becomes
            // <local-version>1.2</local-version>.
            req.paramXml = "<local-version>" + localVersion + "</local-version>";

            // zip取得
            String downloadFile = YsaUpdateMessageSender.sendMessageAndDownLoadFile(req);
            // File.Exists returns false for a null path, so a failed download ends here instead of
            // throwing.
            if(!File.Exists(downloadFile))
            {
                logger.Info("doDUF050 download faild : <local-version>" 
                                                    + localVersion);
                return false;
            }

            //  zip解凍
            using (ZipFile zip = new ZipFile(downloadFile))
            {
                logger.Debug("doDUF050 download : " + downloadFile);
                // Set on the ZipFile and passed again to ExtractAll below.
                zip.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently;
                String tmpExtracDir = YsaProperty.V_SC_CFG_DIR_COMPANY;

                // 展開先フォルダ外を指すエントリを含む場合は解凍しない
                String extractBaseDir = Path.GetFullPath(
                        String.IsNullOrEmpty(tmpExtracDir) ? "." : tmpExtracDir);
                // The trailing separator makes the prefix test match whole folder names: with base
                // C:\cfg\company, an entry resolving to C:\cfg\company2\a.xml fails the StartsWith
                // check.
                String extractBasePrefix = extractBaseDir.EndsWith(
                        Path.DirectorySeparatorChar.ToString())
                        ? extractBaseDir
                        : extractBaseDir + Path.DirectorySeparatorChar;
                foreach (ZipEntry entry in zip)
                {
                    String entryPath = Path.GetFullPath(
                            Path.Combine(extractBaseDir, entry.FileName));
                    // The comparison ignores case, as Windows paths do; an entry resolving to the
                    // base folder itself, such as "./", is allowed.
                    if (!entryPath.StartsWith(extractBasePrefix, StringComparison.OrdinalIgnoreCase)
                        && !entryPath.Equals(extractBaseDir, StringComparison.OrdinalIgnoreCase))
                    {
                        logger.Info("doDUF050 invalid entry path : " + entry.FileName);
                        return false;
                    }
                }
            
                // 解凍
                zip.ExtractAll(tmpExtracDir, ExtractExistingFileAction.OverwriteSilently);
            }

            return true;
	      }
      	  catch (Exception E)
          {
            logger.Debug(E.StackTrace);
            return false;
          }
        }

        /// <summary>
        /// update module.xml
        /// </summary>
        /// <returns></returns>
        public bool doDUF060(HttpSsoConnection con, String serialNo)
        {
	      try
	      {
	        logger.Info("update.doDUF060 !");
            YsaUpdateMessageRequest req
                                = new YsaUpdateMessageRequest(serialNo,
                                                        YsadUtil.sadVertion,
                                                        YsaApplication.getYsaClientVertion());

            req.serialNo = serialNo;
            req.system.reqtype = YsaUpdateMessageDef.MSG_TYPE_DOWNLOAD;
            req.system.target = DEF_MSG_TARGET_DU01;
            req.system.function = DEF_MSG_FUNC_DUF060;
            req.system.version = "1.0";
            req.system.downloadPath = YsaProperty.V_SC_CFG_DIR_TMP;

            String downloadFile 
                    = YsaUpdateMessageSender.sendMessageAndDownLoadFile(req);

            // A missing download leaves the current module info file untouched.
            if(!File.Exists(downloadFile))
            {
                return false;
            }
           
	        // The old file is deleted first because File.Copy without the overwrite flag throws
	        // when the target exists.
	        if(File.Exists(YsaProperty.V_SC_CFG_FILE_INFO_MODULE))
	        {
              File.Delete(YsaProperty.V_SC_CFG_FILE_INFO_MODULE);
	        }

	        File.Copy(downloadFile, YsaProperty.V_SC_CFG_FILE_INFO_MODULE);
            // Removes the downloaded copy from the temporary folder once it has been copied into
            // place.
            File.Delete(downloadFile);

	        logger.Debug("doDUF060 change Module.xml Completed : " + downloadFile);

            return true;
	      }
      	  catch (Exception E)
          {
            logger.Debug(E.StackTrace);
            return false;
          }   
        }

        /// <summary>
        /// update module.xml
        /// </summary>
        /// <returns></returns>
        public bool doDUF070(HttpSsoConnection con, String serialNo, String moduleXml)
        {
	      try
	      {
            logger.Info("update.doDUF070 !");

            YsaUpdateMessageRequest req
                                = new YsaUpdateMessageRequest(serialNo,
                                                        YsadUtil.sadVertion,
                                                        YsaApplication.getYsaClientVertion());

            req.serialNo = serialNo;
            req.system.reqtype = YsaUpdateMessageDef.MSG_TYPE_DOWNLOAD;
            req.system.target = DEF_MSG_TARGET_DU01;
            req.system.function = DEF_MSG_FUNC_DUF070;
            req.system.version = "1.0";
            req.system.downloadPath = YsaProperty.V_SC_CFG_DIR_TMP;
            // Same request shape as DUF040 apart from the function code; success again means only
            // a non-null path.
            req.paramXml = moduleXml;

            String downloadFile
                            = YsaUpdateMessageSender.sendMessageAndDownLoadFile(req);
            if(downloadFile == null)
            {
                return false;
            }

            return true;
	      }
      	 catch (Exception E)
          {
            logger.Debug(E.StackTrace);
            return false;
          }   
        }

        /// <summary>
        /// send status
        /// </summary>
        /// <returns></returns>
        public bool doDUF080(HttpSsoConnection con, String serialNo, String msg)
        {
	      try
	      {
            logger.Info("send.doDUF080 !");
                    
            YsaUpdateMessageRequest req
                                = new YsaUpdateMessageRequest(serialNo,
                                                        YsadUtil.sadVertion,
                                                        YsaApplication.getYsaClientVertion());

            req.serialNo = serialNo;
            req.system.reqtype = YsaUpdateMessageDef.MSG_TYPE_REQUEST;
            req.system.target = DEF_MSG_TARGET_DU01;
            req.system.function = DEF_MSG_FUNC_DUF080;
            req.system.version = "1.0";
            // msg goes into paramXml as given, without escaping, unlike the text in DUF999.
            req.paramXml = msg;

            String responce
                        = YsaUpdateMessageSender.sendMessageAndGetResponce(req);
            // Only a null reply counts as failure; the response status is not parsed.
            if(responce == null)
            {
                return false;
            }
            return true;
	      }
	      catch (Exception E)
          {
            logger.Debug(E.StackTrace);
            return false;
          }
        }

        /// <summary>
        /// send status
        /// </summary>
        /// <returns></returns>
        public bool doDUF999(HttpSsoConnection con, String serialNo, String errmsg)
        {
	      try
	      {
            logger.Info("send.doDUF999 !");

            YsaUpdateMessageRequest req 
                                = new YsaUpdateMessageRequest(serialNo,
                                                        YsadUtil.sadVertion,
                                                        YsaApplication.getYsaClientVertion());

            req.serialNo = serialNo;
            req.system.reqtype = YsaUpdateMessageDef.MSG_TYPE_REQUEST;
            req.system.target = DEF_MSG_TARGET_DU01;
            req.system.function = DEF_MSG_FUNC_DUF999;
            req.system.version = "1.0";
            // The report is text (stack traces hold '<' and '&'), so it goes into param escaped.
            req.paramXml = System.Security.SecurityElement.Escape(errmsg);

            // As in DUF080, only a null reply is a failure; the response body is not inspected.
            String responce = YsaUpdateMessageSender.sendMessageAndGetResponce(req);

            if(responce == null)
            {
                return false;
            }

            return true;
          }
          catch (Exception E)
          {
            logger.Debug(E.StackTrace);
            return false;
          }
        }

        /// <summary>
        /// Logs at debug level the name of the entry being extracted.
        /// </summary>
        private void ExtractProgressEvent(ExtractProgressEventArgs args)
        {
            logger.Debug(args.CurrentEntry.FileName);
        }
    }
}
