/*
 * Sends HTTP requests for a connection and reads or saves the responses. Each instance keeps one
 * cookie container, so the server session carries across calls. Form requests go through
 * sendFormMessage, which URL-encodes the fields and posts again after a redirect until the final
 * URI is reached; multipart requests go through sendMultiFormMessage, which does not post again.
 * The GetMessage variants return the body as UTF-8 text. sendFormAndSaveResponse and
 * sendMultiFormAndSaveResponse write the body to disk, the latter only for octet-stream replies
 * and through a temporary file renamed when complete. Callers dispose the HttpWebResponse objects
 * they get back.
 */
using System;
using System.Text;
using System.Net;
using System.Collections.Generic;
using System.IO;
using log4net;
namespace jp.co.belbefen.ysa.service.client.net {
    /// <summary>
    /// Httpの送受信を行うクラス
    /// </summary>
    public class HttpSsoMessaging {
        private static readonly ILog logger = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        //HTTPヘッダキーを大文字小文字両メソッドで取れるように定義しました。
        private static string HTTP_HADER_CONTENT_TYPE = "Content-Type";
        private static string HTTP_HADER_CONTENT_DISPOSITION = "Content-Disposition";
        /// <summary>
        /// Compared with Equals, so only a Content-Type of exactly this string, with no parameters,
        /// counts as a file download.
        /// </summary>
        private static string DEF_CONTENT_TYPE_APPLICATION = "application/octet-stream";
        private static string DEF_CONTENT_TYPE_TEXT = "text/html;charset=UTF-8";

