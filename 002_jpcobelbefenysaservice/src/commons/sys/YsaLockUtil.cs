/*
 * File-based locks. Each YsaLockItem owns one lock file and creates it with placeholder text if it
 * is missing. It holds the lock by keeping that file open with FileShare.None. YsaLockUtil keeps
 * three such items, set up by init and released together by clear. doLock returns false when it
 * takes the lock and true when it cannot, so callers treat true as failure.
 */
using System.IO;

namespace jp.co.belbefen.ysa.service.commons.sys
{
    public class YsaLockItem
    {
        /// <summary>
        /// ロックファイル
        /// </summary>
        private string lockFile;

        /// <summary>
        /// ストリーム
        /// </summary>
        private FileStream lockStream;

        public YsaLockItem(string lockFile)
        {
            this.lockFile = lockFile;
            // Creating the file here means the later opens with FileMode.Open do not fail because
            // the file is missing.
            this.init();
        }

        /// <summary>
        /// 初期化
        /// </summary>
        private void init()
        {
            if (!File.Exists(this.lockFile))
            {
                if (!Directory.Exists(Path.GetDirectoryName(this.lockFile)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(this.lockFile));
                }

                using (StreamWriter streamWriter = File.CreateText(this.lockFile))
                {
                    // The text is never read here; only the file and its open handle matter.
                    streamWriter.Write("smart assist");
                }
            }
        }

        /// <summary>
        ///ロックチェック
        /// </summary>
        /// <returns></returns>
        public bool isLocked()
        {
            try
            {
                // An exclusive open that is closed at once. Any exception counts as locked,
                // whether a sharing violation, a missing file or denied access. A handle held by
                // this same item also reads as locked.
                using (FileStream fs = new FileStream(this.lockFile, FileMode.Open,FileAccess.ReadWrite, FileShare.None))
                {
                }
                return false;
            }
            catch (System.Exception)
            {
                return true;
            }
        }


        /// <summary>
        ///ロック
        /// </summary>
        /// <returns>false when the lock was taken, true when it is held already or failed</returns>
        public bool doLock()
        {
            try
            {
                if (!isLocked())
                {
                    // If another process opens the file between the probe and this line, this open
                    // throws and the catch returns true. The stream stays in the field, so the
                    // lock lasts until unLock closes it or the process exits.
                    this.lockStream = new FileStream(this.lockFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None);
                    return false;
                }
                return true;
            }
            catch (System.Exception)
            {
                return true;
            }
        }



        /// <summary>
        /// ロック解除
        /// </summary>
        /// <returns></returns>
        public bool unLock()
        {
            try
            {
                // Nothing is held, so there is nothing to close.
                if (!isLocked())
                {
                    //未ロック
                    return true;
                }

                // When the lock belongs to another process, lockStream is null and this returns
                // true without changing anything.
                if (this.lockStream != null)
                {
                    this.lockStream.Close();
                    this.lockStream = null;
                }
                return true;
            }
            catch (System.Exception)
            {
                return false;
            }
        }
    }

    public static class YsaLockUtil
    {
        public static YsaLockItem Direct; //ysad
        public static YsaLockItem ServiceClient; //service client
        public static YsaLockItem NetWork; //network
        
        /// <summary>
        /// 初期化
        /// </summary>
        /// <param name="fileD"></param>
        /// <param name="fileSC"></param>
        /// <param name="fileNet"></param>
        /// <returns></returns>
        public static bool init(string fileD, string fileSC, string fileNet)
        {
            // Each constructor creates its file. Errors from that propagate, and otherwise this
            // always returns true.
            Direct = new YsaLockItem(fileD);
            ServiceClient = new YsaLockItem(fileSC);
            NetWork = new YsaLockItem(fileNet);

            return true;
        }

        /// <summary>
        /// 解除
        /// </summary>
        /// <returns></returns>
        public static bool clear()
        {
            bool result = true;

            // All three unlocks run even if one fails, and the result is false if any of them
            // failed. init must have run first, or these fields are null.
            if (!Direct.unLock())
            {
                result = false;
            }

            if (!ServiceClient.unLock())
            {
                result = false;
            }

            if (!NetWork.unLock())
            {
                result = false;
            }

            return result;
        }
    }
}
