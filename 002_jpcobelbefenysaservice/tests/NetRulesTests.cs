using System;
using System.IO;
using System.Net;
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
    /// The rules the update rests on: the module diff list and the download's file name check.
    /// </summary>
    public class NetRulesTests : IDisposable
    {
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
            string same = Md5.getHashKey(new FileInfo(Path.Combine(dir, "app", "same.txt")));
            string module = Path.Combine(dir, "Module.xml");
            File.WriteAllText(module,
                "<ysa-soft-version><relese-version>7</relese-version><files>" +
                "<file-info><file-path>\\app</file-path><file-name>same.txt</file-name><hash>" + same + "</hash></file-info>" +
                "<file-info><file-path>app</file-path><file-name>changed.txt</file-name><hash>0000</hash></file-info>" +
                "<file-info><file-path>app</file-path><file-name>missing.txt</file-name><hash>0000</hash></file-info>" +
                "</files></ysa-soft-version>");

            var checker = new YsaModuleChecker();
            Assert.True(checker.init(module, dir));
            Assert.False(checker.chkUpdateHash(dir));

            Assert.True(checker.changeModule);
            Assert.Equal(2, checker.diffFileCount);
            var diff = new XmlDocument();
            diff.LoadXml(checker.getDiffXml());
            Assert.Equal("7", diff.SelectSingleNode("/ysa-soft-version/relese-version").InnerText);
            XmlNodeList files = diff.SelectNodes("/ysa-soft-version/files/file-info");
            Assert.Equal(2, files.Count);
            Assert.Equal("app|changed.txt|0", files[0].SelectSingleNode("file-path").InnerText + "|" + files[0].SelectSingleNode("file-name").InnerText + "|" + files[0].SelectSingleNode("file-version").InnerText);
            Assert.Equal("missing.txt", files[1].SelectSingleNode("file-name").InnerText);
        }

        /// <summary>Serves one download whose Content-Disposition names the given file.</summary>
        private static string Download(string fileName, string outputPath)
        {
            string url = "http://127.0.0.1:" + (ServerStub.Port + 1) + "/";
            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add(url);
                listener.Start();
                var serve = new Thread(() =>
                {
                    HttpListenerContext ctx = listener.GetContext();
                    ctx.Request.InputStream.CopyTo(Stream.Null);
                    ctx.Response.ContentType = "application/octet-stream";
                    ctx.Response.AddHeader("Content-Disposition", "attachment; filename=\"" + fileName + "\"");
                    byte[] body = { 1, 2, 3 };
                    ctx.Response.OutputStream.Write(body, 0, body.Length);
                    ctx.Response.Close();
                });
                serve.Start();
                var form = new HttpFormItemCollection();
                form.AddStringValue("requestXml", "<x/>");
                string saved = new HttpSsoMessaging(YsaApplication.getUpdateConnection()).sendMultiFormAndSaveResponse(url, form, outputPath);
                serve.Join();
                return saved;
            }
        }

        [Fact]
        public void ADownloadIsSavedOnlyDirectlyInTheOutputFolder()
        {
            Assert.Equal(Path.Combine(dir, "escape.bin"), Download("../escape.bin", dir));
            Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(Path.Combine(dir, "escape.bin")));
            Assert.False(File.Exists(Path.Combine(dir, "escape.tmp")));

            Assert.Null(Download("..", dir));
        }
    }
}
