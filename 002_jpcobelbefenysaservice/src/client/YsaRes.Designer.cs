namespace jp.co.belbefen.ysa.service.client {
    /// <summary>
    ///   ローカライズされた文字列などを検索するための、厳密に型指定されたリソース クラスです。
    /// </summary>
    // このクラスは StronglyTypedResourceBuilder クラスが ResGen
    // または Visual Studio のようなツールを使用して自動生成されました。
    // メンバーを追加または削除するには、.ResX ファイルを編集して、/str オプションと共に
    // ResGen を実行し直すか、または VS プロジェクトをビルドし直します。
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class YsaRes {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal YsaRes() {
        }
        
        /// <summary>
        ///   このクラスで使用されているキャッシュされた ResourceManager インスタンスを返します。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("jp.co.belbefen.ysa.service.client.YsaRes", typeof(YsaRes).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   厳密に型指定されたこのリソース クラスを使用して、すべての検索リソースに対し、
        ///   現在のスレッドの CurrentUICulture プロパティをオーバーライドします。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   タイムアウトしました。一度、ログイン画面に戻ります。
        /// </summary>
        internal static string I_TIME_OUT {
            get {
                return ResourceManager.GetString("I_TIME_OUT", resourceCulture);
            }
        }
        
        /// <summary>
        ///   YSASS-Dを起動します。
        /// </summary>
        internal static string M_Confirmation {
            get {
                return ResourceManager.GetString("M_Confirmation", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ライセンス情報が存在しません。先に設定を行ってください。
        /// </summary>
        internal static string M_LICENCE_FILE_NOT_EXIST {
            get {
                return ResourceManager.GetString("M_LICENCE_FILE_NOT_EXIST", resourceCulture);
            }
        }
        
        /// <summary>
        ///   &apos;で終了してください。&apos;
        /// </summary>
        internal static string M_LOGIN_FAILD_1 {
            get {
                return ResourceManager.GetString("M_LOGIN_FAILD_1", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ユーザID、パスワードが正しくありません。再入力してください。
        /// </summary>
        internal static string M_LOGIN_FAILD_2 {
            get {
                return ResourceManager.GetString("M_LOGIN_FAILD_2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   'ログインに失敗しました。
        /// </summary>
        internal static string M_LOGIN_FAILD_3 {
            get {
                return ResourceManager.GetString("M_LOGIN_FAILD_3", resourceCulture);
            }
        }
        
        /// <summary>
        ///  ご利用には許可が必要です。ご利用の場合は、購入手続きを完了し、製品の
        ///ドキュメントダウンロードサイトで
        ///ログインID、パスワードの発行を受けてください。有効期間が切れた場合も同様です。
        /// </summary>
        internal static string M_LOGIN_not_authorized_to_use {
            get {
                return ResourceManager.GetString("M_LOGIN_not_authorized_to_use", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ネットワーク環境が無効です。接続してください。
        /// </summary>
        internal static string M_NETWORK_IS_DISABLED {
            get {
                return ResourceManager.GetString("M_NETWORK_IS_DISABLED", resourceCulture);
            }
        }
        
        /// <summary>
        ///   サーバでエラーが発生しました。再度実施しても復旧しない場合は、、お手数ですが、一度YSASSのデスクトップアイコンを削除して、UPDATEXXXX.exeをクリックしてください。
        /// </summary>
        internal static string M_SERVER_NO_RESPONSE {
            get {
                return ResourceManager.GetString("M_SERVER_NO_RESPONSE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   新しいバージョンがあります。ダウンロードしますか。
        /// </summary>
        internal static string M_UP_CAN_UPDATE {
            get {
                return ResourceManager.GetString("M_UP_CAN_UPDATE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ダウンロード先のファイルがない可能性がある為、ダウンロードを中止しました。
        /// </summary>
        internal static string M_UP_MODULE_FILE_NOT_EXISTS {
            get {
                return ResourceManager.GetString("M_UP_MODULE_FILE_NOT_EXISTS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   新しいバージョンが必要です。
        /// </summary>
        internal static string M_UP_MUST_UPDATE {
            get {
                return ResourceManager.GetString("M_UP_MUST_UPDATE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ファイルのダウンロードに失敗しました。
        /// </summary>
        internal static string M_UP_UPDATE_FAILD {
            get {
                return ResourceManager.GetString("M_UP_UPDATE_FAILD", resourceCulture);
            }
        }
        
        /// <summary>
        ///   キャンセル
        /// </summary>
        internal static string W_CANCEL {
            get {
                return ResourceManager.GetString("W_CANCEL", resourceCulture);
            }
        }
        
        /// <summary>
        ///   オフライン
        /// </summary>
        internal static string W_DIRECT {
            get {
                return ResourceManager.GetString("W_DIRECT", resourceCulture);
            }
        }
        
        /// <summary>
        ///   パスワード
        /// </summary>
        internal static string W_PASSWD {
            get {
                return ResourceManager.GetString("W_PASSWD", resourceCulture);
            }
        }
        
        /// <summary>
        ///   SERIAL NO.
        /// </summary>
        internal static string W_SERIAL_NO {
            get {
                return ResourceManager.GetString("W_SERIAL_NO", resourceCulture);
            }
        }
        
        /// <summary>
        ///   OK!
        /// </summary>
        internal static string W_START {
            get {
                return ResourceManager.GetString("W_START", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ログイン
        /// </summary>
        internal static string W_TITLE {
            get {
                return ResourceManager.GetString("W_TITLE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ユーザー名
        /// </summary>
        internal static string W_USER {
            get {
                return ResourceManager.GetString("W_USER", resourceCulture);
            }
        }
    }
}
