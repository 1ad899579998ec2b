namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /// <summary>アプリケーション登録情報</summary>
    struct AppRegInfo
    {
        /// <summary>登録タイプ</summary>
        public int nRegType;

        /// <summary>アプリケーション名</summary>
        public string strAppName;

        /// <summary>アプリケーションID</summary>
        public string strAppId;

        /// <summary>アプリケーションNode</summary>
        public string strAppNode;

        /// <summary>アプリケーション番号</summary>
        public int nAppNo;
    }
}