        /// <summary>
        /// Default timeout in seconds; it is multiplied by 1000 because HttpWebRequest.Timeout
        /// takes milliseconds.
        /// </summary>
        private static int DEF_DEFAULT_TIME_OUT_SEC = 300;
        private HttpSsoConnection con;
        /// <summary>
        /// Set to true, so every request logs its headers and cookies through dumpHeader.
        /// </summary>
        private bool isDebug = true;
        private Dictionary<string, string> httpHeader = new Dictionary<string, string>();
        /// <summary>
        /// Shared by every request from this instance, so cookies set at login are sent with later
        /// requests.
        /// </summary>
        private CookieContainer cookieContainer = new CookieContainer();
        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="con"></param>
        public HttpSsoMessaging(HttpSsoConnection con) {
            this.con = con;
        }
        /// <summary>
        /// ダウンロード対象のファイル名を取得する。
        /// ヘッダから取得します。
        /// </summary>
        /// <param name="webres">レスポンスオブジェクト</param>
        /// <returns>ファイル名</returns>
        private string getDownLoadFileName(WebResponse webres) {
            string contentDisposition = webres.Headers[HTTP_HADER_CONTENT_DISPOSITION];
            // Takes the text after the first semicolon, then the text after the first equals sign,
            // and strips the quotes; for example, attachment; filename="a.zip" gives a.zip. The
            // header must be present with at least one semicolon and one equals sign, and anything
            // after a second equals sign is dropped.
            string str = contentDisposition.Split(';')[1];
            return str.Split('=')[1].Replace("\"", "");
        }
        /// <summary>
        /// HTTPヘッダの内容をログに出力する。
        /// </summary>
        private void dumpHeader(HttpWebRequest webreq, HttpWebResponse webres, string url) {
            foreach (String key in webres.Headers.AllKeys) {
                logger.Debug("webres http req header : " + key + "=" + webres.Headers[key]);
            }
            // Lists every cookie the shared container would send to the requested URL, not only
            // those set by this response.
            foreach (Cookie ck in webreq.CookieContainer.GetCookies(new Uri(url))) {
                logger.Debug("http cookie : " + ck.Name + "=" + ck.Value);
            }
            logger.Debug("webres.StatusCode:" + webres.StatusCode);
            logger.Debug("webres.StatusDescription:" + webres.StatusDescription);
            logger.Debug("webres.ResponseUri:" + webres.ResponseUri);
        }
        /// <summary>
        /// 指定したパスがフォルダ直下のファイルであるかを判定する。
        /// </summary>
        private static bool isDirectChild(string baseDir, string path) {
            char[] seps = { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar };
            // Both paths are resolved to absolute form, and the parent folder of path is compared
            // with baseDir, ignoring case and trailing separators. An empty baseDir means the
            // current folder. Example: base C:\dl gives true for C:\dl\a.zip, but false for
            // C:\dl\sub\a.zip and for C:\x.zip, which is what C:\dl\..\x.zip resolves to.
            string fullBase = Path.GetFullPath(string.IsNullOrEmpty(baseDir) ? "." : baseDir).TrimEnd(seps);
            string fullPath = Path.GetFullPath(path);
            string parent = Path.GetDirectoryName(fullPath);
            // A path ending in a separator has no file name and a root has no parent; both are
            // rejected.
            if (parent == null || string.IsNullOrEmpty(Path.GetFileName(fullPath))) {
                return false;
            }
            return string.Equals(parent.TrimEnd(seps), fullBase, StringComparison.OrdinalIgnoreCase);
        }
        private string readTextStream(HttpWebResponse webres) {
            string ret = "";
            using (Stream st = webres.GetResponseStream()) {
                // The body is always decoded as UTF-8, whatever charset the response declares.
                using (StreamReader sr = new StreamReader(st, System.Text.Encoding.UTF8)) {
                    ret = sr.ReadToEnd();
                    sr.Close();
                }
                st.Close();
            }
            return ret;
        }
        /// <summary>
        /// リクエストを実行する
        /// ファイルはダウンロードしない
        /// レスポンスを返す
        /// </summary>
        /// <param name="url">送信先URL</param>
        /// <param name="enc">エンコード</param>
        /// <returns>ヘッダデータ格納オブジェクト</returns>
        public HttpWebResponse sendFormMessage(string url, HttpFormItemCollection formItemCollection, System.Text.Encoding enc) {
            return sendFormMessage(url, formItemCollection, enc, DEF_DEFAULT_TIME_OUT_SEC);
        }
        public HttpWebResponse sendFormMessage(string url, HttpFormItemCollection formItemCollection, System.Text.Encoding enc, int timeout_sec) {
            logger.Debug("START sendFormMessage");
            logger.Debug("request url:" + url);
            HttpWebResponse webres = null;
            try {
                HttpWebRequest webreq = (HttpWebRequest)HttpWebRequest.Create(url);
                // GZip-encoded replies are unpacked automatically.
                webreq.AutomaticDecompression = DecompressionMethods.GZip;
                webreq.KeepAlive = false;
                webreq.AllowAutoRedirect = true;
                // timeout_sec is converted to milliseconds; for example, the login value 30
                // becomes 30000.
                webreq.Timeout = 1000 * timeout_sec;
                webreq.CookieContainer = cookieContainer;
                // A null collection sends no body and leaves the method GET.
                if (formItemCollection != null) {
                    formItemCollection.writeHttpRequestStreamForForm(webreq, enc);
                }
                // GetResponse throws WebException for error statuses, which the catch below logs
                // and rethrows.
                webres = (HttpWebResponse)webreq.GetResponse();
                if (isDebug) {
                    dumpHeader(webreq, webres, url);
                }
                // Taken before the comparison so that the repeated call targets the final URL.
                string resUrl = "" + webres.ResponseUri;
                // After an automatic redirect, the same form is posted again to the final URL.
                // This recurses until the response URI equals the requested URI; both are compared
                // in canonical form, so "HTTP://Host:80/a" equals "http://host/a".
                if (!webreq.RequestUri.Equals(webres.ResponseUri)) {
                    // The intermediate body is read and logged, and that response is closed before
                    // the new request, so only the final response is returned open.
                    string str = readTextStream(webres);
                    logger.Debug(str);
                    webres.Close();
                    // Each repeat rebuilds the form body from the same collection, and the
                    // response it returns replaces webres.
                    webres = sendFormMessage(resUrl, formItemCollection, enc, timeout_sec);
                }
                logger.Debug("END sendFormMessage");
            } catch (WebException wex) {
                logger.Debug(wex.Message);
                logger.Debug(wex.Source);
                logger.Debug(wex.Data);
                logger.Debug(wex.StackTrace);
                // Only WebException is caught and logged here. It is rethrown, and
                // HttpSsoConnectionUpdate.login maps it to SERVER_NOT_RESPONSE.
                throw wex;
            }
            return webres;
        }
        /// <summary>
        /// リクエストを実行する
        /// ファイルはダウンロードしない
        /// レスポンスの本文を返す
        /// </summary>
        /// <param name="url">送信先URL</param>
        /// <param name="formItemCollection">送信データ</param>
        /// <returns>レスポンス文字列</returns>
        public string sendFormAndGetMessage(string url, HttpFormItemCollection formItemCollection) {
            return sendFormAndGetMessage(url, formItemCollection, DEF_DEFAULT_TIME_OUT_SEC);
        }

