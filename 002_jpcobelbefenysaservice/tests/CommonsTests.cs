/*
 * Checks the file rules that the client's start depends on: the version lookup in the CSV, the
 * lock file, the encrypted file format, reading the serial and version at init, and the user cache
 * across a restart. Each test works in a fresh temporary folder, which the constructor creates and
 * Dispose deletes with its contents. xUnit builds a new instance per test, so each test gets its
 * own folder. The init test also writes the serial file at its installed path and deletes it
 * afterwards.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using jp.co.belbefen.ysa.service.client;
using jp.co.belbefen.ysa.service.client.sys;
using jp.co.belbefen.ysa.service.commons.sys;
using jp.co.belbefen.ysa.service.commons.utils;
using Xunit;

namespace YsaServiceClient.Tests
{
    /// <summary>
    /// The rules the start rests on: the version file, the encrypted files, the serial, the user
    /// cache.
    /// </summary>
    public class CommonsTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "ysa-" + Guid.NewGuid().ToString("N"));

        public CommonsTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        [Fact]
        public void CsvUtilTakesTheLastYsassDLineAndSkipsComments()
        {
            string csv = Path.Combine(dir, "version.csv");
            // Lines starting with # and blank lines are skipped, and other keys are ignored. Of
            // the two YSASS-D lines, the later one wins, giving 1.2.3. A file without such a line
            // and a missing file both give an empty string.
            File.WriteAllText(csv, "#YSASS-D,0.0.1\n\nYSASS-D,1.0.0\nOTHER,9.9.9\nYSASS-D,1.2.3\n");
            Assert.Equal("1.2.3", CsvUtil.ReadCsv(csv));

            File.WriteAllText(csv, "OTHER,9.9.9\n");
            Assert.Equal("", CsvUtil.ReadCsv(csv));
            Assert.Equal("", CsvUtil.ReadCsv(Path.Combine(dir, "missing.csv")));
        }

        [Fact]
        public void ALockHeldByAnotherLockItemIsNotTakenAgain()
        {
            string file = Path.Combine(dir, "sc.lck");
            var first = new YsaLockItem(file);
            var second = new YsaLockItem(file);
            // By these assertions, doLock returns false when it takes the lock and true when
            // another item on the same file already holds it. Once first releases the lock, second
            // takes it.
            Assert.False(first.doLock());
            Assert.True(second.doLock());
            Assert.True(first.unLock());
            Assert.False(second.doLock());
            second.unLock();
        }

        [Fact]
        public void DesCriptUtilRoundTripsAndRefusesAFileWhoseTextDoesNotMatchItsKey()
        {
            string file = Path.Combine(dir, "a.msg");
            DesCriptUtil.EncryptFile("<x>日本語 text</x>", file);
            Assert.Equal("<x>日本語 text</x>", DesCriptUtil.DecryptFile(file));
            // Encrypting and decrypting leave no .tmp file beside the target.
            Assert.False(File.Exists(Path.ChangeExtension(file, "tmp")));

            // Well-formed ciphertext under the key of another text: decrypts, but fails the CRC.
            byte[] key = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes("original")).Take(8).ToArray();
            using (var des = new DESCryptoServiceProvider { Key = key, IV = key })
            {
                byte[] plain = Encoding.UTF8.GetBytes("tampered");
                byte[] cipher = des.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length);
                // The file layout written here is the ciphertext followed by the 8-byte key, which
                // is also the IV and is the first 8 bytes of the MD5 of the text. The key is that
                // of "original" while the plaintext is "tampered".
                File.WriteAllBytes(file, cipher.Concat(key).ToArray());
            }
            Assert.Throws<DesCriptUtilException>(() => DesCriptUtil.DecryptFile(file));
        }

        [Fact]
        public void YsadUtilInitReadsTheVersionAndTheSerialWithTheLicenceKeyFirst()
        {
            FormDriver.Install();
            try
            {
                // With both keys present, the licence key wins. installKey becomes L-222-Y and
                // serialNo becomes its middle dash-separated part, 222. The version 2.1.0 comes
                // from the installed files.
                DesCriptUtil.EncryptFile("<YSASSDIRECT><InstallKey>I-111-X</InstallKey><LicenseKey>L-222-Y</LicenseKey></YSASSDIRECT>",
                                         YsaProperty.V_SC_CFG_FILE_INFO_SERIAL);
                Assert.True(YsadUtil.init(YsaProperty.V_SC_CFG_FILE_DIRECT_EXE, YsaProperty.V_SC_CFG_FILE_DIRECT_VER));
                Assert.Equal("222", YsadUtil.serialNo);
                Assert.Equal("L-222-Y", YsadUtil.installKey);
                Assert.Equal("2.1.0", YsadUtil.sadVertion);

                DesCriptUtil.EncryptFile("<YSASSDIRECT><InstallKey>nodash</InstallKey></YSASSDIRECT>", YsaProperty.V_SC_CFG_FILE_INFO_SERIAL);
                // An install key without dashes makes init return false, and so does a missing
                // executable path.
                Assert.False(YsadUtil.init(YsaProperty.V_SC_CFG_FILE_DIRECT_EXE, YsaProperty.V_SC_CFG_FILE_DIRECT_VER));
                Assert.False(YsadUtil.init(Path.Combine(dir, "missing"), YsaProperty.V_SC_CFG_FILE_DIRECT_VER));
            }
            finally
            {
                File.Delete(YsaProperty.V_SC_CFG_FILE_INFO_SERIAL);
            }
        }

        [Fact]
        public void UserCacheKeepsTheUserButLogsOffAcrossARestart()
        {
            string file = Path.Combine(dir, "user.cache");
            var cache = new YsaUserCache();
            Assert.True(cache.init(file));
            cache.login("u1", "secret");
            // login writes the state LOGON into the encrypted cache file at once.
            Assert.Contains("<state>LOGON</state>", DesCriptUtil.DecryptFile(file));

            var restarted = new YsaUserCache();
            // A fresh instance on the same file acts as a restart. It keeps the id and the MD5
            // hash of the password, not the password itself, and its init turns the state to
            // LOGOFF and writes that back.
            Assert.True(restarted.init(file));
            UserCacheItem user = restarted.getUsers().Single();
            Assert.Equal("u1", user.id);
            Assert.Equal(Md5.getHashKey("secret"), user.hash);
            Assert.Equal("LOGOFF", user.state);
            Assert.Contains("<state>LOGOFF</state>", DesCriptUtil.DecryptFile(file));
        }
    }
}
