namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /// <summary>デバイス情報</summary>
    struct DeviceInfoAll
    {
        /// <summary>デバイス情報</summary>
        public DeviceInformation DevInfo;

        /// <summary>OpenAPI情報</summary>
        public OpenAPIInformation OpenAPIInfo;

        /// <summary>ネットワーク情報</summary>
        public NetworkInformation NetInfo;

        /// <summary>Hard disk情報</summary>
        public HDDInformation HddInfo;

        /// <summary>JobLog情報</summary>
        public JobLogInformation JobLogInfo;

        /// <summary>デバイス情報</summary>
        public struct DeviceInformation
        {
            /// <summary>製品名称</summary>
            public string strProductName;

            /// <summary>製品ID</summary>
            public string strProductID;

            /// <summary>デバイスID</summary>
            public string strDeviceID;

            /// <summary>製品シリアル番号</summary>
            public string strSerialNo;
        }

        /// <summary>OpenAPI情報</summary>
        public struct OpenAPIInformation
        {
            /// <summary>Protocol Version</summary>
            public ProtocolVersion ProtocolVer;
        }

        /// <summary>ネットワーク情報</summary>
        public struct NetworkInformation
        {
            /// <summary>macアドレス</summary>
            public string strMacAddress;
        }

        /// <summary>Hard disk情報</summary>
        public struct HDDInformation
        {
            /// <summary>Hard diskに関する情報の有無</summary>
            public bool bInstalled;
        }

        /// <summary>JobLog情報</summary>
        public struct JobLogInformation
        {
            /// <summary>Fullジョブログのバージョン情報</summary>
            public LogVersion LogVer;
        }

        /// <summary>Fullジョブログのバージョン情報</summary>
        public struct LogVersion
        {
            /// <summary>Major</summary>
            public int nMajor;

            /// <summary>Minor</summary>
            public int nMinor;
        }

        /// <summary>Protocol Version</summary>
        public struct ProtocolVersion
        {
            /// <summary>Major</summary>
            public int nMajor;

            /// <summary>Minor</summary>
            public int nMinor;
        }
    }
}
