/*
 * Abstract base for watchers that pick up message files from a folder and send them. Subclasses
 * implement start, initWatcher and sendMessage and fill the two folder fields. The shared
 * fileStatus dictionary is keyed by full message path and marks files already sent. deleteMessage
 * drops a mark so the same file name can be sent again.
 */
using System;
using System.Collections.Generic;
using System.IO;
using log4net;
using log4net.Config;
using System.Reflection;

namespace jp.co.belbefen.ysa.service.client.messaging
{
    /// <summary>
    /// メッセージウォッチャーの基底クラスです
    /// </summary>
    public abstract class YsaMessagingWatcher
    {
        private static readonly ILog logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Type names for the two kinds of watcher; nothing in this class reads them.
        /// </summary>
        public static String DEF_REAL = "real";
        public static String DEF_BATCH = "batch";

        /// <summary>
        /// ウォッチする、送信プロセスの出力フォルダです。
        /// </summary>
        protected string watchFolder = "";

        /// <summary>
        /// 送信後ファイルを格納・保管する対象のフォルダです。
        /// </summary>
        protected String saveFolder = "";
        /// <summary>
        /// ファイル名を取得して処理済みのファイルかどうかを判定制御する用のリスト
        /// </summary>
        protected Dictionary<string, bool> fileStatus;
        /// <summary>
        /// Only creates an empty fileStatus, so no file counts as sent yet.
        /// </summary>
        public YsaMessagingWatcher()
        {
            fileStatus = new Dictionary<string, bool>();
        }

        /// <summary>
        /// ウォッチャを開始します。
        /// </summary>
        /// <param name="watchPath"></param>
        public abstract void start(String watchPath, String savePath, String type);

        /// <summary>
        /// ウォッチャを開始します。
        /// </summary>
        public abstract void initWatcher(String dirPath ,String type);
        /// <summary>
        /// メッセージを送信するメソッドです
        /// </summary>
        /// <param name="fileName"></param>
        public abstract void sendMessage(String fileName);


        /// <summary>
        /// 送信後にステータスをクリアして、再送信が可能な状態に戻します。
        /// </summary>
        /// <param name="fileName"></param>
        protected void deleteMessage(String fileName)
        {
            // The key is built the same way the subclass's sendMessage stores it, watchFolder plus
            // the bare name, so a plain file name removes the right entry; a name that was never
            // stored just leaves the dictionary unchanged.
            string msgPath = Path.Combine(watchFolder, fileName);
            fileStatus.Remove(msgPath);
        }
    }
}
