namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /// <summary>アプリ詳細設定情報</summary>
    struct AppDetails
    {
        /// <summary>アプリケーション登録情報</summary>
        public AppRegInfo objAppRegInfo;

        /// <summary>デバイス詳細設定情報</summary>
        public DetailSetting objDetailSetting;
    }
}
