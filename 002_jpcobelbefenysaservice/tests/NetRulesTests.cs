using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;
using jp.co.belbefen.ysa.service.client;
using jp.co.belbefen.ysa.service.client.net;
using jp.co.belbefen.ysa.service.commons.module;
using jp.co.belbefen.ysa.service.commons.utils;
using Xunit;

namespace YsaServiceClient.Tests
{
    /// <summary>
    /// The rules the update and the relay rest on: the module diff list, the forms sent and the
    /// download's file name check.
    /// </summary>
    public class NetRulesTests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so every test starts with an empty folder of
        /// its own.
        /// </summary>
        private readonly string dir = ServerStub.TempDir("rules");

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        [Fact]
        public void ModuleCheckerListsChangedAndMissingFilesAsWritten()
        {
            Directory.CreateDirectory(Path.Combine(dir, "app"));
            File.WriteAllText(Path.Combine(dir, "app", "same.txt"), "same");
            File.WriteAllText(Path.Combine(dir, "app", "changed.txt"), "local");
            // The hash is taken from the file itself so this entry matches; the other two carry
            // "0000" and the test expects both to be listed.
            string same = Md5.getHashKey(new FileInfo(Path.Combine(dir, "app", "same.txt")));
            string module = Path.Combine(dir, "Module.xml");
            // same.txt is given as "\app" and the others as "app", and only two differences are
            // expected, so the leading backslash must still match the file.
            File.WriteAllText(module,
                "<ysa-soft-version><relese-version>7</relese-version><files>" +
                "<file-info><file-path>\\app</file-path><file-name>same.txt</file-name><hash>" + same + "</hash></file-info>" +
                "<file-info><file-path>app</file-path><file-name>changed.txt</file-name><hash>0000</hash></file-info>" +
                "<file-info><file-path>app</file-path><file-name>missing.txt</file-name><hash>0000</hash></file-info>" +
                "</files></ysa-soft-version>");

            var checker = new YsaModuleChecker();
            Assert.True(checker.init(module, dir));
            // chkUpdateHash returns false here because two of the three entries differ from the
            // disk.
            Assert.False(checker.chkUpdateHash(dir));

            Assert.True(checker.changeModule);
            Assert.Equal(2, checker.diffFileCount);
            var diff = new XmlDocument();
            diff.LoadXml(checker.getDiffXml());
            Assert.Equal("7", diff.SelectSingleNode("/ysa-soft-version/relese-version").InnerText);
            XmlNodeList files = diff.SelectNodes("/ysa-soft-version/files/file-info");
            Assert.Equal(2, files.Count);
            // A listed entry keeps its file-path as written in Module.xml and gets a file-version
            // of 0.
            Assert.Equal("app|changed.txt|0", files[0].SelectSingleNode("file-path").InnerText + "|" + files[0].SelectSingleNode("file-name").InnerText + "|" + files[0].SelectSingleNode("file-version").InnerText);
            // The differences come out in Module.xml order: changed.txt, then missing.txt.
            Assert.Equal("missing.txt", files[1].SelectSingleNode("file-name").InnerText);
        }