        public string sendFormAndGetMessage(string url, HttpFormItemCollection formItemCollection, int timeout) {
            logger.Info("START sendFormAndGetMessage");
            string retStr = "";
            using (HttpWebResponse webres = sendFormMessage(url, formItemCollection, System.Text.Encoding.UTF8, timeout)) {
                // For an octet-stream reply the file name is only logged, and the body is still
                // returned as text. The Content-Type header must be present, because Equals is
                // called on it.
                if (webres.Headers[HTTP_HADER_CONTENT_TYPE].Equals(DEF_CONTENT_TYPE_APPLICATION)) {
                    string filename = getDownLoadFileName(webres);
                    logger.Debug(filename);
                }
                retStr = readTextStream(webres);
                webres.Close();
            }
            logger.Debug(retStr);
            logger.Info("END sendFormAndGetMessage  ---------------------");
            return retStr;
        }
        /// <summary>
        /// Formリクエストを実行し、指定したファイルに保存する
        /// </summary>
        /// <param name="url">送信URL</param>
        /// <param name="formItemCollection">送信データ</param>
        /// <param name="filePath">保存ファイル</param>
        /// <returns>成否</returns>
        public bool sendFormAndSaveResponse(string url, HttpFormItemCollection formItemCollection, String filePath) {
            logger.Debug("START sendFormAndSaveResponse");
            // Uses the 300-second default timeout and the same redirect handling as text requests.
            using (WebResponse webres = sendFormMessage(url, formItemCollection, System.Text.Encoding.UTF8)) {
                using (Stream str = webres.GetResponseStream()) {
                    // FileMode.Create overwrites any existing file at filePath, and the body is
                    // copied unchanged whatever its content type.
                    using (FileStream fs = new FileStream(filePath, FileMode.Create, FileAccess.Write)) {
                        str.CopyTo(fs);
                        fs.Close();
                    }
                    str.Close();
                }
                webres.Close();
            }
            logger.Debug("END sendFormAndSaveResponse  ---------------------");
            // Returns true whenever no exception is thrown; errors reach the caller.
            return true;
        }
        /// <summary>
        /// リクエストを実行する
        /// ファイルはダウンロードしない
        /// レスポンスを返す
        /// 送信はMultipartForm形式で処理する
        /// </summary>
        /// <param name="url">送信先URL</param>
        /// <param name="enc">エンコード</param>
        /// <returns>ヘッダデータ格納オブジェクト</returns>
        public HttpWebResponse sendMultiFormMessage(string url, HttpFormItemCollection formItemCollection, System.Text.Encoding enc) {
            return sendMultiFormMessage(url, formItemCollection, enc, DEF_DEFAULT_TIME_OUT_SEC);
        }
        public HttpWebResponse sendMultiFormMessage(string url, HttpFormItemCollection formItemCollection, System.Text.Encoding enc, int timeout_sec) {
            logger.Info("START sendMultiFormMessage ---------------------");
            logger.Debug("ACCCESS URL:" + url);
            HttpWebRequest webreq = (HttpWebRequest)HttpWebRequest.Create(url);
            webreq.AutomaticDecompression = DecompressionMethods.GZip;
            webreq.CookieContainer = cookieContainer;
            webreq.Timeout = 1000 * timeout_sec;
            webreq.KeepAlive = false;

            // Unlike sendFormMessage, the form is not posted again after a redirect, and
            // WebException is not caught here.
            if (formItemCollection != null) {
                formItemCollection.writeHttpRequestStreamForMultiForm(webreq, enc);
            }
            // The response is returned open; the caller disposes it.
            HttpWebResponse webres = (HttpWebResponse)webreq.GetResponse();

            if (isDebug) {
                dumpHeader(webreq, webres, url);
            }
            logger.Info("END sendMultiFormMessage ---------------------");
            return webres;

        }
        /// <summary>
        /// リクエストを実行する
        /// ファイルはダウンロードしない
        /// レスポンスの本文を返す
        /// 送信はMultipartForm形式で処理する
        /// </summary>
        /// <param name="url">送信先URL</param>
        /// <param name="formItemCollection">送信データ</param>
        /// <returns>レスポンス文字列</returns>
        public string sendMultiFormAndGetMessage(string url, HttpFormItemCollection formItemCollection) {
            logger.Debug("START sendMultiFormAndGetMessage ---------------------");
            string retStr = "";
            using (HttpWebResponse webres = sendMultiFormMessage(url, formItemCollection, System.Text.Encoding.UTF8)) {
                retStr = readTextStream(webres);
                webres.Close();
            }
            logger.Debug("END sendMultiFormAndGetMessage ---------------------");
            return retStr;
        }
        public string sendMultiFormAndSaveResponse(string url, HttpFormItemCollection formItemCollection, String outputFilePath) {
            string ret = "";
            logger.Debug("START sendMultiFormMessageAndSaveResponse ---------------------");
            using (WebResponse webres = sendMultiFormMessage(url, formItemCollection, System.Text.Encoding.UTF8)) {
                // Any content type other than exactly octet-stream gives null after all headers
                // are logged; the using block still disposes the response.
                if (!webres.Headers[HTTP_HADER_CONTENT_TYPE].Equals(DEF_CONTENT_TYPE_APPLICATION)) {
                    logger.Debug("ファイル名が取得できませんでした。");
                    foreach (String key in webres.Headers.AllKeys) {
                        logger.Debug("webres http req header : " + key + "=" + webres.Headers[key]);
                    }
                    return null;
                }
                // GetFileName drops any folder part of the header's name; for example, ../a.zip
                // becomes a.zip.
                string filePath = Path.GetFileName(getDownLoadFileName(webres));
                // An output path with no extension is treated as a folder and gets the server's
                // file name appended. One with an extension is used as the target file itself.
                // Example: C:\dl with a.zip gives C:\dl\a.zip, while C:\dl\out.zip is used as
                // given.
                if (Path.GetExtension(outputFilePath) == null || Path.GetExtension(outputFilePath).Equals("")) {
                    ret = System.IO.Path.Combine(outputFilePath, filePath);
                    // Any combined path whose parent folder is not exactly the output folder is
                    // rejected with null.
                    if (!isDirectChild(outputFilePath, ret)) {
                        logger.Debug("ファイル名が不正です。: " + filePath);
                        return null;
                    }
                } else {
                    ret = outputFilePath;
                }
                if (File.Exists(ret)) {
                    File.Delete(ret);
                }
                // The temporary file has the target's name with the extension replaced by tmp, so
                // C:\dl\a.zip gives C:\dl\a.tmp. Two targets that differ only by extension share
                // the same temporary file.
                string tmpFile = System.IO.Path.ChangeExtension(ret, "tmp");

                if (File.Exists(tmpFile)) {
                    File.Delete(tmpFile);
                }
                if (File.Exists(ret)) {
                    File.Delete(ret);
                }

                logger.Debug("save file tmp: " + tmpFile);
                logger.Info("save file target : " + ret);

                // ContentLength is -1 when the server sends no length, and the buffer size below
                // then falls back to 8192.
                long totalByte = webres.ContentLength;
                //レスポンスストリームを取得
                using (Stream responseStream = webres.GetResponseStream()) {
                    long readByte = 0;
                    //ダウンロード保存用ファイルストリーム（元ファイル名）
                    using (FileStream fileStream = new FileStream(tmpFile, FileMode.Create, FileAccess.Write, FileShare.None)) {
                        // The buffer is a tenth of the announced length, with a minimum of 8192
                        // bytes; for example, 1,000,000 gives 100,000, and 50,000 gives 8192.
                        byte[] bytes = new byte[Math.Max(totalByte / 10, 8192)];
                        int readSize = 0;
                        // Reads until the stream returns 0. readByte counts the bytes that
                        // actually arrived, and that count is what gets logged, not ContentLength.
                        while ((readSize = responseStream.Read(bytes, 0, bytes.Length)) != 0) {
                            fileStream.Write(bytes, 0, readSize);
                            readByte += readSize;
                        }
                        fileStream.Flush();
                        fileStream.Close();
                    }
                    logger.Info("totalByte:" + readByte);
                    responseStream.Close();
                }
                webres.Close();
                // The target is created only by renaming the finished temporary file. Because any
                // earlier target was deleted above, an interrupted download leaves no target file.
                File.Move(tmpFile, ret);
            }
            logger.Debug("END sendMultiFormMessageAndSaveResponse ---------------------");
            // Returns the saved path, or null in either of the two rejection cases above.
            return ret;
        }

    }

}
