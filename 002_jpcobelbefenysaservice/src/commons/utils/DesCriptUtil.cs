/*
 * Encrypts text to DES files and decrypts them, and also offers two simpler file-to-file routines
 * that take an explicit key. EncryptFile derives the DES key and IV from the first 8 bytes of the
 * MD5 of the UTF-8 text. It writes the ciphertext to a .tmp file, appends those 8 bytes and
 * renames the file to the output name. DecryptFile reverses this: it treats the last 8 bytes as
 * key and IV, decrypts the bytes before them, and throws when the MD5 prefix of the decrypted text
 * differs from those 8 bytes.
 */
using System;
using System.Security.Cryptography;
using System.IO;
using System.Text;
using System.Collections.Generic;

namespace jp.co.belbefen.ysa.service.commons.utils
{
    public class DesCriptUtilException : System.Exception
    {
        /// <summary>
        /// Every message is prefixed with the class name.
        /// </summary>
        public DesCriptUtilException(string msg) : base("DesCriptUtilException : " + msg)
        {
        }
    }
    /// <summary>
    /// 暗号化、復号を行うクラスです。
    /// </summary>
    public class DesCriptUtil
    {
        /// <summary>
        /// Reads the file as UTF-8 and writes the result next to it with ".msg" appended, so
        /// "a.xml" becomes "a.xml.msg".
        /// </summary>
        public static void EncryptFile(string inFilename)
        {
            string sInput = "";
            using (StreamReader sr = new StreamReader(inFilename, System.Text.Encoding.GetEncoding("UTF-8")))
            {
                sInput = sr.ReadToEnd();
            }
            EncryptFile(sInput, inFilename + ".msg");
        }

        public static void EncryptFile(string srcTxt,  string sOutputFilename)
        {

            MD5 crc = new MD5CryptoServiceProvider();
            // MD5 yields 16 bytes; only the first 8 are used, as both the DES key and the check
            // value that DecryptFile recomputes.
            List<byte> hash = new List<byte>(crc.ComputeHash(System.Text.Encoding.UTF8.GetBytes(srcTxt)));
            List<byte> srcTxtByte = new List<byte>(System.Text.Encoding.UTF8.GetBytes(srcTxt));


            byte[] key = hash.GetRange(0, 8).ToArray();

            // ChangeExtension replaces only the last extension, so "a.xml.msg" works in
            // "a.xml.tmp". The output name appears only through the final move, once the file is
            // complete.
            string wrk = Path.ChangeExtension(sOutputFilename, "tmp");
            if (File.Exists(wrk))
            {
                File.Delete(wrk);
            }
            // An existing output is deleted first because File.Move fails when the destination
            // exists.
            if (File.Exists(sOutputFilename))
            {
                File.Delete(sOutputFilename);
            }
            using (FileStream fsOutput = new FileStream(wrk, FileMode.Create, FileAccess.Write))
            {
                using (DESCryptoServiceProvider DES = new DESCryptoServiceProvider())
                {
                    DES.Key = key;
                    DES.IV = key;

                    ICryptoTransform desencrypt = DES.CreateEncryptor();

                    using (CryptoStream cryptostream = new CryptoStream(fsOutput, desencrypt, CryptoStreamMode.Write))
                    {
                        byte[] bin = srcTxtByte.ToArray();
                        cryptostream.Write(bin, 0, bin.Length);
                        // Closing the CryptoStream writes the final padded block. The ciphertext
                        // is therefore a multiple of 8 bytes: 5 bytes of text give 8 bytes of
                        // ciphertext and a 16-byte file once the key is appended.
                        cryptostream.Close();
                    }
                }
                fsOutput.Close();
            }
            // Reopened in Append mode so the 8 key bytes land after the ciphertext, where
            // DecryptFile expects them.
            using (FileStream fsOutput = new FileStream(wrk , FileMode.Append, FileAccess.Write))
            {
                fsOutput.Write(key, 0, key.Length);
                fsOutput.Flush();
                fsOutput.Close();
            }
            File.Move(wrk, sOutputFilename);

        }


