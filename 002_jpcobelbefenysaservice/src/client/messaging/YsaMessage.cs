/*
 * Decrypts a request file into XML, parses it into a request, posts that XML as a multipart form
 * to a service URL chosen by the request's target and reqtype, and writes the reply encrypted to
 * the response path given at construction. LoadFile has to succeed first, because sending reads
 * the request and srcXml that it stores. Request and upload replies are saved as returned, while a
 * download streams its body to downloadPath and saves a response XML built from the returned
 * string. Network failures and exceptions write a failure response instead, and the loaded request
 * file is deleted afterwards when isAutoRequestFileDelete is set.
 */
using Ionic.Zip;
using System;
using System.IO;
using System.Reflection;
using System.Xml;
using jp.co.belbefen.ysa.service.client.net;
using jp.co.belbefen.ysa.service.client.sys;
using jp.co.belbefen.ysa.service.commons.utils;
using log4net;

namespace jp.co.belbefen.ysa.service.client.messaging
{
    public class YsaMessage
    {
        private readonly ILog logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Multipart field names: the request XML always goes in the first, an optional file in the
        /// second.
        /// </summary>
        private static string DEF_REQUEST_XML_FORM_NAME = "requestXml";
        private static string DEF_REQUEST_UPLOAD_FORM_NAME = "uploadFile";
        /// <summary>
        /// Null until LoadFile parses a request; every send branch reads its system section.
        /// </summary>
        public YsaMessageRequest request;

        string srcFile = "";
        string srcXml = "";

        string resFile = "";

        /// <summary>
        /// When true, the finally block of the send deletes the loaded request file whether the
        /// send succeeded, failed or matched no branch.
        /// </summary>
        public bool isAutoRequestFileDelete = true;

        /// <summary>
        /// resFile is the one path every outcome of the send writes its encrypted response to.
        /// </summary>
        public YsaMessage(String resFile) {
            this.resFile = resFile;
        }

        private string getSaveFileName()
        {
            return resFile;
        }

        /// <summary>
        /// srcFile is assigned only after parsing succeeds, so a file that fails to load is never
        /// the one deleted later; any failure is logged at Debug only and gives false.
        /// </summary>
        public bool LoadFile(string srcFile)
        {
            try
            {
                srcXml = DesCriptUtil.DecryptFile(srcFile);
                paseRequestXml();
                this.srcFile = srcFile;

                return true;
            }
            catch (Exception e) {
                logger.Debug(e.Message);
                logger.Debug(e.StackTrace);
                return false;
            }
        }

        /// <summary>
        /// LoadXml throws on malformed XML, which LoadFile catches, so this returns true whenever
        /// it returns.
        /// </summary>
        private bool paseRequestXml()
        {
            XmlDocument dom = new XmlDocument();
            dom.LoadXml(srcXml);
            logger.Debug(srcXml);
            request = YsaMessageRequest.paseXml(dom);
            return true;
        }

        private string getSubmitUrl() {
            return YsaUrlUtil.GetServiceActionUrl(request.system.target ,request.system.reqtype);
        }


        /// <summary>
        /// The three reqtype checks are independent ifs; a reqtype matching none of them sends
        /// nothing, writes no response file and still returns true.
        /// </summary>
        public bool sendMessageAndSaveResponce() {
            HttpSsoConnection conn = YsaApplication.getServiceConnection();
            HttpFormItemCollection formCol = conn.getDefaultFormItemCollection();
            try
            {
                if (request.system.reqtype.Equals(YsaMessageDef.MSG_TYPE_REQUEST))
                {
                    formCol.AddStringValue(DEF_REQUEST_XML_FORM_NAME, srcXml);
                    String msgResponse = conn.httpSsoMessaging.sendMultiFormAndGetMessage(getSubmitUrl(), formCol);
                    DesCriptUtil.EncryptFile(msgResponse, getSaveFileName());
                }
                if (request.system.reqtype.Equals(YsaMessageDef.MSG_TYPE_UPLOAD))
                {
                    formCol.AddStringValue(DEF_REQUEST_XML_FORM_NAME, srcXml);
                    // The file is attached only if its path is non-empty and exists; otherwise
                    // just the XML is posted.
                    if (request.system.uploadFile != null && !request.system.uploadFile.Equals("") && File.Exists(request.system.uploadFile))
                    {
                        formCol.AddFileValue(DEF_REQUEST_UPLOAD_FORM_NAME, request.system.uploadFile);
                    }
                    String msgResponse = conn.httpSsoMessaging.sendMultiFormAndGetMessage(getSubmitUrl(), formCol);
                    DesCriptUtil.EncryptFile(msgResponse, getSaveFileName());
                }
                if (request.system.reqtype.Equals(YsaMessageDef.MSG_TYPE_DOWNLOAD))
                {
                    formCol.AddStringValue(DEF_REQUEST_XML_FORM_NAME, srcXml);
                    // Unlike the upload branch, the file's existence is not checked here before
                    // attaching it.
                    if (request.system.uploadFile != null && !request.system.uploadFile.Equals("")) {
                        formCol.AddFileValue(DEF_REQUEST_UPLOAD_FORM_NAME, request.system.uploadFile);
                    }
                    // The folder of the full path, so a bare file name is taken in the current
                    // folder. An empty path throws into the catch block.
                    if (!Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(request.system.downloadPath)))) {
                        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(request.system.downloadPath)));
                    }
                    String msgResponse;
                    YsaMessageResponse res = null;
                    // The body goes to downloadPath; a null return marks a failed transfer.
                    msgResponse = conn.httpSsoMessaging.sendMultiFormAndSaveResponse(getSubmitUrl(), formCol, request.system.downloadPath);
                    // Failure is recorded as status "false", errorcode "10" in the response file,
                    // and the method returns false.
                    if (msgResponse == null)
                    {
                        logger.Error("ダウンロード失敗しました：" + getSubmitUrl() + "," + request.system.downloadPath);
                        res = YsaMessageResponse.create(request);
                        res.status = "false";
                        res.errorcode = "10";
                        res.message = "net work error!";
                        DesCriptUtil.EncryptFile(res.getXml(), getSaveFileName());
                        return false;
                    }
                    else
                    {
                        res = YsaMessageResponse.create(request, msgResponse);
                        String strRes = res.getXml();
                        logger.Info(strRes);
                        DesCriptUtil.EncryptFile(strRes, getSaveFileName());
                    }
                }
                return true;
            }
            catch (Exception e) {
                // Any exception in the branches, such as a directory that cannot be created,
                // writes the same failure response as a null download.
                YsaMessageResponse res = YsaMessageResponse.create(request);
                logger.Error("ダウンロード失敗しました：" + getSubmitUrl() + "," + request.system.downloadPath);
                logger.Error(e.ToString());
                logger.Error(e.StackTrace);
                res = YsaMessageResponse.create(request);
                res.status = "false";
                res.errorcode = "10";
                res.message = "net work error!";
                DesCriptUtil.EncryptFile(res.getXml(), getSaveFileName());
                return false;
            }
            finally
            {
                // Runs after either return, so the request file is removed even on failure.
                if (isAutoRequestFileDelete && File.Exists(srcFile)) {
                    File.Delete(srcFile);
                }
            }
        }

    }
}
