namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /// <summary>デバイス設定情報</summary>
    struct DeviceSetting
    {
        /// <summary>ログ管理</summary>
        public bool bEnableLog;

        /// <summary>ログファイルwebDAV出力 </summary>
        public int nOperation;

        //YM-L用
        /// <summary>トータルジョブログ</summary>
        public bool bEnableTotalLog;

        /// <summary>アカウントログ</summary>
        public bool bEnableAccountLog;

        //iPrint用
        /// <summary>監査ログ</summary>
        public bool bEnableAuditLog;

    }
}
