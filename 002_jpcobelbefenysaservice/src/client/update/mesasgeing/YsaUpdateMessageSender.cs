/*
 * Sends update requests over the connection from YsaApplication.getUpdateConnection, choosing the
 * form layout by request.system.reqtype. Plain requests send a simple form with the request XML.
 * Uploads send a multipart form that may also attach uploadFile. Downloads send a multipart form
 * whose response is saved to downloadPath. The static methods return the server reply, or "" or
 * null when the type does not match or the download fails. The instance method sends any of the
 * three types, ignores the reply and reports only whether a download threw.
 */
using jp.co.belbefen.ysa.service.client.net;
using jp.co.belbefen.ysa.service.client.sys;
using System;
using System.Windows.Forms;
using jp.co.belbefen.ysa.service.commons.sys;
using System.IO;

namespace jp.co.belbefen.ysa.service.client.update.mesasgeing
{
    /// <summary>
    /// ysaメッセージ送信クラスです
    /// </summary>
    public class YsaUpdateMessageSender
    {
        /// <summary>
        /// Used only by the instance method; the static methods each get their own local logger
        /// because they cannot reach this field.
        /// </summary>
        private readonly log4net.ILog logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);


        /// <summary>
        /// Form field names carrying the request XML and the attached file.
        /// </summary>
        private static String DEF_REQUEST_XML_FORM_NAME = "requestXml";
        private static String DEF_REQUEST_UPLOAD_FORM_NAME = "uploadFile";

        /// <summary>
        /// The URL depends on both target and reqtype, so each target and type pair has its own
        /// endpoint.
        /// </summary>
        private String getSubmitUrl(YsaUpdateMessageRequest request)
        {
            return YsaUrlUtil.GetUpdateActionUrl(request.system.target, request.system.reqtype);
        }

        /// <summary>
        /// Handles only request and upload types and returns the reply text; any other reqtype
        /// returns "" without contacting the server.
        /// </summary>
        public static String sendMessageAndGetResponce(YsaUpdateMessageRequest request)
        {
            log4net.ILog logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);


            HttpSsoConnection conn = YsaApplication.getUpdateConnection();
            // Starts from the connection's default form items and adds the request fields on top.
            HttpFormItemCollection col = conn.getDefaultFormItemCollection();