        /// <summary>
        /// Returns the decrypted UTF-8 text. It throws DesCriptUtilException when the check bytes
        /// do not match; errors from reading or decrypting are passed on to the caller.
        /// </summary>
        public static string DecryptFile(string sInputFilename)
        {
            try
            {
                byte[] bin = null;
                using (FileStream fsInput = new FileStream(sInputFilename, FileMode.Open, FileAccess.Read))
                {
                    bin = new byte[fsInput.Length];
                    // The whole file is read in one Read call into a buffer sized to its length.
                    fsInput.Read(bin, 0, bin.Length);
                    fsInput.Close();
                }

                List<byte> binbuff = new List<byte>(bin);
                // Here key holds the ciphertext, all bytes except the last 8, and _vector holds
                // those trailing 8 bytes. A file shorter than 8 bytes makes GetRange throw.
                byte[] key = binbuff.GetRange(0, binbuff.Count - 8).ToArray();
                byte[] _vector = binbuff.GetRange(binbuff.Count - 8, 8).ToArray();
                string dstTxt = "";
                using (DESCryptoServiceProvider DES = new DESCryptoServiceProvider())
                {
                    DES.Key = _vector;
                    DES.IV = _vector;


                    using (FileStream fsInput = new FileStream(sInputFilename, FileMode.Open, FileAccess.Read))
                    {
                        // Decryption reads from the in-memory ciphertext.
                        MemoryStream fsOutput = new MemoryStream(key);
                        ICryptoTransform desdecrypt = DES.CreateDecryptor();

                        using (CryptoStream cryptostream = new CryptoStream(fsOutput, desdecrypt, CryptoStreamMode.Read))
                        {

                            UTF8Encoding utf8 = new UTF8Encoding();
                            using (StreamReader sr = new StreamReader(cryptostream, utf8))
                            {
                                dstTxt = sr.ReadToEnd();
                                sr.Close();
                            }


                            cryptostream.Close();
                        }
                    }
                    MD5 crc = new MD5CryptoServiceProvider();
                    {
                        // Recomputes the MD5 of the decrypted text and compares its first 8 bytes
                        // with _vector, which EncryptFile set to the same 8 bytes.
                        List<byte> hash = new List<byte>(crc.ComputeHash(System.Text.Encoding.UTF8.GetBytes(dstTxt)));
                        byte[] dst = hash.GetRange(0, 8).ToArray();
                        for (int i = 0; i < dst.Length; i++)
                        {
                            if (dst[i] != _vector[i])
                            {
                                 throw new DesCriptUtilException("CRCエラー");
                           }
                        }

                        return dstTxt;
                    }
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// sKey's ASCII bytes are both key and IV, so it must be exactly 8 ASCII characters for a
        /// 64-bit DES key; other lengths make the provider throw.
        /// </summary>
        public static void orgEncryptFile(string sInputFilename, string sOutputFilename, string sKey)
        {
            FileStream fsInput = new FileStream(sInputFilename, FileMode.Open, FileAccess.Read);
            FileStream fsOutput = new FileStream(sOutputFilename,
               FileMode.Create, FileAccess.Write);
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();
            des.Key = System.Text.Encoding.ASCII.GetBytes(sKey);
            des.IV = System.Text.Encoding.ASCII.GetBytes(sKey);
            ICryptoTransform desencrypt = des.CreateEncryptor();
            CryptoStream cryptostream = new CryptoStream(fsOutput,
               desencrypt,
               CryptoStreamMode.Write);
            // The whole input is read at once and written through the encryptor; closing the
            // CryptoStream writes the padded final block.
            byte[] bin = new byte[fsInput.Length];
            fsInput.Read(bin, 0, bin.Length);
            cryptostream.Write(bin, 0, bin.Length);
            cryptostream.Close();
            fsInput.Close();
            fsOutput.Close();
        }
        /// <summary>
        /// Uses the same 8-character key rule as orgEncryptFile and writes the decrypted text to
        /// sOutputFilename.
        /// </summary>
        public static void orgDecryptFile(string sInputFilename,
            string sOutputFilename, string sKey)
        {
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();
            //A 64 bit key and IV is required for this provider.  
            //Set secret key For DES algorithm.  
            des.Key = System.Text.Encoding.ASCII.GetBytes(sKey);
            //Set initialization vector.  
            des.IV = System.Text.Encoding.ASCII.GetBytes(sKey);

            //Create a file stream to read the encrypted file back.  
            using (FileStream fsInput = new FileStream(sInputFilename, FileMode.Open, FileAccess.Read))
            {
                //Create a DES decryptor from the DES instance.  
                ICryptoTransform desdecrypt = des.CreateDecryptor();
                //Create crypto stream set to read and do a  
                //DES decryption transform on incoming bytes.  
                CryptoStream cryptostream = new CryptoStream(fsInput,
                    desdecrypt, CryptoStreamMode.Read);

                //Print the contents of the decrypted file.  
                using (StreamWriter sr = new StreamWriter(sOutputFilename))
                {
                    // The decrypted bytes are read as text with StreamReader's default encoding
                    // and written back with StreamWriter's default UTF-8.
                    sr.Write(new StreamReader(cryptostream).ReadToEnd());
                    sr.Flush();
                    sr.Close();
                }
            }
        }
    }
}
