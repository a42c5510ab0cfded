/*
 * Brings the local application up to date from an update server and reports the outcome back to
 * it. doUpdateCheck logs in, rewrites the licence file, and compares the hash of the local
 * Module.xml with the server's MD5. It then asks the user and returns UPDATE, CONTINUE or
 * SHUTDOWN. doUpdate downloads a zip of the changed files and extracts it over the install, first
 * renaming each existing file to ".sabk". On success it deletes those backups; on any exception it
 * moves them back. Every method shares the connection from YsaApplication.getUpdateConnection and
 * the ysaModuleChecker field, whose init must run before chkUpdateHash or localModuleXmlHash is
 * used.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Security.Principal;
using System.Text;
using System.Windows.Forms;
using Ionic.Zip;
using System.Reflection;
using log4net;

using jp.co.belbefen.ysa.service.client.net;
using jp.co.belbefen.ysa.service.client.update.action;
using jp.co.belbefen.ysa.service.commons.module;
using jp.co.belbefen.ysa.service.commons.utils;


namespace jp.co.belbefen.ysa.service.client.update
{
    public class YsaUpdateService
    {

        /// <summary>
        /// progressハンドラ
        /// </summary>
        public ReportProgress progress;
        /// <summary>
        /// Holds the manifest loaded by init; chkUpdateHash then sets changeModule and the diff XML
        /// that doUpdate sends to the server. Every path in this class calls init before reading
        /// these.
        /// </summary>
        private YsaModuleChecker ysaModuleChecker;
        private static readonly ILog logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private String DEF_UPDATER = "UPD";
        private String DEF_SERVICE_CLIENT = "YSASC";
        private String DEF_DIRECT = "YSAD";
        /// <summary>
        /// Performs all server requests (doDUF010 to doDUF999) for every method of this class, on
        /// whatever connection is passed in.
        /// </summary>
        private ActionDU01 actionDU01 = new ActionDU01();

        public YsaUpdateService()
        {

            this.ysaModuleChecker = new YsaModuleChecker();

        }
        /// <summary>
        /// Deletes every "*.sabk" file under the application directory, recursively. A failed
        /// delete stops the loop and leaves the remaining backups in place; doUpdate answers a
        /// false result with REBOOT. An exception from Directory.GetFiles is not caught here, so
        /// inside doUpdate it reaches that method's catch and repairBackup.
        /// </summary>
        private bool cleanBackup()
        {

            YsaUpdateService.logger.Debug("backup clean start >" + YsaProperty.V_SC_CFG_DIR_APPLICATION);
            foreach (String fileName in Directory.GetFiles(YsaProperty.V_SC_CFG_DIR_APPLICATION, "*.sabk", System.IO.SearchOption.AllDirectories))
            {

                try
                {

                    File.Delete(fileName);
                }
                catch (Exception e)
                {
                    //止める必要がないので RETURN

                    return false;
                }
            }
            return true;

        }

        /// <summary>
        /// GetFullPath resolves ".." segments before the prefix test, so with base "C:\P" an entry
        /// "..\x.dll" becomes "C:\x.dll" and is rejected. One trailing separator is appended so
        /// that "C:\Pro\a" does not pass for base "C:\P". The test ignores case, and the base path
        /// itself does not count as inside.
        /// </summary>
        private static bool isInsideDirectory(String baseDir, String path)
        {
            String basePath = System.IO.Path.GetFullPath(baseDir).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
                              + System.IO.Path.DirectorySeparatorChar;
            String fullPath = System.IO.Path.GetFullPath(path);
            return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Undoes a partial extraction by turning each "name.ext.sabk" back into "name.ext" (for
        /// example "C:\P\bin\a.dll.sabk" becomes "C:\P\bin\a.dll"). Any newly extracted file at
        /// that name is deleted first so that Move can succeed. Files that came new from the zip
        /// have no backup and stay in place. A failure is logged per file, and the loop carries on
        /// with the rest.
        /// </summary>
        private void repairBackup()
        {

            foreach (String fileName in Directory.GetFiles(YsaProperty.V_SC_CFG_DIR_APPLICATION, "*.sabk", System.IO.SearchOption.AllDirectories))
            {
                String originalFileName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fileName),
                                                                 System.IO.Path.GetFileNameWithoutExtension(fileName));

                try
                {

                    if (System.IO.File.Exists(originalFileName))
                    {
                        System.IO.File.Delete(originalFileName);
                    }

                    System.IO.File.Move(fileName, originalFileName);


                }
                catch (Exception e)
                {
                    //止める必要がないので続行
                    logger.Error("backup not restored: " + fileName, e);
                }
            }



        }

        /// <summary>
        /// UPDATE完了のメッセージ送信
        /// 
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="userPass"></param>
        /// <param name="serialNo"></param>
        /// <param name="msg"></param>
        public void sendUpdateCompleted(String userId, String userPass, String serialNo, String msg)
        {
            try
            {
                // Reuses the shared connection and logs in only when it is not already logged in.
                // An unreachable server or a failed login drops the message without any report.
                HttpSsoConnection updateConnection = YsaApplication.getUpdateConnection();

                if (!updateConnection.isConnectServer())
                {
                    return;
                }

                if (!updateConnection.isLogined())
                {
                    YsaLoginStatus ret = updateConnection.login(userId, userPass);
                    if (YsaLoginStatus.LOGIN_OK != ret)
                    {
                        return;
                    }
                }

                actionDU01.doDUF080(updateConnection, serialNo, "send UpdateCompleted :" + msg);

            }
            catch (Exception err)
            {
                // Only the stack trace is reported. Anything thrown by sendErrorMessage itself is
                // not caught here and reaches the caller.
                sendErrorMessage(userId, userPass, serialNo, "sendUpdateCompleted.error", err.StackTrace);
            }
        }

        /// <summary>
        /// Signalからの二度起動時呼び出し
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="userPass"></param>
        /// <param name="serialNo"></param>
        /// <returns></returns>
        public YsaUpdateServiceResult doUpdateCheck(String userId, String userPass, String serialNo)
        {

            // Every exception in the check ends in the catch at the bottom, which reports it and
            // returns CONTINUE, so a failed check never blocks start-up.
            try
            {
                HttpSsoConnection updateConnection = YsaApplication.getUpdateConnection();

                if (!updateConnection.isConnectServer())
                {
                    return YsaUpdateServiceResult.CONTINUE;
                }

                // Unlike the other methods, this one logs in even if the connection already
                // reports a login.
                YsaLoginStatus ret = updateConnection.login(userId, userPass);
                if (YsaLoginStatus.LOGIN_OK != ret)
                {
                    return YsaUpdateServiceResult.CONTINUE;
                }
                
                //①　ライセンスファイル “info.licence”
                String licenceXml = actionDU01.doDUF010(updateConnection, serialNo);
                // A non-blank licence XML is encrypted into the licence file; a blank one deletes
                // that file. A null result would throw on Trim and end in the outer catch.
                if (!licenceXml.Trim().Equals(""))
                {
                    DesCriptUtil.EncryptFile(licenceXml, YsaProperty.V_SC_CFG_FILE_INFO_LICENCE);
                }
                else
                {
                    File.Delete(YsaProperty.V_SC_CFG_FILE_INFO_LICENCE);
                }

                //サービスメニューでモジュール初期化中なので何もしない。
                if (File.Exists(Path.Combine(YsaProperty.V_SC_CFG_DIR_SERVICE, "NOP")))
                {
                    // The licence file has already been refreshed at this point; only the module
                    // comparison is skipped.
                    return YsaUpdateServiceResult.CONTINUE;
                }

                //②　モジュールＭＤ５ファイル “Module.xml”
                if (File.Exists(YsaProperty.V_SC_CFG_FILE_INFO_MODULE))
                {
                    // Loads the existing manifest so that its hash can be compared with the
                    // server's MD5 below.
                    this.ysaModuleChecker.init(YsaProperty.V_SC_CFG_FILE_INFO_MODULE, 
                                                YsaProperty.V_SC_CFG_DIR_APPLICATION);
                }

                //モジュールファイルが存在しない場合  
                //サーバよりリリース時 ＭＤ５のファィルをダウンロードし、モジュールの更新を行う
                if (!File.Exists(YsaProperty.V_SC_CFG_FILE_INFO_MODULE))
                {
                    //必ず、ダウンロード成功する筈だが・・・・フォールバック
                    actionDU01.doDUF060(updateConnection, serialNo);
                    // If the fallback download left no manifest, throwing sends control to the
                    // outer catch: the error is reported and the result is CONTINUE.
                    if(!File.Exists(YsaProperty.V_SC_CFG_FILE_INFO_MODULE))
                    {
                        throw new Exception("can not dl MODULE.xml");
                    }


                    this.ysaModuleChecker.init(YsaProperty.V_SC_CFG_FILE_INFO_MODULE, 
                                                YsaProperty.V_SC_CFG_DIR_APPLICATION);

                }


                //サーバより config file リリース情報ダウンロード
                //サーバよりリリース時 ＭＤ５のファィルをダウンロードし、モジュールの更新を行う
                Du01ReleseInfo res =actionDU01.doDUF020(updateConnection, serialNo);

                //Moddule.xmlのMd5情報が合わないとき
                if (!this.ysaModuleChecker.localModuleXmlHash.Equals(res.serverMd5))
                {

                    // The local manifest hash differs from the server's MD5, so Module.xml is out
                    // of date and a new one must be fetched before the file hashes can mean
                    // anything.
                    logger.Info("Module file MD5 Check NG!");

                    // A required release for either component asks with the must-update message,
                    // and declining gives SHUTDOWN. Otherwise the optional prompt is shown, and
                    // declining gives CONTINUE.
                    if (res.updateRequiredD || res.updateRequiredSC)
                    {
                        logger.Info("last relese requierd !");
                        //Module.xmlのMd5情報が合わない  or必須アップデート
                        if (MessageBox.Show(YsaRes.M_UP_MUST_UPDATE,
                                    YsaRes.M_Confirmation,
                                    MessageBoxButtons.OKCancel,
                                    MessageBoxIcon.Question) == DialogResult.OK)
                        {

                            //サーバより最新のModule.xmlを取得
                            if (!actionDU01.doDUF060(updateConnection, serialNo))
                            {
                                // A failed manifest download is reported and shown, and the
                                // application continues on its current files instead of shutting
                                // down.
                                sendErrorMessage(userId, userPass, serialNo, "actionDU01.doDUF060", "Module.xml download fail!");
                                MessageBox.Show(YsaRes.M_UP_MODULE_FILE_NOT_EXISTS);
                                logger.Info(YsaRes.M_UP_MODULE_FILE_NOT_EXISTS);
                                return YsaUpdateServiceResult.CONTINUE;
                            }

                            //ModuleChecker 再取得
                            this.ysaModuleChecker.init(YsaProperty.V_SC_CFG_FILE_INFO_MODULE,
                                                        YsaProperty.V_SC_CFG_DIR_APPLICATION);

                            //SWファイルよりModule.xmlでローカルハッシュ作成して比較し、結果をAPPLICATION以下をアップデートと判定する
                            this.ysaModuleChecker.chkUpdateHash(YsaProperty.V_SC_CFG_DIR_COMPANY);

                            // changeModule, set by chkUpdateHash against the new manifest, picks
                            // UPDATE. CONTINUE means the files already match even though the
                            // manifest did not.
                            if (this.ysaModuleChecker.changeModule)
                            {
                                return YsaUpdateServiceResult.UPDATE;
                            }
                            else
                            {
                                return YsaUpdateServiceResult.CONTINUE;
                            }
                        }
                        else
                        {
                            // Declining a required update is the only path in this branch that
                            // gives SHUTDOWN.
                            return YsaUpdateServiceResult.SHUTDOWN;
                        }
                    }
                    else
                    {

                        //サーバよりリリース時 ＭＤ５のファィルをダウンロードし、モジュールの更新を行う
                        if (MessageBox.Show(YsaRes.M_UP_CAN_UPDATE,
                                            YsaRes.M_Confirmation,
                                            MessageBoxButtons.OKCancel,
                                            MessageBoxIcon.Question) == DialogResult.OK)
                        {
                            //サーバより最新のModule.xmlを取得
                            if (!actionDU01.doDUF060(updateConnection, serialNo))
                            {
                                // Same handling as in the required branch: report, inform the
                                // user, continue.
                                sendErrorMessage(userId, userPass, serialNo, "actionDU01.doDUF060", "Module.xml download fail!");
                                MessageBox.Show(YsaRes.M_UP_MODULE_FILE_NOT_EXISTS);
                                logger.Info(YsaRes.M_UP_MODULE_FILE_NOT_EXISTS);
                                return YsaUpdateServiceResult.CONTINUE;
                            }

                            //ModuleChecker 再取得
                            this.ysaModuleChecker.init(YsaProperty.V_SC_CFG_FILE_INFO_MODULE,
                                                        YsaProperty.V_SC_CFG_DIR_APPLICATION);

                            //SWファイルよりModule.xmlでローカルハッシュ作成して比較し、結果をAPPLICATION以下をアップデートと判定する
                            this.ysaModuleChecker.chkUpdateHash(YsaProperty.V_SC_CFG_DIR_COMPANY);

                            if (this.ysaModuleChecker.changeModule)
                            {
                                return YsaUpdateServiceResult.UPDATE;
                            }
                            else
                            {
                                return YsaUpdateServiceResult.CONTINUE;
                            }

                        }
                        else
                        {
                            // Declining an optional update keeps the current modules and
                            // continues.
                            return YsaUpdateServiceResult.CONTINUE;
                        }
                    }
                }
                else //Moddule.xmlのMd5が合ってるとき
                {
                        // The manifest matches the server, but the installed files can still
                        // differ from it, so their hashes are checked anyway.
                        logger.Info("Module file MD5 Check OK!");

                        //SWファイルよりModuleChecker.xmlでローカルハッシュ作成して比較し、結果をAPPLICATION以下をアップデートと判定する
                        this.ysaModuleChecker.chkUpdateHash(YsaProperty.V_SC_CFG_DIR_COMPANY);

                        if (this.ysaModuleChecker.changeModule)
                        {
                            logger.Info("ysaModuleChecker.changeModule NG !");
                            // Mismatched files are treated as a required update: OK gives UPDATE
                            // and Cancel gives SHUTDOWN.
                            if (MessageBox.Show(YsaRes.M_UP_MUST_UPDATE,
                                                YsaRes.M_Confirmation,
                                                MessageBoxButtons.OKCancel,
                                                MessageBoxIcon.Question) == DialogResult.OK)
                            {
                                return YsaUpdateServiceResult.UPDATE;
                            }
                            else
                            {
                                return YsaUpdateServiceResult.SHUTDOWN;
                            }

                        }
                        else
                        {
                            logger.Info("ysaModuleChecker.changeModule OK !");
                            return YsaUpdateServiceResult.CONTINUE;
                        }
                }


            }
            catch (Exception e)
            {

                // This call sits outside any try, so an exception from it escapes doUpdateCheck
                // and the CONTINUE below is not reached.
                sendErrorMessage(userId, userPass, serialNo, "doDoCheck.error", e.StackTrace);
                return YsaUpdateServiceResult.CONTINUE;
            }
        }

        /// <summary>
        /// 信号から二度起動時
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="userPass"></param>
        /// <param name="serialNo"></param>
        /// <returns></returns>
        public YsaUpdateServiceResult doUpdate(String userId, String userPass, String serialNo)
        {

            // Progress goes through the connection's progress method in steps of 20, from 0 to
            // 100, not through this class's progress field.
            HttpSsoConnection updateConnection = YsaApplication.getUpdateConnection();

             updateConnection.progress(0, "Step 0/5");


            // An early return here leaves the reported progress at 0; later early returns leave it
            // at 40 or 60.
            if (!updateConnection.isConnectServer())
            {
                return YsaUpdateServiceResult.CONTINUE;
            }
            logger.Info("login update server ... OK!!");


            updateConnection.progress(20, "Step 1/5");
            logger.Info("doUpdate.connect update server OK!");

            // A session left by doUpdateCheck is reused, so no second login takes place.
            if (!updateConnection.isLogined())
            {
                YsaLoginStatus ret = updateConnection.login(userId, userPass);
                if (YsaLoginStatus.LOGIN_OK != ret)
                {
                    return YsaUpdateServiceResult.CONTINUE;
                }
            }
            logger.Info("login update server ... OK!!");

            updateConnection.progress(40, "Step 2/5");


            //update 対象判定

            //自身のモジュールデータを取得
            this.ysaModuleChecker.init(YsaProperty.V_SC_CFG_FILE_INFO_MODULE, YsaProperty.V_SC_CFG_DIR_APPLICATION);

            //比較対象判定＋ハッシュ作成処理実行（比較対象は自動）

            this.ysaModuleChecker.chkUpdateHash(YsaProperty.V_SC_CFG_DIR_COMPANY);

            // The diff XML lists the files whose hashes differ; the same list is sent to the
            // server in the next step.
            YsaUpdateService.logger.Debug(this.ysaModuleChecker.getDiffXml());

            //アップデート対象データ（Zip形式）の取得

            logger.Info("download update module...");
            updateConnection.progress(60, "Step 3/5");

            // On a failed download nothing on disk has been touched yet, so no backups need
            // restoring.
            if (!actionDU01.doDUF070(updateConnection, serialNo, this.ysaModuleChecker.getDiffXml()))
            {

                MessageBox.Show(YsaRes.M_UP_UPDATE_FAILD,
                                YsaRes.M_Confirmation, 
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error);
                return YsaUpdateServiceResult.CONTINUE;
            }
            logger.Info("update module domload complete");

            updateConnection.progress(80, "Step 4/5");

            // Entries are extracted into the parent of this directory, so entry names carry the
            // application folder. For example, with "C:\P\app" an entry "app/x.dll" lands at
            // "C:\P\app/x.dll".
            string directory = YsaProperty.V_SC_CFG_DIR_APPLICATION;
            //取得したZIPファイルを自身のフォルダに展開

            string zipFileName = YsaProperty.V_SC_CFG_DIR_TMP_UPDATE_ZIP;
            logger.Info(directory + ",  " + zipFileName);

            // These variables are declared outside the try so that the catch can report the last
            // entry being processed.
            String applicationDir = "";
            String targetPath = "";
            String bkFile = "";

            try
            {

                //親を求める
                applicationDir = System.IO.Directory.GetParent(directory).FullName;

                using (ZipFile zip = new ZipFile(zipFileName))
                {
                    // Each existing target is renamed away before Extract, so this setting only
                    // matters if something still exists at the target path.
                    zip.ExtractExistingFile = ExtractExistingFileAction.InvokeExtractProgressEvent;

                    foreach (ZipEntry e in zip.Entries)
                    {
                    
                        //親を求める
                        targetPath = System.IO.Path.Combine(applicationDir, e.FileName);
                        // An entry that would land outside the parent directory aborts the whole
                        // update. The catch then restores the backups of the entries already
                        // processed.
                        if (!isInsideDirectory(applicationDir, targetPath))
                        {
                            throw new Exception("invalid zip entry path: " + e.FileName);
                        }
                        // Because the backup name is the target plus ".sabk", repairBackup can
                        // rebuild the original name by stripping that one extension.
                        bkFile = targetPath + ".sabk";

                        //バックアップファイルが存在していた場合
                        if (File.Exists(bkFile))
                        {
                            // A backup left from an earlier run is removed first, because
                            // File.Move throws when its destination exists.
                            File.Delete(bkFile);
                        }

                        //元ファイルが存在した場合
                        if (File.Exists(targetPath))
                        {
                            //旧ファイル名をバックアップにチェンジ
                            File.Move(targetPath, bkFile);
                        }

                        // Extracting relative to applicationDir writes to the same targetPath that
                        // was just backed up.
                        e.Extract(applicationDir);
                    
                    }
                }

            	//Update完了
                if (!cleanBackup())
                {
                        // A backup that cannot be deleted asks for a restart. In this branch no
                        // completion message is sent.
                        YsaUpdateService.logger.Debug("REBOOT! : this.cleanBackup() == false");
                        updateConnection.progress(100, "Step 5/5");
                        return YsaUpdateServiceResult.REBOOT;
                }
                else //Updateフィニッシュ
                {
                    // After success, control falls through to the end and returns CONTINUE, not
                    // OK.
                    sendUpdateCompleted(userId, userPass, serialNo, "NO RESTART! UPDATE OK");
                }
            }
            catch(Exception e)
            {
                //失敗したので、削除したファイルてをつける
                // Restored first, as the report below can fail too.
                repairBackup();

                // The report names the last target and backup paths so the entry that failed can
                // be identified.
                YsaUpdateService.logger.Debug(e.StackTrace);
                sendErrorMessage(userId, userPass, serialNo, "doUpdate.error and reairBackup",
                                        e.StackTrace,
                                        ("targetPath:" + targetPath),
                                        ("bkFile:" + bkFile));


                MessageBox.Show(YsaRes.M_UP_UPDATE_FAILD,
                                YsaRes.M_Confirmation,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error);
                // The failure path also reaches 100 so the progress display finishes.
                updateConnection.progress(100, "Step 5/5");
                
                return YsaUpdateServiceResult.CONTINUE;
            }

            // REBOOT is returned only when backup cleanup fails; every other completed path
            // returns CONTINUE.
            updateConnection.progress(100, "Step 5/5");
            return YsaUpdateServiceResult.CONTINUE;
        }

        /// <summary>
        /// エラーメッセージをサーバに送信
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="userPass"></param>
        /// <param name="seriealNo"></param>
        /// <param name="msg"></param>
        public void sendErrorMessage(String userId, String userPass, String serialNo, params String[] msg)
        {

            // The report starts with the OS version, the user name and role membership, followed
            // by the caller's messages.
            WindowsIdentity wi = WindowsIdentity.GetCurrent(); //ログオン中のユーザーを取得
            WindowsPrincipal wp = new WindowsPrincipal(wi);    //WindowsPrincipalオブジェクトの作成

            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("WinVer: {0}\n", OsUtil.getVertion());    //WinVer = Windows8=6.2.9200
            sb.AppendFormat("user name : {0}\n", wp.Identity.Name);
            sb.AppendFormat("role in Administrators :{0}\n", wp.IsInRole(WindowsBuiltInRole.Administrator));
            sb.AppendFormat("role in PowerUser：{0}\n", wp.IsInRole(WindowsBuiltInRole.PowerUser));
            sb.AppendFormat("role in User：{0}\n", wp.IsInRole(WindowsBuiltInRole.User));
            // The identity is disposed only after the three role checks have used it through the
            // principal.
            wi.Dispose();

            // Each message goes on its own line; with no messages, only the environment block is
            // sent.
            foreach (String s in msg)
            {
                sb.Append(s).Append("\n");
            }

            {
                // The report uses the same connection and login rule as sendUpdateCompleted, and
                // is silently dropped when the server is unreachable or the login fails.
                HttpSsoConnection updateConnection = YsaApplication.getUpdateConnection();

                if (!updateConnection.isConnectServer())
                {
                    return;
                }

                if (!updateConnection.isLogined())
                {
                    YsaLoginStatus ret = updateConnection.login(userId, userPass);
                    if (YsaLoginStatus.LOGIN_OK != ret)
                    {
                        return;
                    }
                }

                // No exception handling surrounds this call, so its failures reach callers such as
                // the catch blocks above.
                actionDU01.doDUF999(updateConnection, serialNo, sb.ToString());
            }
        }


    }
}
