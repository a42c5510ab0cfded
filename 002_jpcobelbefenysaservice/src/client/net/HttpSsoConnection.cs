/*
 * Abstract base for a logged-in HTTP connection. It keeps the authentication type, the login flag
 * and the credentials that a subclass sets in login, and it builds the default form fields sent
 * with requests. The constructor takes a single network adapter snapshot through the base class.
 * Subclasses supply isConnectServer and login and assign httpSsoMessaging, which callers use to
 * send requests.
 */
using System;
using log4net;
using jp.co.belbefen.ysa.service.client.sys;
namespace jp.co.belbefen.ysa.service.client.net {
    public abstract class HttpSsoConnection : HttpSsoConnectionBase {
        private static readonly ILog logger = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        public static string DEF_AUTH_BASIC = "BASIC";
        public static string DEF_AUTH_SESSION = "SESSION";
        /// <summary>
        /// Login timeout in seconds; HttpSsoConnectionUpdate.login passes it in place of the
        /// 300-second messaging default.
        /// </summary>
        protected static int DEF_LOGIN_TIME_OUT_SEC = 30;
        public ReportProgress progress;
        protected string authType = DEF_AUTH_SESSION;
        protected bool isLogin = false;
        protected string userId = "";
        protected string password = "";
        private YsaNetworkInfo info;
        public HttpSsoMessaging httpSsoMessaging;
        public HttpSsoConnection() {
            // The adapter is read once, here, and info is null when GetAvailableNetworkInfo finds
            // no adapter that qualifies. getDefaultFormItemCollection reads its properties later.
            info = GetAvailableNetworkInfo();
        }
        public abstract bool isConnectServer();
        /// <summary>
        /// ログインを処理する
        /// </summary>
        /// <param name="user">ユーザ名</param>
        /// <param name="passwd">パスワード</param>
        /// <returns>ログイン結果</returns>
        public abstract YsaLoginStatus login(string user, string passwd);

        public HttpFormItemCollection getDefaultFormItemCollection() {
            HttpFormItemCollection formItem = new HttpFormItemCollection();
            // userId is sent only once it holds a non-blank value, which happens when a subclass's
            // login stores it. Before that the field is left out.
            if (this.userId != null && !this.userId.Trim().Equals("")) {
                formItem.AddStringValue("userId", this.userId);
            }
            // The remaining fields are always added in this order: serial number, adapter IP and
            // MAC, computer name, then two version values.
            formItem.AddStringValue("serialNo", YsadUtil.serialNo);
            formItem.AddStringValue("ipAddress", info.IpAddress);
            formItem.AddStringValue("physicalAddress", info.PhysicalAddress);
            formItem.AddStringValue("computerName", info.ComputerName);
            formItem.AddStringValue("vd", YsadUtil.sadVertion);
            formItem.AddStringValue("vc", YsaApplication.getYsaClientVertion());

            return formItem;
        }
        /// <summary>
        /// 進捗状況を通知する
        /// </summary>
        /// <param name="par"></param>
        /// <param name="message"></param>
        public void setProgress(int par, string message) {
            // progress is an optional callback. With none attached, the report is dropped.
            if (progress != null) {
                progress(par, message);
            }
        }

        /// <summary>
        /// ログアウトを行う
        /// </summary>
        /// <returns></returns>
        public bool logout() {
            // Returns true and leaves isLogin and the stored credentials unchanged.
            return true;
        }
        public string getUserId() {
            return this.userId;
        }
        public string getPassword() {
            return this.password;
        }
        public string getAuthType() {
            return authType;
        }
        /// <summary>
        /// ログイン判定
        /// </summary>
        /// <returns>ログイン状態</returns>
        public bool isLogined() {
            return isLogin;
        }

    }
}
