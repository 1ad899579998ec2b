namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /// <summary>処理指示コード</summary>
    enum OpenAPICode
    {
        #region LMU追加項目
        #region 接続確認
        /// <summary>政策アプリが登録されているか確認</summary>
        CONFIRM_APPEXIST = 1,

        /// <summary>MFPと接続できるか確認</summary>
        CONFIRM_CONNECT = 2,

        /// <summary>MFPにログインできるか確認</summary>
        CONFIRM_CANLOGIN = 3,

        /// <summary>MFPが機能を実行できる状態か確認</summary>
        CONFIRM_MFPONLINE = 4,

        /// <summary>ログファイルのダウンロードができるか確認</summary>
        CONFIRM_LOGFILESTATUS = 5,

        /// <summary>MFP動作中でないかの確認</summary>
        CONFIRM_CAPACITYSTAUS = 6,
        #endregion

        #region SolutionData.SolutionRegister
        //ソリューション管理:アプリケーション管理情報    
        /// <summary>自動</summary>
        REGTYPE_AUTO = 1,

        /// <summary>指定id有り、上書きするか</summary>
        REGTYPE_SELNO_OW = 2,

        /// <summary>指定id有り、上書きしないか</summary>
        REGTYPE_SELNO = 3,
        #endregion

        #region SolutionData.SolutionRegister.AppInfo
        /// <summary>//アプリケーションタイプ：Scan積算Type-D</summary>
        APPTYPE_SCAN_TYPE_D = 1,

        /// <summary>//アプリケーションタイプ：Scan積算Type-S</summary>
        APPTYPE_SCAN_TYPE_S = 2,

        /// <summary>//アプリケーションタイプ：パルプリ認証For Pull Print</summary>
        APPTYPE_PULL_PRINT = 3,

        /// <summary>//アプリケーションタイプ：ジョブ管理アプリ</summary>
        APPTYPE_JOBMANAGE = 4,

        /// <summary>//アプリケーションタイプ：認証アプリ++</summary>
        APPTYPE_AUTHENTIC = 5,

        /// <summary>//アプリケーションタイプ：デバイス設定アプリ++</summary>
        APPTYPE_SETUP = 6,

        /// <summary>//アプリケーションタイプ　指定Webブラウザ　認証機器設定</summary>
        APPTYPE_BROWS_AUTH = 7,

        /// <summary>//アプリケーションタイプ　指定Webブラウザ　積算設定</summary>
        APPTYPE_BROWS_SCAN = 8,

        /// <summary>//アプリケーションタイプ　指定Webブラウザ　印刷設定</summary>
        APPTYPE_BROWS_PULL = 9,

        /// <summary>//アプリケーションタイプ　指定Webブラウザ　スクリーンセーバー設定</summary>
        APPTYPE_BROWS_SCRSVR = 10,

        /// <summary>//アプリケーションタイプ　指定Webブラウザ　ランチャー設定</summary>
        APPTYPE_BROWS_LAUNCHER = 11,

        /// <summary>//アプリケーションタイプ　その他</summary>
        APPTYPE_OTHERA = 200,
        #endregion

        #region SolutionData.SolutionRegister.SettingInfo
        /// <summary>//デフォルト画面設定：ログアウトしたときに表示する画面</summary>
        SETTINGTYPE_LOGOUT = 1,

        /// <summary>//デフォルト画面設定：スクリーンセーバー表示までの時間</summary>
        SETTINGTYPE_SCRSVR = 2,

        /// <summary>//デフォルト画面設定：Default画面選択</summary>
        SETTINGTYPE_DEFPANEL = 3,

        /// <summary>//デフォルト画面設定：Webブラウザ表示時間中のデフォルト画面設定</summary>
        SETTINGTYPE_BROWS = 4,

        /// <summary>//詳細設定情報　ジョブログオーバーフローの動作選択</summary>
        SETTINGTYPE_JOBLOG = 5,

        /// <summary>//詳細設定情報　デフォルト操作方法</summary>
        SETTINGTYPE_FAX = 6,
        #endregion

        #region DeviceData.NormalLog
        /// <summary>ジョブログオーバーフローの動作</summary>
        FULLLOG_OP_OVERWRITE = 1,

        /// <summary>ジョブログオーバーフローの動作</summary>
        FULLLOG_OP_JOBFORBIDDEN = 2,

        #endregion
        #endregion
    }

    /// <summary>
    /// エラーコード
    /// </summary>
    enum OpenAPIErrorCode : uint
    {
        /// <summary>エラー無し</summary>
        NoError = 0,

        /// <summary>ネットワークタイム アウトが発生しました。</summary>
        TimeOut = 1,

        /// <summary>機器との接続に失敗しました。</summary>
        ConnectFailure = 2,

        /// <summary>通信中にエラーが発生しました</summary>
        CommunicationFailure = 3,

        /// <summary>不正なXML形式の応答を受認しました。</summary> 
        InvalidXmlFormat = 4,

        #region レスポンスリクエストエラー

        /// <summary>要求された処理が認識できなかった場合に発行します。</summary>
        GeneralUnknownRequest = 5,

        /// <summary>リクエストの中に、MFPが対応していないAttribute,Tagなどがあった場合に発行します。</summary>
        GeneralNotSupportedRequest = 6,

        /// <summary> 必須タグがリクエスト内に含まれていなかった場合に発行します。</summary>
        GeneralTagMissing = 7,

        /// <summary> リクエストのフォーマットが不正な場合に発行します。</summary>
        GeneralParserError = 8,

        /// <summary> リクエストにネームスペース宣言が付与されてなかった場合に発行します。</summary>
        GeneralNameSpaceMissing = 9,

        /// <summary>リクエストのネームスペース宣言エリアに記述されている。http://以下のproductID、productVersion部の読み込み合計文字数が200文字以上の場合に発行します。</summary>
        GeneralNameSpaceOver = 10,

        /// <summary>ネームスペース宣言のstring型の文字数が64文字以上の場合に発行します。</summary>
        GeneralNameSpaceStringOver = 11,

        /// <summary>リクエストのネームスペースが不正な場合に発行します。</summary>
        GeneralIllegalNameSpace = 12,

        /// <summary>リクエストのエンコードが不正な場合に発行される事があります。</summary>
        GeneralIllegalEncoding = 13,

        /// <summary> リクエストに解釈できないタグが含まれていた場合に発行します。</summary>
        GeneralIllegalTag = 14,

        /// <summary>リクエストの値が不正な場合に発行します。</summary>
        GeneralIllegalValue = 15,

        /// <summary>リクエストのネームスペースprefix の数が100 個以上の場合に発行します。</summary>
        GeneralPrefixStirngOver = 16,

        /// <summary>XML解析の時にエラーが発生した場合に発行します。</summary>
        GeneralXmlError = 17,

        /// <summary>プロシージャの実行立場（OpenAPI/管理者）が一致しない場合に発行します。</summary>
        OpenApiPasswordMismatch = 18,

        /// <summary>管理者権限が無いユーザが管理者権限が必要なリクエストを送信したが	OR OpenAPI権限が無いユーザがOpenAPI権限が必要なリクエストを送信した場合に発行します。</summary>
        OpenApiNotPermittedRequest = 19,

        #endregion
    }
}
