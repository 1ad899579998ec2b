using DRADEVIO.OpenAPISDK.BaseLayer.DataModels;

namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /// <summary>アプリリスト情報</summary>
    struct AppList
    {
        /// <summary>アプリケーション名</summary>
        public string strAppName;

        /// <summary>アプリケーション番号</summary>
        public int nAppNo;

        /// <summary>アプリケーションバージョン情報</summary>
        public FunctionVersion objFuncVersion;
    }
}
