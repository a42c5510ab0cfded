/*
 * Checks connectivity once a minute on a timer thread and sets the shared network lock from the
 * result. The lock is taken with doLock only when the network is available and the server
 * connection succeeds; otherwise it is released.
 */
using System.Threading;
using jp.co.belbefen.ysa.service.commons.sys;
using log4net;

namespace jp.co.belbefen.ysa.service.client.sys
{
    /// <summary>
    /// ネットワークウォッチクラスです
    /// </summary>
    public static class YsaNetworkServiceWatcher
    {
        /// <summary>
        /// The static field keeps the timer referenced, so it is not collected while the service
        /// runs.
        /// </summary>
        private static Timer timer;

        public static void start()
        {
            // スレッドを生成し、待たずに60秒間隔でdoWatchを呼び出す
            timer = new Timer(new TimerCallback(doWatch), null, 0, 60 * 1000);
        }
        /// <summary>
        /// the watch
        /// </summary>
        /// <param name="o">o</param>
        private static void doWatch(object o)
        {
            // Both failure cases release the lock; the server check is made only when the network
            // is available.
            if (!YsaApplication.getServiceConnection().IsNetworkAvailable())
            {

                YsaLockUtil.NetWork.unLock();
            }
            else
            {
                if (!YsaApplication.getServiceConnection().isConnectServer())
                {
                    YsaLockUtil.NetWork.unLock();
                }
                else
                {
                    YsaLockUtil.NetWork.doLock();
                }

            }
        }
    }
}
