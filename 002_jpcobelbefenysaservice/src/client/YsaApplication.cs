/*
 * Static startup and shutdown point of the client. init runs the steps in a fixed order: YSAD
 * setup, culture loading, lock taking, user cache loading, then creation of the temp directory. It
 * returns false as soon as cultures fail or the client lock is already held, so the later steps
 * are skipped. The class also holds one shared instance of each connection and two message
 * watchers; the watchers do nothing until startMessageWatcher is called. clean releases the locks
 * and marks cached users logged off, and restartYsaClient relaunches the executable with "/up",
 * which isUpdateStart then detects.
 */
using System;
using System.IO;
using System.Reflection;
using System.Diagnostics;
using jp.co.belbefen.ysa.service.client.messaging;
using jp.co.belbefen.ysa.service.client.net;
using jp.co.belbefen.ysa.service.client.sys;
using jp.co.belbefen.ysa.service.client.update;
using jp.co.belbefen.ysa.service.commons.sys;
using jp.co.belbefen.ysa.service.commons.utils;
using log4net;
using Ionic.Zip;
using System.Windows.Forms;

namespace jp.co.belbefen.ysa.service.client
{
    /// <summary>
    /// YSAアプリケーション
    /// </summary>
    public static class YsaApplication
    {
        /// <summary>
        /// Filled by initUserCache during init and null until then. clean calls LogOff on it, so
        /// clean depends on init having reached that step.
        /// </summary>
        public static YsaUserCache cache = null;
        /// <summary>
        /// The two watchers are built when the type loads, but they only start working when
        /// startMessageWatcher calls start on them.
        /// </summary>
        private static YsaMessagingWatcher msgReal = new YsaMessagingWatcherReal();
        private static YsaMessagingWatcher msgBatch = new YsaMessagingWatcherBatch();
        /// <summary>
        /// Each getter below returns this same instance every time, so every caller shares one
        /// service connection and one update connection.
        /// </summary>
        private static HttpSsoConnection serviceConnection = new HttpSsoConnectionService();
        private static HttpSsoConnection updateConnection = new HttpSsoConnectionUpdate();

        /// <summary>
        /// サービスコネクションの取得
        /// </summary>
        /// <returns></returns>
        public static HttpSsoConnection getServiceConnection()
        {
            return serviceConnection;
        }

        /// <summary>
        /// アップデートコネクションの取得
        /// </summary>
        /// <returns></returns>
        public static HttpSsoConnection getUpdateConnection()
        {
            return updateConnection;
        }

        /// <summary>
        /// 初期化
        /// </summary>
        public static bool init()
        {
            ILog logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

            initYSAD();
            // A culture failure ends init before the lock is taken, so no lock file is held in
            // that case.
            if (!initCultures()) return false;
            // If another client holds the lock, init returns false here, before the user cache is
            // loaded or the temp directory is made.
            if (!initLock()) return false;
            initUserCache();

            // This runs only once the lock is held, so at most one lock-holding client creates the
            // directory.
            if (!Directory.Exists(YsaProperty.V_SC_CFG_DIR_TMP))
            {
                Directory.CreateDirectory(YsaProperty.V_SC_CFG_DIR_TMP);
            }

            return true;
        }

        /// <summary>
        /// YSAD初期化
        /// </summary>
        /// <returns></returns>
        private static bool initYSAD()
        {
            // Always reports success, and init does not check the result.
            YsadUtil.init(YsaProperty.V_SC_CFG_FILE_DIRECT_EXE, YsaProperty.V_SC_CFG_FILE_DIRECT_VER);
            return true;
        }

        /// <summary>
        /// ユーザーキャッシュ
        /// </summary>
        /// <returns></returns>
        private static bool initUserCache()
        {
            cache = new YsaUserCache();
            // If the cache file is missing, it is created empty. Otherwise it is loaded and every
            // user is set to logged off. init carries on whatever this returns.
            cache.init(YsaProperty.V_SC_CFG_FILE_INFO_USER_CACHE);

            return true;
        }

        /// <summary>
        /// 国際化
        /// </summary>
        /// <returns></returns>
        private static bool initCultures()
        {
            if (!I18nUtil.init(YsaProperty.V_SC_CFG_CULTURES)) return false;
            return true;
        }

        /// <summary>
        /// ロック
        /// </summary>
        /// <returns></returns>
        private static bool initLock()
        {
            // Builds the three lock items. Each constructor creates its lock file and directory if
            // they are missing.
            if (!YsaLockUtil.init(YsaProperty.V_SC_CFG_FILE_LOCK_D,
                                  YsaProperty.V_SC_CFG_FILE_LOCK_SC,
                                  YsaProperty.V_SC_CFG_FILE_LOCK_NET)) return false;

            // doLock is true when another client holds the lock already.
            if (YsaLockUtil.ServiceClient.doLock()) return false;
            return true;
        }

        /// <summary>
        /// クリーン
        /// </summary>
        /// <returns></returns>
        public static bool clean()
        {
            // ロック解除
            YsaLockUtil.clear();

            // ログオフ
            cache.LogOff();

            // Returns true whatever the unlock and save steps did.
            return true;
        }

        /// <summary>
        /// リクエスト監視開始
        /// </summary>
        public static void startMessageWatcher()
        {
            // The batch watcher starts before the real-time one. In each call the first path is
            // the watched folder and the second is where responses are saved.
            msgBatch.start(YsaProperty.V_SC_CFG_DIR_MSG_BATCH_D2C,
                          YsaProperty.V_SC_CFG_DIR_MSG_BATCH_C2D,
                          YsaMessagingWatcher.DEF_BATCH);

            msgReal.start(YsaProperty.V_SC_CFG_DIR_MSG_REAL_D2C,
                          YsaProperty.V_SC_CFG_DIR_MSG_REAL_C2D,
                          YsaMessagingWatcher.DEF_REAL);
        }

        /// <summary>
        /// 再起動
        /// </summary>
        public static void restartYsaClient()
        {
            //自分自身を再起動します
            System.Diagnostics.Process.Start(Application.ExecutablePath, "/up " + Process.GetCurrentProcess().Id);
        }

        /// <summary>
        /// バージョン取得
        /// </summary>
        /// <returns></returns>
        public static string getYsaClientVertion()
        {
            return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
        }

        /// <summary>
        /// アップデートをチェック
        /// </summary>
        /// <returns></returns>
        public static bool isUpdateStart()
        {
            // 起動オプションをチェック
            if (Environment.CommandLine.IndexOf("/up", StringComparison.CurrentCultureIgnoreCase) != -1)
            {
                // The match is a case-insensitive substring search of the whole command line, so
                // "/UP" also counts. The process id that follows it is not read here.
                return true;
            }

            return false;
        }
    }
}
