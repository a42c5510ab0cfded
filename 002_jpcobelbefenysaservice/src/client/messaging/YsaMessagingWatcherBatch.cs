/*
 * Polls a watch folder for *.msg files every 10 seconds and sends each one, saving the reply under
 * the same file name in a save folder. start creates both folders and records them. initWatcher
 * then deletes leftover *.tmp files and starts the timer. Each tick starts a new thread running
 * SendMessageThread, unless the previous scan is still marked active. A message file is deleted
 * after a successful send or when it fails to load, and kept otherwise so a later tick tries it
 * again.
 */
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;
using jp.co.belbefen.ysa.service.commons.utils;
using log4net;

namespace jp.co.belbefen.ysa.service.client.messaging
{
    public class YsaMessagingWatcherBatch : YsaMessagingWatcher
    {

        private static readonly ILog logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Static, so it is shared by every instance. It holds the started scan threads and is
        /// pruned on each tick.
        /// </summary>
        private static List<Thread> threads = new List<Thread>();
        /// <summary>
        /// Kept in a field so the timer stays referenced. A System.Threading.Timer with no live
        /// reference can be collected and stop firing.
        /// </summary>
        private Timer batchTimer;
        /// <summary>
        /// Set and cleared by the scan thread itself. TimerCall skips the tick while it is true.
        /// </summary>
        private bool isTimerActive = false;
        /// <summary>
        /// With waitTime 1000 ms, 100 tries give up to about 100 seconds of waiting for a message
        /// file to become readable.
        /// </summary>
        private int retry = 100;
        private int waitTime = 1000;


        /// <summary>
        /// コンストラクタ
        /// </summary>
        public YsaMessagingWatcherBatch()
        {
        }

        /// <summary>
        /// 起動
        /// </summary>
        public override void start(string watchPath, string savePath, string type)
        {
            logger.Info("YsaMessagingWatcherBatch.start:" + watchPath);

            if (!Directory.Exists(watchPath))
                Directory.CreateDirectory(watchPath);

            if (!Directory.Exists(savePath))
                Directory.CreateDirectory(savePath);

            // Both folders must be stored before initWatcher starts the timer, because the
            // callback reads watchFolder.
            this.saveFolder = savePath;
            this.watchFolder = watchPath;

            initWatcher(watchPath, type);
        }


        /// <summary>
        /// 監視対象に応じたバッチを生成する。
        /// </summary>
        public override void initWatcher(string dirPath, string type)
        {
            // 不正な*.TMPファイルを削除
            string[] fileList;
            // Only the watch folder is cleaned, and only once at start.
            fileList = Directory.GetFiles(dirPath, "*.tmp");
            foreach (string file in fileList)
            {
                logger.Debug("clean : " + file);
                File.Delete(file);
            }

            // First call after 10000 ms, then every 10000 ms. The instance is passed as state
            // because TimerCall is static.
            batchTimer = new Timer(new TimerCallback(TimerCall), this, 10000, 10000);

            logger.Debug("init");

        }

        /// <summary>
        /// タイマーイベント
        /// </summary>
        /// <param name="state"></param>
        public static void TimerCall(object state)
        {
            logger.Debug("timer Call");
            YsaMessagingWatcherBatch batch = (YsaMessagingWatcherBatch)state;


            // A scan still running from an earlier tick means this tick does nothing.
            if (batch.isTimerActive)
            {
                return;
            }

            Thread thread = new Thread(new ThreadStart(batch.SendMessageThread));
            // Threads of earlier ticks that have ended are dropped, so the list stays small.
            threads.RemoveAll(t => !t.IsAlive);
            threads.Add(thread);
            thread.Start();
        }

        /// <summary>
        /// スレッドチェック
        /// </summary>
        public void SendMessageThread()
        {

            try
            {
                isTimerActive = true;

                string[] fileList;
                // This is a snapshot of the folder. A file removed after it was taken is skipped
                // by the Exists check.
                fileList = Directory.GetFiles(this.watchFolder, "*.msg");
                foreach (string file in fileList)
                {
                    if (File.Exists(file))
                        sendMessage(file);
                }

            }
            catch
            {
                // Any error ends this scan quietly. finally still clears the flag, so the next
                // tick scans again.
                return;
            }
            finally
            {
                isTimerActive = false;
            }
        }

        /// <summary>
        /// 電文送信
        /// </summary>
        /// <param name="fileName"></param>
        public override void sendMessage(string fileName)
        {
            try
            {
                logger.Info("sendMessage:" + fileName);

                string file = Path.Combine(this.watchFolder, fileName);
                if (!File.Exists(file))
                {
                    logger.Debug("ファイルが存在しません");
                    return;
                }

                // Keeps only the file name, so for example watch\a.msg gets its reply at
                // save\a.msg.
                string responseFile = Path.Combine(this.saveFolder, Path.GetFileName(fileName));

                // The result is not checked, and the empty catch below hides any exception.
                sendMessageBatch(fileName, responseFile);

            }
            catch
            {
            }
        }

        /// <summary>
        /// 送信バッチ
        /// </summary>
        /// <param name="messageFile"></param>
        /// <param name="responseFile"></param>
        /// <returns></returns>
        public bool sendMessageBatch(string messageFile, string responseFile)
        {
            logger.Info("SendMessage.start");

            //ロック解除待ち
            for (int j = 0; j < retry; j++)
            {
                try
                {
                    // The file may be gone by the time of this try, for example because another
                    // scan took it; then nothing is sent.
                    if (!File.Exists(messageFile))
                    {
                        return false;
                    }

                    // Opening for reading tests whether the writer still holds the file. A failure
                    // sleeps waitTime and tries again.
                    FileStream tmpFs = new FileStream(messageFile, FileMode.Open, FileAccess.Read);
                    if (!tmpFs.CanRead)
                    {
                        throw new System.Exception();
                    }
                    // Closed at once so that LoadFile can open the file. If all tries fail, the
                    // loop simply ends and loading is attempted anyway.
                    tmpFs.Close();
                }
                catch (System.Exception)
                {
                    logger.Info("SendMessage.sleep:" + j);
                    Thread.Sleep(waitTime);
                    continue;
                }

                // Leaves the wait loop on the first successful open.
                break;
            }


            try
            {
                YsaMessage message = new YsaMessage(responseFile);
                // Deletion of the message file is done by this method below, depending on the
                // outcome.
                message.isAutoRequestFileDelete = false;
                if (message.LoadFile(messageFile))
                {
                    //正常受信
                    if (message.sendMessageAndSaveResponce())
                    {
                        // The file is deleted only when sending and saving both succeed. Otherwise
                        // it stays, and the next tick retries it.
                        File.Delete(messageFile);
                    }
                }
                else
                {
                    //フォーマットエラー
                    logger.Error("format err: file delete:" + messageFile);
                    // A file that cannot be loaded is deleted so it is not retried on every tick.
                    File.Delete(messageFile);
                }
            }
            catch (System.Exception ex)
            {
                logger.Error("SendMessage error: " + messageFile, ex);
                return false;
            }
            logger.Info("SendMessage.end");
            return true;
        }

    }
}
