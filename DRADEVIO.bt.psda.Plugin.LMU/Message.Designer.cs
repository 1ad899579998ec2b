namespace DRADEVIO.bt.psda.Plugin.LMU {
    /// <summary>
    ///   ローカライズされた文字列などを検索するための、厳密に型指定されたリソース クラスです。
    /// </summary>
    // このクラスは StronglyTypedResourceBuilder クラスが ResGen
    // または Visual Studio のようなツールを使用して自動生成されました。
    // メンバーを追加または削除するには、.ResX ファイルを編集して、/str オプションと共に
    // ResGen を実行し直すか、または VS プロジェクトをビルドし直します。
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Message {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Message() {
        }
        
        /// <summary>
        ///   このクラスで使用されているキャッシュされた ResourceManager インスタンスを返します。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("DRADEVIO.bt.psda.Plugin.LMU.Message", typeof(Message).Assembly);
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
        ///   {LMU} のローカライズされた文字列を検索します。
        /// </summary>
        internal static string AppName {
            get {
                return ResourceManager.GetString("AppName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   LMU プラグイン のローカライズされた文字列を検索します。
        /// </summary>
        internal static string AppNameFull {
            get {
                return ResourceManager.GetString("AppNameFull", resourceCulture);
            }
        }
        
        /// <summary>
        ///   指定したフォルダにアクセスする権限がありません。
        ///フォルダ: {0}\r\n
        ///詳細: {1} のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Common_Folder_AccessDeny {
            get {
                return ResourceManager.GetString("Common_Folder_AccessDeny", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ヘルプファイルの参照に失敗しました。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Common_Helpfile_NotFound {
            get {
                return ResourceManager.GetString("Common_Helpfile_NotFound", resourceCulture);
            }
        }
        
        /// <summary>
        ///   指定した機器は機器側に記録されているジョブログが存在します。このまま削除すると機器側にジョブログが残ります。削除しますか? のローカライズされた文字列を検索します。
        /// </summary>
        internal static string DeleteHook_ConfirmDelete {
            get {
                return ResourceManager.GetString("DeleteHook_ConfirmDelete", resourceCulture);
            }
        }
        
        /// <summary>
        ///   VBI/CBIファイルの削除に失敗しました。 再度マニュアル削除を実施して下さい。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string DeleteHook_Failed_Delete {
            get {
                return ResourceManager.GetString("DeleteHook_Failed_Delete", resourceCulture);
            }
        }
        
        /// <summary>
        ///   プロセスの生成に失敗しました。
        /// </summary>
        internal static string ExecuteErr_CreateProcess {
            get {
                return ResourceManager.GetString("ExecuteErr_CreateProcess", resourceCulture);
            }
        }

        internal static string ExecuteErr_CreateProcess_NoAdmin {
            get {
                return ResourceManager.GetString("ExecuteErr_CreateProcess_NoAdmin", resourceCulture);
            }
        }
        
        /// <summary>
        ///   処理対象が存在しません。
        /// </summary>
        internal static string ExecuteErr_LMUExport_NoTarget {
            get {
                return ResourceManager.GetString("ExecuteErr_LMUExport_NoTarget", resourceCulture);
            }
        }
        
        /// <summary>
        ///   処理が進行中です。
        ///。ログ受信処理を中止しますか?
        /// </summary>
        internal static string ExecuteErr_LMUExport_Recving {
            get {
                return ResourceManager.GetString("ExecuteErr_LMUExport_Recving", resourceCulture);
            }
        }
        
        /// <summary>
        ///   継続受信が進行中です。
        ///終了指示ボタンクリック後、LMU ログビューアを再起動してください。
        /// </summary>
        internal static string ExecuteErr_LMUExport_Viewer {
            get {
                return ResourceManager.GetString("ExecuteErr_LMUExport_Viewer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   処理が進行中です。
        ///。定期受信設定の処理を中止しますか?
        /// </summary>
        internal static string ExecuteErr_LMUPRecv_Exporting {
            get {
                return ResourceManager.GetString("ExecuteErr_LMUPRecv_Exporting", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ログの受信が開始されていないため処理を完了できません。
        ///機器設定の処理を中止しますか?
        /// </summary>
        internal static string ExecuteErr_LMUPRecv_Recving {
            get {
                return ResourceManager.GetString("ExecuteErr_LMUPRecv_Recving", resourceCulture);
            }
        }
        
        /// <summary>
        ///   MFPリモートユーティリティが開いています。定期受信設定の前に終了させて下さい。
        /// </summary>
        internal static string ExecuteErr_LMUPRecv_Viewer {
            get {
                return ResourceManager.GetString("ExecuteErr_LMUPRecv_Viewer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   処理が進行中です。
        ///。ログ受信処理を中止しますか?
        /// </summary>
        internal static string ExecuteErr_LMURecv_Exporting {
            get {
                return ResourceManager.GetString("ExecuteErr_LMURecv_Exporting", resourceCulture);
            }
        }
        
        /// <summary>
        ///   VBI/CBIファイルが作成できませんでした。
        ///詳細はログファイル{0}を参照して下さい。
        /// </summary>
        internal static string ExecuteErr_LMURecv_Recv {
            get {
                return ResourceManager.GetString("ExecuteErr_LMURecv_Recv", resourceCulture);
            }
        }
        
        /// <summary>
        ///   処理が進行中です。
        ///。機器設定の処理を中止しますか?
        /// </summary>
        internal static string ExecuteErr_LMURecv_Recving {
            get {
                return ResourceManager.GetString("ExecuteErr_LMURecv_Recving", resourceCulture);
            }
        }
        
        /// <summary>
        ///   MFPリモートユーティリティが開いています。機器設定の前に終了させて下さい。
        /// </summary>
        internal static string ExecuteErr_LMURecv_Viewer {
            get {
                return ResourceManager.GetString("ExecuteErr_LMURecv_Viewer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   MFPリモートユーティリティがビジー状態です。少し時間を置いて再度実施して下さい。
        /// </summary>
        internal static string ExecuteErr_LMUViewer_Busy {
            get {
                return ResourceManager.GetString("ExecuteErr_LMUViewer_Busy", resourceCulture);
            }
        }
        
        /// <summary>
        ///   LMU エクスポート が動作中です。
        ///終了指示ボタンクリック後、LMU ログビューアを再起動してください。
        /// </summary>
        internal static string ExecuteErr_LMUViewer_Exporting {
            get {
                return ResourceManager.GetString("ExecuteErr_LMUViewer_Exporting", resourceCulture);
            }
        }
        
        /// <summary>
        ///   LMU 定期受信 が動作中です。
        ///終了指示ボタンクリック後、LMU ログビューアを再起動してください。
        /// </summary>
        internal static string ExecuteErr_LMUViewer_Recving {
            get {
                return ResourceManager.GetString("ExecuteErr_LMUViewer_Recving", resourceCulture);
            }
        }
        
        /// <summary>
        ///   MFPリモートユーティリティがジョブログ移行に使用されています。実行中の場合や、以前の実行が失敗した場合などは、ログビューアを終了させて下さい。
        /// </summary>
        internal static string ExecuteErr_LMUViewer_Viewer {
            get {
                return ResourceManager.GetString("ExecuteErr_LMUViewer_Viewer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   LMUのプロセスが起動中です。完了までお待ち下さい。
        /// </summary>
        internal static string ExecuteErr_ProcessBusy {
            get {
                return ResourceManager.GetString("ExecuteErr_ProcessBusy", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ジョブログデータが保存されているデバイスはありません。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string ImportHook_No_Item {
            get {
                return ResourceManager.GetString("ImportHook_No_Item", resourceCulture);
            }
        }
        
        /// <summary>
        ///   機器情報設定 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_AutoExport_FolderSelect {
            get {
                return ResourceManager.GetString("Option_AutoExport_FolderSelect", resourceCulture);
            }
        }
        
        /// <summary>
        ///   自動エクスポート処理 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_Group_AutoExport {
            get {
                return ResourceManager.GetString("Option_Group_AutoExport", resourceCulture);
            }
        }
        
        /// <summary>
        ///   定期受信設定 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_Group_PeriodicalRecv {
            get {
                return ResourceManager.GetString("Option_Group_PeriodicalRecv", resourceCulture);
            }
        }
        
        /// <summary>
        ///   継続受信 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_Group_RecvLog {
            get {
                return ResourceManager.GetString("Option_Group_RecvLog", resourceCulture);
            }
        }
        
        /// <summary>
        ///   LMU処理 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_LMU_Executing {
            get {
                return ResourceManager.GetString("Option_LMU_Executing", resourceCulture);
            }
        }
        
        /// <summary>
        ///   120秒 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_PeriodicalRecv_Timeout_120 {
            get {
                return ResourceManager.GetString("Option_PeriodicalRecv_Timeout_120", resourceCulture);
            }
        }
        
        /// <summary>
        ///   30秒 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_PeriodicalRecv_Timeout_30 {
            get {
                return ResourceManager.GetString("Option_PeriodicalRecv_Timeout_30", resourceCulture);
            }
        }
        
        /// <summary>
        ///   45秒 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_PeriodicalRecv_Timeout_45 {
            get {
                return ResourceManager.GetString("Option_PeriodicalRecv_Timeout_45", resourceCulture);
            }
        }
        
        /// <summary>
        ///   60秒 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_PeriodicalRecv_Timeout_60 {
            get {
                return ResourceManager.GetString("Option_PeriodicalRecv_Timeout_60", resourceCulture);
            }
        }
        
        /// <summary>
        ///   90秒 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_PeriodicalRecv_Timeout_90 {
            get {
                return ResourceManager.GetString("Option_PeriodicalRecv_Timeout_90", resourceCulture);
            }
        }
        
        /// <summary>
        ///   機器情報設定 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_RecvLog_FolderSelect {
            get {
                return ResourceManager.GetString("Option_RecvLog_FolderSelect", resourceCulture);
            }
        }
        
        /// <summary>
        ///   機器情報設定 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_RecvLog_LogExist {
            get {
                return ResourceManager.GetString("Option_RecvLog_LogExist", resourceCulture);
            }
        }
        
        /// <summary>
        ///   機器情報設定 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_RecvLog_Not_FixedDrive {
            get {
                return ResourceManager.GetString("Option_RecvLog_Not_FixedDrive", resourceCulture);
            }
        }
        
        /// <summary>
        ///   機器情報設定 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Option_RecvLog_Not_NTFSDrive {
            get {
                return ResourceManager.GetString("Option_RecvLog_Not_NTFSDrive", resourceCulture);
            }
        }
        
        /// <summary>
        ///   LMUHelp.chm のローカライズされた文字列を検索します。
        /// </summary>
        internal static string Path_HtmlHelp {
            get {
                return ResourceManager.GetString("Path_HtmlHelp", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ジョブログ自動保存設定状態が取得できませんでした。時間をおいて再度実施して下さい。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string RegistPanel_FailedGetHDDFull {
            get {
                return ResourceManager.GetString("RegistPanel_FailedGetHDDFull", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ジョブログの自動保存設定ができませんでした。SSD機の場合はHDDフル状態を許可くして設定を行ってください。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string RegistPanel_FailedSetHDDFull {
            get {
                return ResourceManager.GetString("RegistPanel_FailedSetHDDFull", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ジョブログの自動保存機能に失敗しました。\nログラベルを付加するには、HDDが搭載されている必要がを有します。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string RegistPanel_FailedSetHDDFull_NoHDD {
            get {
                return ResourceManager.GetString("RegistPanel_FailedSetHDDFull_NoHDD", resourceCulture);
            }
        }
        
        /// <summary>
        ///   MFPが未対応です。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string RegistPanel_InvalidLogVersion {
            get {
                return ResourceManager.GetString("RegistPanel_InvalidLogVersion", resourceCulture);
            }
        }
        
        /// <summary>
        ///   パスワードが不正です。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_AdminPass_IncorrectPass {
            get {
                return ResourceManager.GetString("V12_AdminPass_IncorrectPass", resourceCulture);
            }
        }
        
        /// <summary>
        ///   パスワードが一致しません。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_AdminPass_NotSame {
            get {
                return ResourceManager.GetString("V12_AdminPass_NotSame", resourceCulture);
            }
        }
        
        /// <summary>
        ///   指定された期間では、印刷ログが取得できませんでした。
        ///ジョブログ一覧画面の使用者名で違う表記のものがあります。
        ///ジョブログ一覧画面から1件ずつジョブログデータ保存パスにファイルの保存を行って下さい。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_ExecuteErr_LMURecv_NoTarget {
            get {
                return ResourceManager.GetString("V12_ExecuteErr_LMURecv_NoTarget", resourceCulture);
            }
        }
        
        /// <summary>
        ///   パスワードが一致しません。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_NotSame {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_NotSame", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ユーザー名とパスワードが間違っています。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_OwnGen_IncorrectNameOrPass {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_OwnGen_IncorrectNameOrPass", resourceCulture);
            }
        }
        
        /// <summary>
        ///   これらの情報はジョブログ取得のためにMFP本体にアクセスする際に必要となります。
        ///SSD機の場合、本体設定にてHDDフル状態の許可を行う必要があります。
        ///ジョブログ自動保存方法は一時保存に変更となります。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_OwnGen_Inst {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_OwnGen_Inst", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ログイン名 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_OwnGen_LoginName {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_OwnGen_LoginName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ログイン名を入力して下さい。指定された管理者である必要があります。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_OwnGen_LoginName_ToolTip {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_OwnGen_LoginName_ToolTip", resourceCulture);
            }
        }
        
        /// <summary>
        ///   管理者パスワード のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_OwnGen_Pass {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_OwnGen_Pass", resourceCulture);
            }
        }
        
        /// <summary>
        ///   再入力 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_OwnGen_Pass_Check {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_OwnGen_Pass_Check", resourceCulture);
            }
        }
        
        /// <summary>
        ///   再度パスワードを入力して下さい。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_OwnGen_Pass_Check_ToolTip {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_OwnGen_Pass_Check_ToolTip", resourceCulture);
            }
        }
        
        /// <summary>
        ///   パスワードを入力して下さい。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_OwnGen_Pass_ToolTip {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_OwnGen_Pass_ToolTip", resourceCulture);
            }
        }
        
        /// <summary>
        ///   自動設定 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_OwnGen_Save {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_OwnGen_Save", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ジョブログ自動保存設定を行います。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_OwnGen_Save_ToolTip {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_OwnGen_Save_ToolTip", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ジョブログ自動保存に必要な認証情報を入力して下さい。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_OpenAPIAuth_OwnGen_Title {
            get {
                return ResourceManager.GetString("V12_OpenAPIAuth_OwnGen_Title", resourceCulture);
            }
        }
        
        /// <summary>
        ///   機器情報設定 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_Option_JobLog_FolderSelect {
            get {
                return ResourceManager.GetString("V12_Option_JobLog_FolderSelect", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ジョブログ自動保存設定状態が取得できませんでした。時間をおいて再度実施して下さい。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_RegistPanel_FailedGetSetting {
            get {
                return ResourceManager.GetString("V12_RegistPanel_FailedGetSetting", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ジョブログログラベルの付加に失敗しました。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_RegistPanel_FailedSetLogRecv {
            get {
                return ResourceManager.GetString("V12_RegistPanel_FailedSetLogRecv", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ジョブログの自動保存設定ができませんでした。SSD機の場合はHDDフル状態を許可くして設定を行ってください。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_RegistPanel_FailedSetting {
            get {
                return ResourceManager.GetString("V12_RegistPanel_FailedSetting", resourceCulture);
            }
        }
        
        /// <summary>
        ///   MFPが未対応です。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V12_RegistPanel_Invalid_JobLogVersion {
            get {
                return ResourceManager.GetString("V12_RegistPanel_Invalid_JobLogVersion", resourceCulture);
            }
        }
        
        /// <summary>
        ///   MFP設定情報取得に失敗しました。
        ///自動保存設定の可能なMFPを接続して下さい。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V122_RegistPanel_InvalidMfp {
            get {
                return ResourceManager.GetString("V122_RegistPanel_InvalidMfp", resourceCulture);
            }
        }
        
        /// <summary>
        ///   ジョブログが出力中のため、付加設定を保留しました。 のローカライズされた文字列を検索します。
        /// </summary>
        internal static string V122_RegistPanel_JobLogCreating {
            get {
                return ResourceManager.GetString("V122_RegistPanel_JobLogCreating", resourceCulture);
            }
        }
    }
}
