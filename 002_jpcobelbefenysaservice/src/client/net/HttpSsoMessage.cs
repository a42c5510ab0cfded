/*
 * Builds HTTP request bodies from an ordered list of fields, each holding a key plus either a
 * plain string or a path to a file to upload. writeHttpRequestStreamForForm URL-encodes keys and
 * values into one POST body, and when the list is empty it only sets the content type.
 * writeHttpRequestStreamForMultiForm writes a multipart/form-data body: one part per field in list
 * order, then the closing delimiter, returning the byte count. HttpFormItem holds a single field
 * and prints it for logging.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.IO;
using System.Net;
using log4net;
namespace jp.co.belbefen.ysa.service.client.net {
    //POST時のデータ
    public class HttpFormItemCollection : List<HttpFormItem> {
        private static readonly ILog logger = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Prefix that the multipart syntax puts before the boundary in every delimiter line, and
        /// after it as well in the closing line.
        /// </summary>
        private const string BH = "--";
        /// <summary>
        /// データ追加
        /// </summary>
        /// <param name="key">キー</param>
        /// <param name="value">値</param>
        public void AddStringValue(string key, string value) {
            Add(HttpFormItem.create(HttpFormItem.ValueType.STRING, key, value));
        }
        public void AddFileValue(string key, string value) {
            // For FILE items, value is a path on disk; writeFile opens it when the body is
            // written.
            Add(HttpFormItem.create(HttpFormItem.ValueType.FILE, key, value));
        }
        public string dump() {
            StringBuilder sb = new StringBuilder();
            foreach (HttpFormItem item in this) {
                sb.Append(item.ToString()).Append("\n");
            }
            return sb.ToString();
        }
        /// <summary>
        /// Dispatches on the field type and returns that part's byte count, so the caller can add
        /// up the body size.
        /// </summary>
        private long writeRequestStream(HttpFormItem item, Stream st, System.Text.Encoding enc, string boundary) {
            switch (item.type) {
            case HttpFormItem.ValueType.STRING:
                return writeString(item, st, enc, boundary);
            case HttpFormItem.ValueType.FILE:
                return writeFile(item, st, enc, boundary);
            default:
                // An unknown type writes nothing and counts 0.
                return 0;

            }
        }
        //フォーム送信時の終了記号のみの部分
        private long writeEOF(Stream st, System.Text.Encoding enc, string boundary) {
            // Every part ends its content with CRLF, so the closing delimiter follows directly.
            string str = BH + boundary + BH + "\r\n";
            // For boundary B the closing line is --B-- followed by CRLF, and its byte length is
            // returned for the total.
            byte[] b = enc.GetBytes(str);
            st.Write(b, 0, b.Length);
            return b.Length;
        }

        private long writeString(HttpFormItem item, Stream st, System.Text.Encoding enc, string boundary) {
            string str = "";
            str += BH + boundary + "\r\n";
            str += "Content-Disposition: form-data; ";
            // key and value are written raw, with no quoting or escaping, and are encoded with
            // enc. Example: key a, value 1 and boundary B give the line --B, the disposition line
            // with name="a", a blank line, then 1 and CRLF.
            str += "name=\"" + item.key + "\"" + "\r\n\r\n" + item.value + "\r\n";
            byte[] b = enc.GetBytes(str);
            st.Write(b, 0, b.Length);
            return b.Length;
        }

        private long writeFile(HttpFormItem item, Stream st, System.Text.Encoding enc, string boundary) {
            long ret = 0;
            string str = "";
            // Only the last path segment goes into filename; the full path in item.value is what
            // gets opened below.
            string fileName = Path.GetFileName(item.value);

            str += BH + boundary + "\r\n";
            str += "Content-Disposition: form-data; ";
            str += "name=\"" + item.key + "\"" + "; filename=\"" + fileName + "\"" + "\r\n";
            str += "Content-Type: application/octet-stream" + "\r\n";
            str += "Content-Transfer-Encoding: binary" + "\r\n\r\n";
            byte[] b;

            b = enc.GetBytes(str);
            st.Write(b, 0, b.Length);
            ret += b.Length;
            using (FileStream fs = new FileStream(item.value, FileMode.Open, FileAccess.Read)) {
                // The file is buffered whole, using memory equal to its size, and is written in
                // one call.
                byte[] bW = new byte[fs.Length];
                fs.Read(bW, 0, bW.Length);
                st.Write(bW, 0, bW.Length);
                ret += bW.Length;
                fs.Close();
            }
            // The content ends with CRLF, so the next delimiter starts a line of its own.
            b = enc.GetBytes("\r\n");
            st.Write(b, 0, b.Length);
            return ret + b.Length;
        }

        public long writeHttpRequestStreamForMultiForm(HttpWebRequest webreq, System.Text.Encoding enc) {
            // The boundary is a fixed run of dashes plus the millisecond tick count. Per multipart
            // rules, it must not occur inside any part's content.
            string boundary = "---------------------------" + Environment.TickCount.ToString();
            //リクエストのタイプ、Headerの作成

            webreq.Method = "POST";
            // The header carries the boundary without the leading -- that each body delimiter
            // adds.
            webreq.ContentType = "multipart/form-data; boundary=" + boundary;

            long totalSend = 0;
            //POSTデータ書き込みストリームを取得する。
            using (Stream st = webreq.GetRequestStream()) {
                foreach (HttpFormItem item in this) {
                    totalSend += writeRequestStream(item, st, enc, boundary);
                }
                // The closing delimiter is written even for an empty list, which gives a body of
                // only that line.
                totalSend += writeEOF(st, enc, boundary);
                st.Close();
            }
            // The total counts body bytes only, not headers.
            return totalSend;
        }
        public bool writeHttpRequestStreamForForm(HttpWebRequest webreq, System.Text.Encoding enc) {
            // The content type is set even when nothing is posted.
            webreq.ContentType = "application/x-www-form-urlencoded";
            // An empty list leaves Method at its default, so the request goes out as a GET with no
            // body.
            if (Count > 0) {
                webreq.Method = "POST";

                List<string> list = new List<string> { };
                foreach (HttpFormItem item in this) {
                    // A null key or value becomes an empty string, and EscapeDataString
                    // percent-encodes reserved characters; for example, key user with value a b
                    // becomes user=a%20b. FILE items are encoded here by their path, like strings.
                    list.Add(Uri.EscapeDataString(item.key ?? "") + "=" + Uri.EscapeDataString(item.value ?? ""));

                }
                string data = String.Join("&", list.ToArray());
                logger.Debug("POST DATA LENGTH:" + data.Length);
                byte[] postData = enc.GetBytes(data);//POST送信する文字列をバイト配列に
                // ContentLength is the encoded byte length and is set before the request stream is
                // opened.
                webreq.ContentLength = postData.Length;
                using (Stream reqStream = webreq.GetRequestStream()) {
                    reqStream.Write(postData, 0, postData.Length);
                    reqStream.Close();
                }
            }
            // Always returns true; failures surface as exceptions from the stream calls.
            return true;
        }

    }
    /// <summary>
    /// フォーム送信の1項目を表すクラス
    /// </summary>
    public class HttpFormItem {
        private static readonly ILog logger = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        private const string BH = "--";
        public enum ValueType { STRING, FILE }
        public ValueType type;
        public string key;
        public string value;
        public HttpFormItem(ValueType type, string key, string value) {
            this.type = type;
            this.key = key;
            this.value = value;
        }

        public static HttpFormItem create(ValueType type, string key, string value) {
            return new HttpFormItem(type, key, value);
        }
       
        /// <summary>
        /// Used by dump to log each field; values are printed as given, file paths included.
        /// </summary>
        public override string ToString() {
            StringBuilder sb = new StringBuilder();
            sb.Append("TYPE:").Append(this.type);
            sb.Append("KEY:").Append(this.key);
            sb.Append("VALUE:").Append(this.value);
            return sb.ToString();
        }


    }
}
