/*
 * Connection to the update server. The constructor wires it to its own HttpSsoMessaging, so every
 * request shares one cookie container and therefore one server session. isConnectServer and both
 * login methods decide success by searching the response body for fixed marker strings, not by
 * status codes. login posts the default fields plus credentials to the update index page in one
 * request. loginBasic first checks the auth page, then posts credentials to the auth URL and to
 * the index.
 */
using System;
using System.Net;
using log4net;
namespace jp.co.belbefen.ysa.service.client.net {
    public class HttpSsoConnectionUpdate : HttpSsoConnection {
        private static readonly ILog logger = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// コンストラクタ
        /// </summary>
        public HttpSsoConnectionUpdate() {
            // Passes itself to the messaging object; requests made by any method here reuse the
            // cookies gathered by earlier ones.
            this.httpSsoMessaging = new HttpSsoMessaging(this);

        }
        /// <summary>
        /// サーバ疎通確認
        /// </summary>
        /// <returns></returns>
        public override bool isConnectServer() {
            try {
                logger.Debug("isConnectServer");
                // The null form makes this a GET with no body. Any exception, including a timeout
                // or an HTTP error status, ends in false.
                string str = httpSsoMessaging.sendFormAndGetMessage(YsaProperty.URL_UPDATE_AUTH, null);
                if (str.Contains("SMARTASSIST")) {
                    return true;
                }
            } catch (Exception ex) {
                logger.Debug(ex.ToString());
            }
            return false;
        }
        /// <summary>
        /// ログインを処理する
        /// </summary>
        /// <param name="user">ユーザ名</param>
        /// <param name="passwd">パスワード</param>
        /// <returns>ログイン結果</returns>
        public override YsaLoginStatus login(string user, string passwd) {
            try {
                logger.Info("login.start");
                HttpFormItemCollection formItem = this.getDefaultFormItemCollection();
                formItem.AddStringValue("auth_mode", "basic");
                formItem.AddStringValue("submit", "login");
                formItem.AddStringValue("user", user);
                formItem.AddStringValue("password", passwd);
                // The user name is sent under both user and userId.
                formItem.AddStringValue("userId", user);
                // Uses the 30-second login timeout instead of the 300-second default.
                string result = httpSsoMessaging.sendFormAndGetMessage(YsaProperty.V_URL_UPDATE_INDEX,
                    formItem
                    ,DEF_LOGIN_TIME_OUT_SEC
                );

                // The serial marker is tested first, so a body that contains both markers maps to
                // CAN_NOT_USE_SERIAL.
                if (result.Contains("user is cannot login serial")) {
                    return YsaLoginStatus.CAN_NOT_USE_SERIAL;
                } else if (!result.Contains("login complete")) {
                    logger.Info("login faild :" + user);
                    return YsaLoginStatus.LOGIN_FAILD;
                } else {
                    logger.Info("login complete :" + user);
                    // Credentials and the login flag are stored only on this path; a failure
                    // leaves the earlier values as they were.
                    this.userId = user;
                    this.password = passwd;
                    this.isLogin = true;
                    return YsaLoginStatus.LOGIN_OK;
                }
            } catch (WebException wex) {
                // A WebException from the request, such as a connection failure or an error status
                // thrown by GetResponse, is reported as SERVER_NOT_RESPONSE. Any other exception
                // falls through to LOGIN_FAILD.
                logger.Debug(wex.ToString());
                logger.Debug(wex.StackTrace);
                return YsaLoginStatus.SERVER_NOT_RESPONSE;
            } catch (Exception ex) {
                logger.Debug(ex.ToString());
                logger.Debug(ex.StackTrace);
            }
            return YsaLoginStatus.LOGIN_FAILD;

        }
        public bool loginBasic(string user, string passwd) {
            try {
                logger.Info("update login.start");
                // Unlike login, the credentials are stored before any request and stay set even
                // when this method returns false. isLogin is never set here.
                this.userId = user;
                this.password = passwd;
                logger.Debug("login.start");
                HttpFormItemCollection formItem = new HttpFormItemCollection();
                // An empty collection is not null, so it passes through
                // writeHttpRequestStreamForForm. With Count 0, that method posts nothing and
                // leaves the request a GET.
                string indexResult = httpSsoMessaging.sendFormAndGetMessage(YsaProperty.URL_UPDATE_AUTH, formItem);
                if (!indexResult.Contains("SMARTASSIST")) {
                    return false;
                }
                logger.Info("index.true");
                // The same collection is reused, so both following requests post these four
                // fields.
                formItem.AddStringValue("auth_mode", "basic");
                formItem.AddStringValue("submit", "Login");
                formItem.AddStringValue("j_username", user);
                formItem.AddStringValue("j_password", passwd);

                string str = httpSsoMessaging.sendFormAndGetMessage(YsaProperty.V_URL_UPDATE_AUTH,
                    formItem
                );
                logger.Debug(str);
                //サイトログイン
                str = httpSsoMessaging.sendFormAndGetMessage(YsaProperty.V_URL_UPDATE_INDEX,
                    formItem
                );
                logger.Debug(str);
                // Only the index response decides the result; the auth response body is just
                // logged.
                if (!str.Contains("login complete")) {
                    return false;
                }
                return true;
            } catch (Exception ex) {
                logger.Debug(ex.ToString());
            }
            return false;
        }
    }
}
