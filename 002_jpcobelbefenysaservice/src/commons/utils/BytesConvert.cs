/*
 * Converts between bytes and lowercase hex text, two digits per byte, with UTF-8 wrappers for
 * strings. For example, the string "A" is byte 0x41 and gives "41", and FromHexString("41") gives
 * "A" back.
 */
using System;
using System.Text;

namespace jp.co.belbefen.ysa.service.commons.utils
{
    /// <summary>
    /// バイト変換ユーティリティクラスです。
    /// </summary>
    public class BytesConvert
    {
        public static string ToHexString(byte[] bytes)
        {
            StringBuilder s = new StringBuilder(bytes.Length * 2);
            foreach (byte b in bytes)
            {
                // Convert.ToString(10, 16) gives "a", so bytes below 0x10 get a leading zero: 0x0a
                // becomes "0a".
                if (b < 0x10) s.Append('0');
                s.Append(Convert.ToString(b, 16));
            }

            return s.ToString();
        }
        public static string ToHexString(string src)
        {
            return ToHexString(System.Text.Encoding.UTF8.GetBytes(src));
        }

        public static byte[] FromHexStringToByte(string str)
        {
            // Odd input lengths drop the last character, so "abc" gives the single byte 0xab. A
            // non-hex pair makes Convert.ToByte throw FormatException.
            int len = str.Length / 2;
            byte[] bytes = new Byte[len];

            int j = 0; // HexStringのパースを行うインデックス

            for (int i = 0; i < len; ++i)
            {
                bytes[i] = Convert.ToByte(str.Substring(j, 2), 16);
                j += 2;
            }
            return bytes;
        }
        public static String FromHexString(string src)
        {
            byte[] bytes = FromHexStringToByte(src);
            return System.Text.Encoding.UTF8.GetString(bytes);
        }


    }
}
