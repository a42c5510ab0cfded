/*
 * Watches one folder for .msg files and sends each one as it appears. start creates the watch and
 * save folders, stores them in the base fields and calls initWatcher. initWatcher deletes every
 * file already in the folder and then hooks the created, changed, renamed and deleted events.
 * Created, changed and renamed .msg files go to sendMessage, which skips paths already marked as
 * sent, waits until the file can be opened for reading and hands it to YsaMessage to send, with
 * the response saved under the save folder. It then marks the path, and a deleted file has its
 * mark cleared.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Diagnostics;
using log4net;
using log4net.Config;
using System.Reflection;
using System.Windows.Forms;
using System.Threading;

namespace jp.co.belbefen.ysa.service.client.messaging
{
    /// <summary>
    /// リアル送信ウォッチャクラスです。
    /// </summary>
    public class YsaMessagingWatcherReal : YsaMessagingWatcher
    {
        private static readonly ILog logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);


        /// <summary>
        /// ファイル監視レトライ数
        /// </summary>
        private int retry = 100;
        /// <summary>
        /// ファイル監視スリープ時間
        /// </summary>
        private int waitTime = 1000;

        public YsaMessagingWatcherReal()
        {
            // The base constructor already made a dictionary; this replaces it with another empty
            // one.
            fileStatus = new Dictionary<string, bool>();
        }

        /// <summary>
        /// ウォッチャを開始します。
        /// </summary>
        /// <param name="watchPath"></param>
        public override void start(String watchPath ,String savePath, String type)
        {
            logger.Info("YsaMessagingWatcher.start:" + watchPath);

            if (!Directory.Exists(watchPath))
            {
                Directory.CreateDirectory(watchPath);
            }

            if (!Directory.Exists(savePath))
            {
                Directory.CreateDirectory(savePath);
            }

            // Both folders must be set before initWatcher enables events, because sendMessage
            // builds its paths from watchFolder and saveFolder as soon as the first event arrives.
            saveFolder = savePath;
            watchFolder = watchPath;
            initWatcher(watchPath,type);
        }

        private FileSystemWatcher watcher = new FileSystemWatcher();
        
        /// <summary>
        /// ウォッチャを開始します。
        /// </summary>
        public override void initWatcher(String dirPath , String type)
        {
            // ウォッチするディレクトリを指定
            watcher.Path = dirPath;
            // ファイル名を指定
            watcher.Filter = "*.msg";

            // Every file present before watching starts is deleted, not only .msg files, so files
            // already in the folder are discarded rather than sent.
            foreach (String delFileName in Directory.GetFiles(dirPath))
            {
                logger.Debug("clean message file real:" + delFileName );
                File.Delete(delFileName);
            }

            // ファイル監視対象のフィルタを作る
            // 変更通知はファイル名で
            // サブフォルダは監視しない
            // バッファサイズ:4096 バイト (大きすぎるとネットワーク関係で例外発生)

            watcher.NotifyFilter = NotifyFilters.FileName;
            watcher.IncludeSubdirectories = false;
            watcher.InternalBufferSize = 4096;

            // ファイル作成時にハンドラを実行
            watcher.Created += new FileSystemEventHandler(OnCreate);
            // ファイル更新時にハンドラを実行
            watcher.Changed += new FileSystemEventHandler(OnChange);
            // ファイル名変更時にハンドラを実行
            watcher.Renamed += new RenamedEventHandler(OnRenamed);
            // ファイル削除時にハンドラを実行
            watcher.Deleted += new FileSystemEventHandler(OnDelete);

            // ウォッチャの監視を開始
            watcher.EnableRaisingEvents = true;
            // From here on the handlers run on the watcher's event threads, not on the caller's
            // thread.
            logger.Debug("init");
        }

        /// <summary>
        /// メッセージを送信するメソッドです
        /// </summary>
        /// <param name="fileName"></param>
        public override void sendMessage(String fileName)
        {
            try
            {
                logger.Info("sendMessage:" + fileName);
                String msgFileFull = Path.Combine(watchFolder, fileName);
                
                // The event may arrive after the file has already been moved or deleted; in that
                // case nothing is sent or marked.
                if (!File.Exists(msgFileFull))
                {
                    //ここでは、新規用ファイルがないことは異常である
                    logger.Debug("ファイルが存在しません");
                    return;
                }

                // A path already marked true is ignored, so repeated Created, Changed or Renamed
                // events for one file send it only once.
                if (fileStatus.ContainsKey(msgFileFull))
                {
                    if (fileStatus[msgFileFull].Equals(true))
                    {
                        return;
                    }
                }

                String respOutFile = Path.Combine(saveFolder, fileName);
                sendMessageReal(msgFileFull, respOutFile);


                // The mark is set only after sendMessageReal returns. It stays until OnDelete or
                // the catch below removes it.
                fileStatus.Add(msgFileFull, true);
            }
            catch (System.Exception ex)
            {
                // Any failure clears the mark through deleteMessage, so a later event for the same
                // name can try to send it again.
                logger.Error("sendMessage error: " + fileName, ex);
                deleteMessage(fileName);
            }
        }

        /// <summary>
        /// Polls until msgFile opens for reading, returning early if the file disappears. It then
        /// loads the file into a YsaMessage that sends it and writes the reply to respFile; a file
        /// that fails to load is deleted as malformed.
        /// </summary>
        private void sendMessageReal(String msgFile, String respFile)
        {
            logger.Info("SendMessage.start");
            // ファイルが読み込み可能になるまでリトライする
            for (int i = 0; i < retry; i++)
            {
                try
                {
                    if (!File.Exists(msgFile))
                    {
                        return;
                    }

                    // 読み込み可能か確認する
                    FileStream fs = new FileStream(msgFile, FileMode.Open, FileAccess.Read);
                    if (!fs.CanRead)
                    {
                        throw new System.Exception();
                    }
                    fs.Close();
                }
                catch (System.Exception ex)
                {
                    logger.Info("SendMessage.sleep:" + i);
                    System.Threading.Thread.Sleep(waitTime);
                    continue;
                }
                // Reached only when the open succeeded, ending the wait.
                break;
            }

            YsaMessage msg = new YsaMessage(respFile);
            // A false result from LoadFile means the content could not be read as a message. The
            // file is deleted, so nothing is marked and it is not retried.
            if (msg.LoadFile(msgFile))
            {
                msg.sendMessageAndSaveResponce();
            }
            else
            {
                logger.Error("format err: file delete:" + msgFile);
                File.Delete(msgFile);
            }




            logger.Info("SendMessage.end");

        }


        private void OnCreate(object sender, FileSystemEventArgs e)
        {
            logger.Info("OnCreate:" + e.Name);

            // Exact, case-sensitive extension check, so a file named "A.MSG" is ignored here.
            if (!Path.GetExtension(e.Name).Equals(".msg"))
            {
                return;
            }

            sendMessage(e.Name);
        }

        private void OnChange(object sender, FileSystemEventArgs e)
        {
            logger.Info("OnChange");
            if (!Path.GetExtension(e.Name).Equals(".msg"))
            {
                return;
            }

            sendMessage(e.Name);
        }

        /// <summary>
        /// Clears the mark for any deleted name, so a new file with the same name is sent again.
        /// </summary>
        private void OnDelete(object sender, FileSystemEventArgs e)
        {
            logger.Info("OnDelete");
            deleteMessage(e.Name);
        }

        private void OnRenamed(object source, RenamedEventArgs e)
        {
            // ファイル名が変更されたときに実行されるイベントハンドラ
            // 監視対象、変更の種類、変更前のファイル名、変更後のファイル名を通知します。
            logger.Debug("OnRenamed");

            if (e.ChangeType == WatcherChangeTypes.Renamed)
            {
                logger.Debug("ファイル 「" + e.OldName + "」の名前が「" +
                       e.Name + "」に変更されました。");
            }
            
            // ．msgファイルではなかったら何もしない
            if (!Path.GetExtension(e.Name).Equals(".msg"))
            {
                return;
            }

            sendMessage(e.Name);
        }


    }
}
