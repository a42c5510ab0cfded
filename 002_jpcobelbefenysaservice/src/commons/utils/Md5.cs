/*
 * Produces lowercase hexadecimal MD5 digests, 32 characters for the 16 hash bytes, either of a
 * string's UTF-8 bytes or of a file's contents. Both public overloads pad single-digit bytes with
 * a leading zero.
 */
using System;
using System.Linq;
using System.Text;
using System.Security.Cryptography;
using System.IO;

namespace jp.co.belbefen.ysa.service.commons.utils
{
    public class Md5
    {
        /// <summary>
        /// 文字列MD5変換
        /// </summary>
        public static string getHashKey(string str)
        {
            // A null string throws here. Non-ASCII text is hashed by its UTF-8 bytes.
            byte[] sec = System.Text.Encoding.UTF8.GetBytes(str);
            MD5 md5 = new MD5CryptoServiceProvider();
            byte[] result = md5.ComputeHash(sec);

            StringBuilder strBuilder = new StringBuilder(result.Length * 2);
            foreach (var item in result)
            {
                // Convert.ToString(byte, 16) gives one digit for values up to 0xf. So 0x0a becomes
                // "a" plus a leading "0", giving "0a", while 0xab gives "ab" unchanged.
                if (item <= 0xf)
                {
                    strBuilder.Append("0");
                }
                strBuilder.Append(Convert.ToString(item, 16));
            }
            return strBuilder.ToString();
        }

        /// <summary>
        /// ファイルMD5変換
        /// </summary>
        public static string getHashKey(FileInfo file)
        {
            // The file is opened read-only and closed by using, even if hashing throws.
            using(FileStream fs = new FileStream(file.FullName, FileMode.Open, FileAccess.Read))
            {
                byte[] result = MD5.Create().ComputeHash(fs);
                StringBuilder strBuilder = new StringBuilder(result.Length * 2);
                foreach (var item in result)
                {
                    if (item <= 0xf)
                    {
                        strBuilder.Append("0");
                    }
                    strBuilder.Append(Convert.ToString(item, 16));
                }
                return strBuilder.ToString();
            }
        }
        
        /// <summary>
        /// 文字列MD5変換
        /// </summary>
        private static string MD5Sum(string src)
        {
            // Encoding.ASCII turns each non-ASCII character into '?', so this differs from
            // getHashKey for such input.
            byte[] bytes = Encoding.ASCII.GetBytes(src);
            byte[] hashBytes = MD5.Create().ComputeHash(bytes);
            string hashString = BitConverter.ToString(hashBytes).ToLower().Replace("-", "");
            return hashString;
        }
    }
}
