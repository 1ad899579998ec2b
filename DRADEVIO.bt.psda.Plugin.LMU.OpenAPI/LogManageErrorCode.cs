/*
 * Defines numbered result codes for log management as a uint enum. Zero is success, and 26 is also
 * a success but with an SSL certificate validation error. The values in between name failures in
 * setup, networking, authentication, application registration and job log file handling. A final
 * group adds alternate names that reuse existing values instead of adding new codes.
 */
namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /// <summary>
    /// ログ管理共通エラーコード
    /// </summary>
    public enum LogManageErrorCode : uint
    {
        #region LogManage

        /// <summary>成功</summary>
        Success = 0,

        /// <summary>初期化に失敗した</summary>
        InitializeFailure = 1,

        /// <summary>Function versionが規定の範囲外である</summary>
        FunctionVersionError = 2,

        /// <summary>ResponseのDevicePropertySet属性がない</summary>
        DeviceDescriptionError = 3,

        /// <summary>ネットワークタイム アウトが発生しました。</summary>
        TimeOut = 4,

        /// <summary>機器との接続に失敗しました。機器の電源を確認して下さい。</summary>
        ConnectFailure = 5,

        /// <summary>通信中にエラーが発生しました。</summary>
        CommunicationFailure = 6,

        /// <summary>不正な引数だった</summary>
        IllegalParam = 7,

        /// <summary>XMLフォーマットが不正</summary>
        InvalidXmlFormat = 8,

        /// <summary>認証失敗（LOGIN FAULT（Password Mismatch））</summary>
        OpenAPIAuthFailure = 9,

        /// <summary>認証失敗（LOGIN FAULT（Not Permitted Request））</summary>
        AdminAuthFailure = 10,

        /// <summary>Solution Key エラー</summary>
        SolutionKeyError = 11,

        /// <summary>アプリがブラックリスト</summary>
        RegisteredInBlackList = 12,

        /// <summary>ジョブ管理アプリが存在しない</summary>
        NoJobAppExist = 13,

        /// <summary>Job Managerが既に登録されている</summary>
        AnotherJobAppExist = 14,

        /// <summary>ハードディスクが割り当てられていない</summary>
        HddNotInstalled = 15,

        /// <summary>パスが不正</summary>
        InvalidPath = 16,

        /// <summary>ログファイルが無い</summary>
        NoLogRecord = 17,

        /// <summary>ログファイルを作成できない</summary>
        CreateLogFileFailure = 18,

        /// <summary>ログ取得がキャンセルされた</summary>
        GetLogFileCanceled = 19,

        /// <summary>ログファイルのダウンロードに失敗した</summary>
        DownloadLogFileFailure = 20,

        /// <summary>ログファイルのダウンロード先指定に失敗した</summary>
        DownloadAddressNotDecided = 21,

        /// <summary>ログファイルのダウンロード先に接続できない</summary>
        FailedConnectToWebDAVServer = 22,

        /// <summary>APIが実行できないタイミングで呼ばれた</summary>
        RequestTimingError = 23,

        /// <summary>REQUESTリクエストに失敗した</summary>
        RequestFailure = 24,

        /// <summary>ログファイル作成中</summary>
        JobLogCreating = 25,

        /// <summary>成功（SSL証明書の検証エラーあり）</summary>
        SuccessSSLValidationErr = 26,
        #endregion

        #region 別名
        /// <summary>
        /// Each alias takes the value of the member it names, so InvalidFuncVer is 2 and compares
        /// equal to FunctionVersionError. With two names on one value, Enum.ToString may print
        /// either name, so logs and switch statements should not depend on which one appears.
        /// </summary>
        InvalidFuncVer = FunctionVersionError,
        LoginNameErr = OpenAPIAuthFailure,
        LoginMethodNotCorrect = AdminAuthFailure,
        /// <summary>
        /// PortNotListening is 5, the same as ConnectFailure, so a check for either name matches
        /// both.
        /// </summary>
        PortNotListening = ConnectFailure,
        InvalidSolutionKey = SolutionKeyError,
        ExistBlackList = RegisteredInBlackList,
        #endregion
    }
}