        /// <summary>
        /// Serves the requests that call makes to the URL it is given, answering each with answer;
        /// returns each request's Content-Type and body.
        /// </summary>
        private static List<string> Serve(Action<HttpListenerResponse> answer, Action<string> call)
        {
            string url = "http://127.0.0.1:" + (ServerStub.Port + 1) + "/";
            var requests = new List<string>();
            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add(url);
                listener.Start();
                var serve = new Thread(() =>
                {
                    try
                    {
                        while (true)
                        {
                            // GetContext blocks until a request comes in; listener.Stop makes it
                            // throw, and the empty catch then ends the thread.
                            HttpListenerContext ctx = listener.GetContext();
                            using (var reader = new StreamReader(ctx.Request.InputStream, Encoding.UTF8))
                            {
                                // The Content-Type goes on the first line and the body after it,
                                // so callers split at the first '\n' to get the boundary.
                                requests.Add(ctx.Request.ContentType + "\n" + reader.ReadToEnd());
                            }
                            answer(ctx.Response);
                            ctx.Response.Close();
                        }
                    }
                    catch (Exception) { }
                });
                serve.Start();
                call(url);
                listener.Stop();
                // Waits at most 5000 ms, so a thread that never ends cannot hang the test.
                serve.Join(5000);
            }
            return requests;
        }

        /// <summary>Serves one download whose Content-Disposition names the given file.</summary>
        private static string Download(string fileName, string outputPath)
        {
            // Stays null unless sendMultiFormAndSaveResponse returns a path, as it does not for
            // "..".
            string saved = null;
            var form = new HttpFormItemCollection();
            form.AddStringValue("requestXml", "<x/>");
            Serve(res =>
            {
                res.ContentType = "application/octet-stream";
                // The name goes into the quoted filename unchanged, so names such as
                // "../escape.bin" reach the client as given.
                res.AddHeader("Content-Disposition", "attachment; filename=\"" + fileName + "\"");
                res.OutputStream.Write(new byte[] { 1, 2, 3 }, 0, 3);
            }, url => saved = new HttpSsoMessaging(YsaApplication.getUpdateConnection()).sendMultiFormAndSaveResponse(url, form, outputPath));
            return saved;
        }

        private static void AnswerOk(HttpListenerResponse res)
        {
            res.ContentType = "text/html";
            // Writes the two bytes of "ok" that the form tests expect back as the answer.
            res.OutputStream.Write(Encoding.UTF8.GetBytes("ok"), 0, 2);
        }

        [Fact]
        public void AMultipartFormEndsEveryPartWithALineBreak()
        {
            string file = Path.Combine(dir, "a.txt");
            File.WriteAllText(file, "DATA");
            var form = new HttpFormItemCollection();
            form.AddFileValue("uploadFile", file);
            form.AddStringValue("requestXml", "<x/>");
            List<string> sent = Serve(AnswerOk, url => new HttpSsoMessaging(YsaApplication.getUpdateConnection()).sendMultiFormAndGetMessage(url, form));

            // The first recorded line is the Content-Type; for "multipart/form-data; boundary=XYZ"
            // the text after "boundary=" gives XYZ.
            string boundary = sent.Single().Split('\n')[0].Split(new[] { "boundary=" }, StringSplitOptions.None)[1];
            // Every part ends with CRLF before the next delimiter, the closing delimiter is
            // followed by CRLF, and the file part names only "a.txt", not its folder.
            Assert.Equal("--" + boundary + "\r\nContent-Disposition: form-data; name=\"uploadFile\"; filename=\"a.txt\"\r\n" +
                         "Content-Type: application/octet-stream\r\nContent-Transfer-Encoding: binary\r\n\r\nDATA\r\n" +
                         "--" + boundary + "\r\nContent-Disposition: form-data; name=\"requestXml\"\r\n\r\n<x/>\r\n" +
                         "--" + boundary + "--\r\n", sent.Single().Substring(sent.Single().IndexOf('\n') + 1));
        }

        [Fact]
        public void AFormToAUrlNotInCanonicalFormIsPostedOnce()
        {
            var form = new HttpFormItemCollection();
            form.AddStringValue("k", "v");
            string answer = null;
            // The scheme is sent as "HTTP:"; one request and the "ok" answer are expected.
            List<string> sent = Serve(AnswerOk, url => answer = new HttpSsoMessaging(YsaApplication.getUpdateConnection()).sendFormAndGetMessage(url.Replace("http:", "HTTP:"), form));
            Assert.Equal("ok", answer);
            Assert.Single(sent);
        }

        [Fact]
        public void ADownloadIsSavedOnlyDirectlyInTheOutputFolder()
        {
            // "../escape.bin" must be saved as escape.bin directly in the output folder, not in
            // its parent.
            Assert.Equal(Path.Combine(dir, "escape.bin"), Download("../escape.bin", dir));
            Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(Path.Combine(dir, "escape.bin")));
            // No escape.tmp may be left beside the saved file.
            Assert.False(File.Exists(Path.Combine(dir, "escape.tmp")));

            // A name that is only ".." yields null.
            Assert.Null(Download("..", dir));
        }
    }
}
