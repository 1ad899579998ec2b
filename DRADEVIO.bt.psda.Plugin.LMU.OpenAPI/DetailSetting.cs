namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /// <summary>デバイス詳細設定情報</summary>
    struct DetailSetting
    {
        /// <summary>画面下部の通知領域</summary>
        public bool bEnableNotify;

        /// <summary>通知先IPアドレス</summary>
        public string strNotifyAddress;

        /// <summary>通知先ポート番号</summary>
        public int nNotifyPortNo;

        /// <summary>SSL使用/非使用</summary>
        public bool bNotifyUseSsl;

        /// <summary>画面下部の通知領域(タイムアウト時間[1-30]秒) サブタグ名称</summary>
        public int nNotifyTimeOut;
    }
}