            if (request.system.reqtype.Equals(YsaUpdateMessageDef.MSG_TYPE_REQUEST))
            {
                col.AddStringValue(DEF_REQUEST_XML_FORM_NAME, request.toXml());
                return conn.httpSsoMessaging.sendFormAndGetMessage(
                        YsaUrlUtil.GetUpdateActionUrl(request.system.target, request.system.reqtype),
                        col);
            }
            else if (request.system.reqtype.Equals(YsaUpdateMessageDef.MSG_TYPE_UPLOAD))
            {
                col.AddStringValue(DEF_REQUEST_XML_FORM_NAME, request.toXml());
                // An empty, null or nonexistent uploadFile is skipped without notice; the request
                // XML is still sent.
                if (request.system.uploadFile != null && !request.system.uploadFile.Equals(""))
                {
                    if (System.IO.File.Exists(request.system.uploadFile))
                    {
                        col.AddFileValue(DEF_REQUEST_UPLOAD_FORM_NAME, request.system.uploadFile);
                    }
                }

                return conn.httpSsoMessaging.sendMultiFormAndGetMessage(
                        YsaUrlUtil.GetUpdateActionUrl(request.system.target, request.system.reqtype),
                        col);
            }
            return "";
        }


        /// <summary>
        /// Handles only the download type. It returns whatever sendMultiFormAndSaveResponse
        /// returns, and null for other types or when sending throws, so callers detect failure by
        /// null.
        /// </summary>
        public static String sendMessageAndDownLoadFile(YsaUpdateMessageRequest request)
        {
            log4net.ILog logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);


            HttpSsoConnection conn = YsaApplication.getUpdateConnection();
            HttpFormItemCollection col = conn.getDefaultFormItemCollection();
            if (request.system.reqtype.Equals(YsaUpdateMessageDef.MSG_TYPE_DOWNLOAD))
            {
                // downloadPath must contain a directory part. A bare file name gives an empty
                // directory name, which CreateDirectory rejects with an exception before the try
                // below.
                if (!Directory.Exists(Path.GetDirectoryName(request.system.downloadPath)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(request.system.downloadPath));
                }

                col.AddStringValue(DEF_REQUEST_XML_FORM_NAME, request.toXml());
                // Unlike the upload branch, the file is attached without a File.Exists check.
                if (request.system.uploadFile != null && !request.system.uploadFile.Equals(""))
                {
                    col.AddFileValue(DEF_REQUEST_UPLOAD_FORM_NAME, request.system.uploadFile);
                }
                String resStr;
                // Only the send itself is guarded; exceptions from building the form reach the
                // caller.
                try
                {
                    resStr =
                        conn.httpSsoMessaging.sendMultiFormAndSaveResponse(
                            YsaUrlUtil.GetUpdateActionUrl(request.system.target, request.system.reqtype),
                            col, request.system.downloadPath);
                }
                catch (System.Exception ex)
                {
                    logger.Info("download falid!!");
                    logger.Info(ex.ToString());
                    logger.Info(ex.StackTrace);
                    return null;
                }


                return resStr;
            }

            return null;

        }
        /// <summary>
        /// リクエストメッセージを送信し、通信結果を、メッセージクラスに展開し返す
        /// </summary>
        public Boolean sendMessageAndSaveResponce(YsaUpdateMessageRequest request)
        {
            HttpSsoConnection conn = YsaApplication.getUpdateConnection();
            // Unlike the static methods, this starts from an empty collection instead of the
            // connection's default form items.
            HttpFormItemCollection col = new HttpFormItemCollection();

            if (request.system.reqtype.Equals(YsaUpdateMessageDef.MSG_TYPE_REQUEST))
            {
                col.AddStringValue(DEF_REQUEST_XML_FORM_NAME, request.toXml());
                // The reply is ignored; only an exception signals failure here.
                conn.httpSsoMessaging.sendFormAndGetMessage(
                    getSubmitUrl(request),
                    col);

            }
            else if (request.system.reqtype.Equals(YsaUpdateMessageDef.MSG_TYPE_UPLOAD))
            {
                col.AddStringValue(DEF_REQUEST_XML_FORM_NAME, request.toXml());
                if (request.system.uploadFile != null && !request.system.uploadFile.Equals(""))
                {
                    if (System.IO.File.Exists(request.system.uploadFile))
                    {
                        col.AddFileValue(DEF_REQUEST_UPLOAD_FORM_NAME, request.system.uploadFile);
                    }
                }
                conn.httpSsoMessaging.sendMultiFormAndGetMessage(
                    getSubmitUrl(request),
                    col);
            }
            else if (request.system.reqtype.Equals(YsaUpdateMessageDef.MSG_TYPE_DOWNLOAD))
            {
                if (!Directory.Exists(Path.GetDirectoryName(request.system.downloadPath)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(request.system.downloadPath));
                }

                col.AddStringValue(DEF_REQUEST_XML_FORM_NAME, request.toXml());
                if (request.system.uploadFile != null && !request.system.uploadFile.Equals(""))
                {
                    col.AddFileValue(DEF_REQUEST_UPLOAD_FORM_NAME, request.system.uploadFile);
                }
                try
                {
                    conn.httpSsoMessaging.sendMultiFormAndSaveResponse(
                        getSubmitUrl(request),
                        col, request.system.downloadPath);
                    YsaUpdateMessageResponse.create(request);

                }
                catch (System.Exception ex)
                {
                    logger.Info("download falid!!");
                    logger.Info(ex.ToString());
                    logger.Info(ex.StackTrace);
                    return false;
                }

            }
            return true;
        }
    }
}
