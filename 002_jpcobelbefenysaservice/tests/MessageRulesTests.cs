/*
 * Checks how an answer is built from a parsed request, that parsing needs the savetime field, and
 * the exact bytes of the multipart body that HttpFormItemCollection writes into an HTTP request.
 * Parse turns a string from MessagingTests.Request into a YsaMessageRequest the same way for each
 * test.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;
using jp.co.belbefen.ysa.service.client.messaging;
using jp.co.belbefen.ysa.service.client.net;
using Xunit;

namespace YsaServiceClient.Tests
{
    /// <summary>
    /// The rules the relay rests on: the answer's XML, the request's required fields, the
    /// multipart body.
    /// </summary>
    public class MessageRulesTests
    {
        private static YsaMessageRequest Parse(string xml)
        {
            var dom = new XmlDocument();
            dom.LoadXml(xml);
            return YsaMessageRequest.paseXml(dom);
        }

        [Fact]
        public void AnAnswerNamesTheDownloadedFileOnlyForADownload()
        {
            // A plain request gets status true and no downloadFile element, even though a path is
            // passed.
            var request = YsaMessageResponse.create(Parse(MessagingTests.Request("request", "F1")), "/tmp/a&b.csv");
            var doc = new XmlDocument();
            doc.LoadXml(request.getXml());
            Assert.Null(doc.SelectSingleNode("/YsaResponse/response/system/downloadFile"));
            Assert.Equal("true", doc.SelectSingleNode("/YsaResponse/response/status").InnerText);

            var download = YsaMessageResponse.create(Parse(MessagingTests.Request("download", "F1", "<downloadPath>/tmp/x</downloadPath>")), "/tmp/a&b.csv");
            doc.LoadXml(download.getXml());
            // The & in the path survives a round trip through getXml and LoadXml, so getXml
            // escapes it.
            Assert.Equal("/tmp/a&b.csv", doc.SelectSingleNode("/YsaResponse/response/system/downloadFile").InnerText);

            var again = YsaMessageResponse.create(Parse(MessagingTests.Request("download", "F1", "<downloadFile>old;</downloadFile>")), "/tmp/new.csv");
            doc.LoadXml(again.getXml());
            // When the request already names a downloadFile, the new path is appended to it:
            // "old;" plus "/tmp/new.csv" gives "old;/tmp/new.csv".
            Assert.Equal("old;/tmp/new.csv", doc.SelectSingleNode("/YsaResponse/response/system/downloadFile").InnerText);
        }

        [Fact]
        public void ARequestWithoutItsSavetimeIsRefused()
        {
            string xml = MessagingTests.Request("request", "F1").Replace("<savetime>20261215120000</savetime>", "");
            // Removing the savetime element makes paseXml throw NullReferenceException.
            Assert.Throws<NullReferenceException>(() => Parse(xml));
        }

        [Fact]
        public void TheMultipartBodyHoldsEachFieldAndTheFileBytes()
        {
            string file = Path.GetTempFileName();
            File.WriteAllBytes(file, new byte[] { 0, 1, 2, 255 });
            string url = "http://127.0.0.1:" + (ServerStub.Port + 2) + "/";
            byte[] body = null;
            string contentType = null;
            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add(url);
                listener.Start();
                // GetContext blocks, so the listener answers on its own thread while this one
                // writes the request. body and contentType are only read after Join.
                var serve = new Thread(() =>
                {
                    HttpListenerContext ctx = listener.GetContext();
                    var buffer = new MemoryStream();
                    ctx.Request.InputStream.CopyTo(buffer);
                    body = buffer.ToArray();
                    contentType = ctx.Request.ContentType;
                    ctx.Response.Close();
                });
                serve.Start();
                var form = new HttpFormItemCollection();
                form.AddStringValue("requestXml", "<a>日本</a>");
                form.AddFileValue("uploadFile", file);
                var webreq = (HttpWebRequest)WebRequest.Create(url);
                form.writeHttpRequestStreamForMultiForm(webreq, Encoding.UTF8);
                webreq.GetResponse().Close();
                serve.Join();
            }
            // The boundary is whatever follows "boundary=" in the header, which starts 9
            // characters after that text. The expected body can then be rebuilt around it.
            string boundary = contentType.Substring(contentType.IndexOf("boundary=") + 9);
            // In the expected layout, each part opens with -- and the boundary. The string field
            // carries only a Content-Disposition header. The file part adds its file name, the
            // octet-stream type and binary encoding, then the raw bytes 0, 1, 2, 255 unchanged. A
            // closing boundary ending in -- follows.
            byte[] expected = Combine(
                Encoding.UTF8.GetBytes("--" + boundary + "\r\nContent-Disposition: form-data; name=\"requestXml\"\r\n\r\n<a>日本</a>\r\n" +
                                       "--" + boundary + "\r\nContent-Disposition: form-data; name=\"uploadFile\"; filename=\"" + Path.GetFileName(file) + "\"\r\n" +
                                       "Content-Type: application/octet-stream\r\nContent-Transfer-Encoding: binary\r\n\r\n"),
                new byte[] { 0, 1, 2, 255 },
                Encoding.UTF8.GetBytes("\r\n--" + boundary + "--\r\n"));
            Assert.StartsWith("multipart/form-data; boundary=", contentType);
            Assert.Equal(expected, body);
            File.Delete(file);
        }

        private static byte[] Combine(params byte[][] parts)
        {
            var all = new MemoryStream();
            foreach (byte[] p in parts) all.Write(p, 0, p.Length);
            return all.ToArray();
        }
    }
}
