/*
 * Subclass of HttpSsoConnection that creates a HttpSsoMessaging bound to itself and uses it to
 * probe the auth server and to log in by posting a form. Both public methods judge the server's
 * reply by looking for fixed substrings in the response body, not by status codes. A login stores
 * the credentials and sets the login flag only on success; every other path leaves those fields as
 * they were. Exceptions are logged at debug level and turned into false or a status value, so they
 * do not propagate to callers.
 */
using System;
using System.Net;
using System.Reflection;
using jp.co.belbefen.ysa.service.commons.utils;
using log4net;

namespace jp.co.belbefen.ysa.service.client.net
{
    /// <summary>
    /// service connection.
    /// </summary>
    public class HttpSsoConnectionService : HttpSsoConnection
    {
        // ロガー
        private static readonly ILog logger =
            LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// constractor.
        /// </summary>
        public HttpSsoConnectionService()
        {
            // Created per instance with a reference back to this connection; both methods below
            // send through it, so it must exist before either is called.
            httpSsoMessaging = new HttpSsoMessaging(this);
        }

        /// <summary>
        /// Determine whether the AUTH server can be connected.
        /// </summary>
        /// <returns>
        /// result.
        /// </returns>
        public override Boolean isConnectServer()
        {
            try
            {
                logger.Debug("isConnectServer");
                // Sends no form fields; only the returned body text is used.
                String result
                            = httpSsoMessaging.sendFormAndGetMessage(YsaProperty.URL_SERVICE_AUTH, null);

                // Reachability depends on a marker string in the body: a reply without
                // "SMARTASSIST" counts as not connectable even when the HTTP request succeeded. A
                // null result throws here and is caught below, giving false.
                if (result.Contains("SMARTASSIST"))
                {
                    return true;
                }
                return false;
            }
            catch (Exception e)
            {
                // Any failure, including network errors, is reported only as false.
                logger.Debug(e.ToString());
            }
            return false;
        }

        /// <summary>
        /// try login.
        /// </summary>
        /// <returns>login status</returns>
        public override YsaLoginStatus login(String user, String passwd)
        {
            try
            {
                logger.Debug("login.start");
                // Starts from the base class's default fields and adds the login fields; the user
                // name goes into both "user" and "userId".
                HttpFormItemCollection form = getDefaultFormItemCollection();
                form.AddStringValue("auth_mode", "basic");
                form.AddStringValue("submit", "login");
                form.AddStringValue("user", user);
                form.AddStringValue("password", passwd);
                form.AddStringValue("userId", user);
                // Uses the login-specific timeout rather than the default one.
                String result = httpSsoMessaging.sendFormAndGetMessage
                            (YsaProperty.V_URL_SERVICE_INDEX, form, DEF_LOGIN_TIME_OUT_SEC);
                
                // The serial check comes first, so a reply containing both the serial message and
                // "login complete" is reported as CAN_NOT_USE_SERIAL.
                if (result.Contains("user is cannot login serial"))
                {
                    return YsaLoginStatus.CAN_NOT_USE_SERIAL;
                }
                else if (!result.Contains("login complete"))
                {
                    logger.Info("login faild :" + user);
                    return YsaLoginStatus.LOGIN_FAILD;
                }
                else
                {
                    logger.Info("login complete :" + user);
                    // Credentials and isLogin are set only here; failed attempts leave any earlier
                    // login state untouched.
                    this.userId = user;
                    this.password = passwd;
                    this.isLogin = true;
                    return YsaLoginStatus.LOGIN_OK;
                }
            }
            catch (WebException E)
            {
                // WebException (timeout, connection failure, HTTP error status) maps to
                // SERVER_NOT_RESPONSE; it must be caught before the general Exception handler
                // below.
                logger.Debug(E.ToString());
                logger.Debug(E.StackTrace);
                return YsaLoginStatus.SERVER_NOT_RESPONSE;
            }
            catch (Exception E)
            {
                logger.Debug(E.ToString());
                logger.Debug(E.StackTrace);
            }

            // Other exceptions, such as a null result making Contains throw, fall through to
            // LOGIN_FAILD.
            return YsaLoginStatus.LOGIN_FAILD;
        }
    }
}
