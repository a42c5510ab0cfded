/*
 * Runs the client's sign-in window. The constructor fills the fields from saved settings and
 * resource strings, and the Start button calls login. login checks the network, authenticates
 * through the shared service connection, then asks the update service whether to continue, update
 * or shut down. After that it either starts the main program through runDirect or, if the licence
 * file is missing, shows a message and returns to the form. Any exception sends its stack trace to
 * the update service and shows the form again.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Windows.Forms;

using jp.co.belbefen.ysa.service.client.sys;
using jp.co.belbefen.ysa.service.client.update;
using jp.co.belbefen.ysa.service.client.net;
using System.Reflection;
using log4net;
using jp.co.belbefen.ysa.service.client.Properties;

namespace jp.co.belbefen.ysa.service.client.forms2
{
    /// <summary>
    /// ログイン画面クラスです。
    /// </summary>
    public partial class LoginForm2 : Form
    {
        #region ロガーの初期化
        /// <summary>
        /// ログ出力のためのロガー
        /// </summary>
        private static readonly ILog logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// 初期化フラグ
        /// </summary>
        private bool initFlg = true;
        /// <summary>
        /// 設定ファイル
        /// </summary>
        private Settings setting = new Settings();

        #endregion

        /// <summary>
        /// コンストラクタです。
        /// </summary>
        public LoginForm2()
        {
            // The designer must build the controls first, because the lines below write into
            // userBox, passwordBox and the labels.
            InitializeComponent();

            // Needed so that LoginForm2_KeyDown sees Enter before the focused control does.
            this.KeyPreview = true;

            // The user id saved by the last successful login is filled in, so a returning user
            // only types the password.
            userBox.Text = setting.LastUserId;
            passwordBox.Text = "";

            //
            // 画面表示項目へのリソースストリング設定
            // 
            this.initForm();
        }

        /// <summary>
        /// The window class style is changed before the window handle is created.
        /// </summary>
        protected override CreateParams CreateParams
        {
            [System.Security.Permissions.SecurityPermission(
            System.Security.Permissions.SecurityAction.LinkDemand,
            Flags = System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)]
            get
            {
                CreateParams cp = base.CreateParams;
                // An extra class-style bit is ORed in, so every bit the base Form set stays on.
                cp.ClassStyle = cp.ClassStyle | 0x200;
                return cp;
            }
        }

        /// <summary>
        /// ログイン画面の表示項目にリソースストリングを設定します。
        /// </summary>
        public void initForm()
        {
            // The title joins the resource title with the client version taken from the shared
            // utility class.
            Text = YsaRes.W_TITLE + " version " + YsadUtil.sadVertion;

            // The version shown in the status bar is read from the file version of the running
            // assembly. It is not the same value as the client version in the title.
            var versionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location);
            var sb = new StringBuilder();
            // If the service root URL does not contain the live host text, the status text starts
            // with " [ Verify Server] ". Otherwise it is only "Service version x".
            if (!YsaProperty.V_URL_SERVICE_ROOT.Contains("live-service.example"))
            {
                // 検証用サーバー使用を明記
                sb.Append(" [");
                sb.Append(" Verify Server");
                sb.Append("] ");
            }
            sb.Append("Service version ");
            sb.Append(versionInfo.FileVersion);
            this.statusStrip1.Items.Add(sb.ToString());

            this.lbSerial.Text = YsaRes.W_SERIAL_NO;
            this.lbUserId.Text = YsaRes.W_USER;
            this.lbPwd.Text = YsaRes.W_PASSWD;
            this.btnStart.Text = YsaRes.W_START;
            this.btnCancel.Text = YsaRes.W_CANCEL;

            // The serial number is shown as read-only text. The update and error calls in login
            // send the same value.
            this.serialLabel.Text = YsadUtil.serialNo;

        }

        /// <summary>
        /// ログインの処理を行います。
        /// </summary>
        private void login()
        {
            logger.Debug("LoginForm2.login");

            String id = userBox.Text;
            String pwd = passwordBox.Text;

            YsaUpdateService service = null;

            // カーソル処理
            Cursor prevCursor = Cursor.Current;
            // A wait cursor is shown while the network calls block. The finally block restores the
            // previous cursor on every return path.
            Cursor.Current = Cursors.WaitCursor;

            try
            {
                // ネットワークに接続できない場合はエラーを表示して終了
                if (!YsaApplication.getServiceConnection().IsNetworkAvailable())
                {
                    MessageBox.Show(YsaRes.M_NETWORK_IS_DISABLED, YsaRes.W_DIRECT , MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                String result = "";
                // ログイン
                YsaLoginStatus loginResult = YsaApplication.getServiceConnection().login(userBox.Text, passwordBox.Text);

                // Only LOGIN_OK continues past this switch; the three error cases each show a
                // dialog and return with the form still visible.
                switch (loginResult)
                {
                    case YsaLoginStatus.LOGIN_OK:
                        //login success
                        YsaApplication.cache.login(id, pwd);
                        //メッセージウォッチャスレッド開始
                        YsaApplication.startMessageWatcher();
                        this.Hide();
                        setting.LastUserId = id;
                        // If saving the user id fails, the error is only logged. Login still goes
                        // on, and the next start simply shows the old id.
                        try
                        {
                            setting.Save();
                        }
                        catch (Exception)
                        {
                            logger.Info("setting save error ! can not save userID");
                        }
          
                        break;

                    case YsaLoginStatus.CAN_NOT_USE_SERIAL:
                        //server return target client not authorized
                        result = YsaRes.M_LOGIN_not_authorized_to_use;
                        MessageBox.Show(result, YsaRes.W_DIRECT, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;

                    case YsaLoginStatus.LOGIN_FAILD:
                        //authorized error
                        result = YsaRes.M_LOGIN_FAILD_1 + "\n\n" + YsaRes.M_LOGIN_FAILD_2 + "\n  " + YsaRes.M_LOGIN_FAILD_3;
                        MessageBox.Show(result, YsaRes.W_DIRECT, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;

                    case YsaLoginStatus.SERVER_NOT_RESPONSE:
                        //server no reponse error
                        result = YsaRes.M_SERVER_NO_RESPONSE;
                        MessageBox.Show(result, YsaRes.W_DIRECT, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                }

                // アップデート処理
                service = new YsaUpdateService();
                // When this start follows an update restart, the server is told the restart
                // succeeded before the next update check.
                if (YsaApplication.isUpdateStart())
                {
                    //再起動後の処理をサーバーへ通知
                    logger.Debug("YsaApplication.isUpdateStart() : true");
                    service.sendUpdateCompleted(userBox.Text, passwordBox.Text, YsadUtil.serialNo, "RESTART OK");
                }
                else
                {
                    logger.Debug("YsaApplication.isUpdateStart()  : false");
                }
                // The same credentials and serial number are sent again, so an update check is
                // made after every successful login.
                var updateCheckResult = service.doUpdateCheck(userBox.Text, passwordBox.Text, YsadUtil.serialNo);
                switch (updateCheckResult)
                {
                    // 再起動処理
                    case YsaUpdateServiceResult.SHUTDOWN:
                        //close login form
                        loginFormClose();
                        return;

                    // アップデート実施
                    case YsaUpdateServiceResult.UPDATE:
                        // If an update is requested again just after an update restart, the server
                        // is told about the repeat before the new update starts.
                        this.Hide();
                        if (YsaApplication.isUpdateStart())
                        {
                            // エラーメッセージ送信(送り先として最新情報は解決済みであることを知らせるため）
                            service.sendErrorMessage(userBox.Text, passwordBox.Text, YsadUtil.serialNo, "Loop Update Service!");
                        }
                        using (var progressForm = new ProgressForm(userBox.Text, passwordBox.Text, YsadUtil.serialNo))
                        {
                            // Any result other than OK from the progress dialog restarts the
                            // client and closes this form. With OK, the form is shown again and
                            // login goes on.
                            if (progressForm.ShowDialog() != DialogResult.OK)
                            {
                                YsaApplication.restartYsaClient();

                                loginFormClose();
                                return;
                            }
                        }
                        Show();

                        break;

                    // アップデートしない
                    case YsaUpdateServiceResult.CONTINUE:
                        break;
                }

                //小箱データが見つからない場合は、エラーで直起動できない。ダイアログを出して、ログイン画面にもどるように

                if (!File.Exists(YsaProperty.V_SC_CFG_FILE_INFO_LICENCE))
                {
                    // Without the licence file the main program cannot start. The form is shown
                    // again so the user can retry.
                    MessageBox.Show (YsaRes.M_LICENCE_FILE_NOT_EXIST);
                    Show();
                }
                else
                {
                    // 通常起動
                    YsadUtil.runDirect(this);
                    // After runDirect has been handed this form, the form and its tray icon are
                    // hidden but the form is not closed.
                    this.Hide();
                    this.notifyIcon1.Visible = false;
                    return;
                }
            }
            catch (Exception exception)
            {
                // An exception can be thrown before the update service is created, for example
                // during login. In that case a new service is made just to report it.
                if (service == null)
                {
                    service = new YsaUpdateService();
                }
                service.sendErrorMessage(userBox.Text, passwordBox.Text, YsadUtil.serialNo, exception.StackTrace);
                Show();
                MessageBox.Show(exception.StackTrace);
            }
            finally
            {
                //カーソルを元の針に戻す
                Cursor.Current = prevCursor;
            }
        }

        /// <summary>
        /// ログインフォームをクローズします。
        /// </summary>
        private void loginFormClose()
        {
            this.Close();
        }

        #region イベント関連メソッド
        /// <summary>
        /// ログイン画面のイベントリスナです。
        /// </summary>
        /// <param name="sender">(未使用)</param>
        /// <param name="e">イベント情報</param>
        private void LoginForm2_KeyDown(object sender, KeyEventArgs e)
        {
            // Only Enter is handled here; every other key goes on to the control as usual.
            if (e.KeyCode == Keys.Return)
            {
                // Only Shift alone moves focus backward. Enter with other modifiers, such as
                // Ctrl+Shift, still moves forward.
                bool forward = (e.Modifiers != Keys.Shift);

                // Focus moves to the next tab stop, nested controls included, and wraps around at
                // the end. So Enter in the password box goes on to the Start button without
                // clicking it.
                this.SelectNextControl(this.ActiveControl, forward, true, true, true);

                // The Enter key is consumed here, so it only moves focus.
                e.Handled = true;
            }

        }
        #endregion

        private void btnStart_Click(object sender, EventArgs e)
        {
            login();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            loginFormClose();
        }

        private void LoginForm2_Load(object sender, EventArgs e)
        {

        }

    }

}
