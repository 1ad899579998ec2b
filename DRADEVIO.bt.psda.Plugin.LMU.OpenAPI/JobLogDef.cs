namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /// <summary>AppReqExtConfirm で確認する項目（Item）</summary>
    enum RequestStep
    {
        /// <summary>ログファイルの取得</summary>
        GetLog = 2,
    }

    /// <summary>AppReqExtConfirm が返すジョブログ状態（JobLogStatus/State）</summary>
    enum LogState
    {
        /// <summary>作成中</summary>
        Creating = 1,

        /// <summary>作成済み</summary>
        Created = 2,

        /// <summary>作成キャンセル</summary>
        CreateCanceled = 3,

        /// <summary>ファイルが存在しない</summary>
        FileNotExist = 4,
    }
}
