using System;

namespace jp.co.belbefen.ysa.service.commons.utils
{
    /// <summary>
    /// OSユーティリティクラスです。
    /// </summary>
    public static class OsUtil
    {
        /// <summary>
        /// OSのバージョン (Windows 8 なら 6.2.9200)
        /// </summary>
        public static String getVertion()
        {
            return Environment.OSVersion.Version.ToString();
        }
    }
}
