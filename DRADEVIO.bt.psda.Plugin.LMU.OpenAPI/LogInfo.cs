namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /// <summary>ログ情報</summary>
    struct LogInfo
    {
        /// <summary>状態</summary>
        public int nState;

        /// <summary>進捗率</summary>
        public int nProgressRate;

        /// <summary>IPv4地</summary>
        public string strV4Address;

        /// <summary>IPv6アドレス（グローバル）</summary>
        public string strV6GlobalAddress;

        /// <summary>IPv6アドレス（リンクローカル）</summary>
        public string strV6LocalAddress;

        /// <summary>ログを上書きするか</summary>
        public int nOverWrite;

        /// <summary>ログファイルの状態</summary>
        public int nFileState;
    }
}
