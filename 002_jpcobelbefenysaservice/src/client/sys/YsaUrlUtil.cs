/*
 * Supplies server URLs taken from YsaProperty. The fixed auth, index and root addresses of the
 * service and update servers are returned as they are. Action URLs are built as root + "/" +
 * target + "/" + an action suffix chosen by the request type.
 */
using System;
using System.Linq;
using System.Text;
using log4net;
using jp.co.belbefen.ysa.service.commons.sys;
using jp.co.belbefen.ysa.service.client.net;
using jp.co.belbefen.ysa.service.client.messaging;
using jp.co.belbefen.ysa.service.client.update;


/// SERVERの最上位URLを返すのが役目。
/// SERVERの最上位の場所を帰すのが役目。

namespace jp.co.belbefen.ysa.service.client.sys
{
    public static class YsaUrlUtil
    {
        public static string GetServiceAuthUrl()
        {
            return YsaProperty.V_URL_SERVICE_AUTH;
        }

        public static string GetServiceIndexUrl()
        {
            return YsaProperty.V_URL_SERVICE_INDEX;
        }

        /// <summary>
        /// ルートURLの取得
        /// </summary>
        /// <returns></returns>
        public static string GetServiceRootUrl()
        {
            return YsaProperty.V_URL_SERVICE_ROOT;
        }

        /// <summary>
        /// アクションURLの取得
        /// </summary>
        /// <param name="target"></param>
        /// <param name="reqType"></param>
        /// <returns></returns>
        public static string GetServiceActionUrl(string target, string reqType)
        {
            // For example, root "R", target "t" and the request type give "R/t/" followed by
            // URL_SERVICE_ACTION_REQUEST.
            StringBuilder sbf = new StringBuilder();
            sbf.Append(YsaProperty.V_URL_SERVICE_ROOT).Append("/");
            sbf.Append(target).Append("/");

            //送信要求
            if (reqType.Equals(YsaMessageDef.MSG_TYPE_REQUEST))
            {
                sbf.Append(YsaProperty.URL_SERVICE_ACTION_REQUEST);
            }
            //ファイルアップロード
            if (reqType.Equals(YsaMessageDef.MSG_TYPE_UPLOAD))
            {
                sbf.Append(YsaProperty.URL_SERVICE_ACTION_UPLOAD);
            }
            //ファイルダウンロード
            if (reqType.Equals(YsaMessageDef.MSG_TYPE_DOWNLOAD))
            {
                sbf.Append(YsaProperty.URL_SERVICE_ACTION_DOWNLOAD);
            }
            return sbf.ToString();
        }


        /// <summary>
        /// アクションURLの取得
        /// </summary>
        /// <param name="target"></param>
        /// <param name="reqType"></param>
        /// <returns></returns>
        public static string GetUpdateActionUrl(string target, string reqType)
        {
            StringBuilder sbf = new StringBuilder();
            // The update URL uses URL_UPDATE_ROOT but the same service action suffixes as
            // GetServiceActionUrl.
            sbf.Append(YsaProperty.URL_UPDATE_ROOT).Append("/");
            sbf.Append(target).Append("/");

            //送信要求
            if (reqType.Equals(YsaMessageDef.MSG_TYPE_REQUEST))
            {
                sbf.Append(YsaProperty.URL_SERVICE_ACTION_REQUEST);
            }
            //ファイルアップロード
            if (reqType.Equals(YsaMessageDef.MSG_TYPE_UPLOAD))
            {
                sbf.Append(YsaProperty.URL_SERVICE_ACTION_UPLOAD);
            }
            //ファイルダウンロード
            if (reqType.Equals(YsaMessageDef.MSG_TYPE_DOWNLOAD))
            {
                sbf.Append(YsaProperty.URL_SERVICE_ACTION_DOWNLOAD);
            }
            return sbf.ToString();
        }

        public static string GetUpdateIndexUrl()
        {
            return YsaProperty.V_URL_UPDATE_INDEX;
        }

        public static string GetUpdateAuthUrl()
        {
            return YsaProperty.V_URL_UPDATE_AUTH;
        }
    }
}
