/*
 * Talks to a device's OpenAPI over HTTP and XML to discover its supported versions and
 * configuration, log in and out, register applications, change job-log settings and fetch job-log
 * files. Each public request method follows the same path: a Create...Data builder concatenates
 * the request XML, MessageIO sends it through AppRequest and handles transport failures and Fault
 * replies, IsValidResponse checks the reply's root name, and GetElementByTag and GetValueByTag
 * read single child elements. Address, port, SSL, credentials and the two function versions are
 * instance state that must be set before requests. Every exchange overwrites the shared error
 * fields read through ErrorCode, ResultErrorCode and ResultErrorDesc. DownloadLogFile fetches the
 * file separately with WebClient.
 */
using DRADEVIO.OpenAPISDK.BaseLayer.Discovery;
using DRADEVIO.OpenAPISDK.BaseLayer.AppRequest;
using System.Xml;
using System;
using System.ComponentModel;
using System.Threading;
using System.Collections.Generic;
using DRADEVIO.OpenAPISDK.Common.SdkException;
using System.Net;
using System.Net.Sockets;
using System.Net.Security;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.IO;
using DRADEVIO.OpenAPISDK.BaseLayer.DataModels;
using DRADEVIO.OpenAPISDK.Common.Logger;

namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /**
    * <summary>
    * OpenAPIクラス
    * </summary>
    */
    class OpenAPICom
    {
        /** 証明書保存ファイル名 */
        private const string CERTIFICATE_FILE = "syoumei.pem";
        private const string NONE_CERTIFICATE_FILE = "";

        /** HTTPヘッダ文字列 */
        private const string HTTP_HEADER = "http://";

        /** OpenAPIの機能情報を格納しているURL */
        private const string CAPABILITY_URL = "/" + "OpenAPI" + "/" + "DeviceDescription" + "/";

        /** ユーザーエージェント */
        private const string USER_AGENT_NAME = "LMU";

        /** XML */
        private const string HEADER = "<?xml version=\"1.0\" encoding=\"utf-8\"?>";

        /** メッセージ識別子 */
        private const string MSG_APPREQEXTLOGIN = "AppReqExtLogin";
        /// <summary>
        /// Request and response names come in pairs. The request name is passed to AppRequest and
        /// is also the root element of the request document, and the paired response name is the
        /// root element IsValidResponse requires in the reply. A reply rooted at Fault is handled
        /// inside MessageIO before any of these checks run.
        /// </summary>
        private const string MSG_APPRESEXTLOGIN = "AppResExtLogin";
        private const string MSG_APPREQEXTLOGOUT = "AppReqExtLogout";
        private const string MSG_APPRESEXTLOGOUT = "AppResExtLogout";
        private const string MSG_APPREQEXTSETAPP = "AppReqExtSetApplication";
        private const string MSG_APPRESEXTSETAPP = "AppResExtSetApplication";
        private const string MSG_APPREQEXTDELAPP = "AppReqExtDeleteApplication";
        private const string MSG_APPRESEXTDELAPP = "AppResExtDeleteApplication";
        private const string MSG_APPREQEXTGETAPPLIST = "AppReqExtGetApplicationList";
        private const string MSG_APPRESEXTGETAPPLIST = "AppResExtGetApplicationList";
        private const string MSG_APPREQEXTSETAPPDETAILS = "AppReqExtSetApplicationDetails";
        private const string MSG_APPRESEXTSETAPPDETAILS = "AppResExtSetApplicationDetails";
        private const string MSG_APPREQEXTGETAPPDETAILS = "AppReqExtGetApplicationDetails";
        private const string MSG_APPRESEXTGETAPPDETAILS = "AppResExtGetApplicationDetails";
        private const string MSG_APPREQEXTSETDEVSETTING = "AppReqExtSetDeviceSetting";
        private const string MSG_APPRESEXTSETDEVSETTING = "AppResExtSetDeviceSetting";
        private const string MSG_APPREQEXTGETDEVSETTING = "AppReqExtGetDeviceSetting";
        private const string MSG_APPRESEXTGETDEVSETTING = "AppResExtGetDeviceSetting";
        private const string MSG_APPREQEXTCONFIRM = "AppReqExtConfirm";
        private const string MSG_APPRESEXTCONFIRM = "AppResExtConfirm";
        private const string MSG_APPREQEXTCREATELOGFILE = "AppReqExtCreateLogFile";
        private const string MSG_APPRESEXTCREATELOGFILE = "AppResExtCreateLogFile";
        private const string MSG_APPREQEXTNOTIFYGETLOGFILE = "AppReqExtNotifyGetLogFile";
        private const string MSG_APPRESEXTNOTIFYGETLOGFILE = "AppResExtNotifyGetLogFile";
        private const string MSG_DEVRPTEXTNOTIFYJOBLOGSTATUS = "DevRptExtNotifyJobLogStatus";
        private const string MSG_APPREQEXTGETDEVINF = "AppReqExtGetDeviceInfo";
        private const string MSG_APPRESEXTGETDEVINF = "AppResExtGetDeviceInfo";
        /// <summary>
        /// Root element name that MessageIO treats as a device-reported error; the ErrorDetails
        /// text inside it is mapped to an OpenAPIErrorCode through TransStringToErrCode.
        /// </summary>
        private const string MSG_FAULT = "Fault";

        /** タグ名 */
        private const string TAG_ACCOUNT = "Account";
        /// <summary>
        /// Tag names are compared with each node's LocalName, so a namespace prefix on the device's
        /// elements does not stop a match.
        /// </summary>
        private const string TAG_ADDRESS = "Address";
        private const string TAG_APPTYPE = "ApplicationType";
        private const string TAG_APPREGISTRATION = "ApplicationRegistration";
        private const string TAG_APPREGISTRATIONLST = "ApplicationRegistrationList";
        private const string TAG_ARRAYSIZE = "ArraySize";
        private const string TAG_AUDIT = "Audit";
        private const string TAG_AUTHKEY = "AuthKey";
        private const string TAG_CODE = "Code";
        private const string TAG_CONFIGURATION = "Configuration";
        private const string TAG_CORE = "Core";
        private const string TAG_DESC = "Description";
        private const string TAG_DETAIL = "detail";
        private const string TAG_DETAILSETTING = "DetailSetting";
        private const string TAG_DEVCUSTOMIZE = "DeviceCustomize";
        private const string TAG_DEVLOCK = "DeviceLock";
        private const string TAG_DEVID = "DeviceID";
        private const string TAG_DEVINF = "DeviceInformation";
        private const string TAG_ENABLE = "Enable";
        private const string TAG_ERRDETAILS = "ErrorDetails";
        private const string TAG_ERRINF = "ErrorInfo";
        private const string TAG_EXTERNAL = "External";
        private const string TAG_FILEPATH = "FilePath";
        private const string TAG_FILESTATE = "FileState";
        private const string TAG_FULLSETTING = "FullSetting";
        private const string TAG_FUNCINFO = "FunctionInfo";
        private const string TAG_FUNCINFOLIST = "FunctionInfoList";
        private const string TAG_FUNCVERSION = "FunctionVersion";
        private const string TAG_GLOBALADDRESS = "GlobalAddress";
        private const string TAG_HDD = "HDD";
        private const string TAG_ID = "ID";
        private const string TAG_IMPLEMENTVERSION = "ImplementVersion";
        private const string TAG_INSTALLED = "Installed";
        private const string TAG_ITEM = "Item";
        private const string TAG_JOBLOG = "JobLog";
        private const string TAG_JOBLOGFUNC = "JobLogFunction";
        private const string TAG_JOBLOGINF = "JobLogInformation";
        private const string TAG_JOBLOGSTATUS = "JobLogStatus";
        private const string TAG_LANGCODE = "Langcode";
        private const string TAG_LOCALADDRESS = "LocalAddress";
        private const string TAG_LOGFILEINF = "LogFileInfo";
        private const string TAG_LOGVER = "LogVersion";
        private const string TAG_MACADDRESS = "MacAddress";
        private const string TAG_MAJOR = "Major";
        private const string TAG_MINOR = "Minor";
        private const string TAG_NAME = "Name";
        private const string TAG_NEARFULLSETTING = "NearFullSetting";
        private const string TAG_NETWORKINF = "NetworkInformation";
        private const string TAG_NO = "No";
        private const string TAG_NODE = "Node";
        private const string TAG_NONSSLPORTNO = "NonSslPortNo";
        private const string TAG_OBTAININF = "ObtainInfo";
        private const string TAG_OPENAPICONFIG = "OpenApiConfiguration";
        private const string TAG_OPENAPIINF = "OpenAPIInformation";
        private const string TAG_OPENAPIPROTOCOLSETTING = "OpenAPIProtocolSetting";
        private const string TAG_OPENAPISSL = "OpenApiSsl";
        private const string TAG_OPENAPIVERSION = "OpenApiVersion";
        private const string TAG_OPERATION = "Operation";
        private const string TAG_OPERATORINF = "OperatorInfo";
        private const string TAG_OVERWRITE = "OverWrite";
        private const string TAG_PORTNO = "PortNo";
        private const string TAG_PRIMARYSETTING = "PrimarySetting";
        private const string TAG_PRODUCTID = "ProductID";
        private const string TAG_PRODUCTNAME = "ProductName";
        private const string TAG_PROGRESSRATE = "ProgressRate";
        private const string TAG_PROTOCOLVER = "ProtocolVersion";
        private const string TAG_REGTYPE = "RegistrationType";
        private const string TAG_RESULT = "Result";
        private const string TAG_RESULTINF = "ResultInfo";
        private const string TAG_SERIALNO = "SerialNo";
        private const string TAG_SETTINGTYPE = "SettingType";
        private const string TAG_SOLUTIONKEY = "SolutionKey";
        private const string TAG_SPECIAL = "Special";
        private const string TAG_SSL = "Ssl";
        private const string TAG_SSLPORTNO = "SslPortNo";
        private const string TAG_SSLSETTING = "SslSetting";
        private const string TAG_STATE = "State";
        private const string TAG_SUPPORTVERSION = "SupportVersion";
        private const string TAG_SUPPORTVERSIONLIST = "SupportVersionList";
        private const string TAG_TIMEOUT = "TimeOut";
        private const string TAG_TOTAL = "Total";
        private const string TAG_TRACKNAME = "TrackName";
        private const string TAG_TRACKPASSWORD = "TrackPassword";
        private const string TAG_TYPE = "Type";
        private const string TAG_USERNAME = "UserName";
        private const string TAG_USERPASSWORD = "UserPassword";
        private const string TAG_V4ADDRESS = "V4Address";
        private const string TAG_V4PATH = "V4Path";
        private const string TAG_V6PATH = "V6Path";

        /** No acknowledge */
        private const string NACK = "Nack";

        /** acknowledge */
        private const string ACK_NUM = "1";

        /** エラーコード */
        private OpenAPIErrorCode m_eErrorCode;

        /** 機能結果のエラーコード */
        private int m_nResultErrorCode;

        /** 機能結果のエラー詳細情報 */
        private string m_strResultErrorDesc;

        /** 証明書（Pageスコープ一括設定） */
        private X509Certificate m_certX509;

        /** OpenAPI アプリケーション名 */
        private string m_strOpenAPIUserName;

        /** OpenAPI アプリケーションパスワード */
        private string m_strOpenAPIPassword;

        /** 拡張仕様バージョン */
        private ExVersion m_objExVersion;

        /** 本体設定ファンクションバージョン */
        private FunctionVersion m_objSetupFuncVer;

        /** ジョブ管理ファンクションバージョン */
        private FunctionVersion m_objJobMngFuncVer;

        /** ソリューションキー */
        private string m_strSolutionKey;

        /** アドレス */
        private string m_strAddress;

        /** ポート番号 */
        private int m_nPortNo;

        /** SSL通信の使用 */
        private bool m_bUseSsl;

        /** タイムアウト時間(ms) */
        private int m_nTimeOut;


        /// <summary>
        /// Optional event supplied through SetEvent. MessageIO resets it before sending and sets it
        /// as soon as a reply has been received, so another thread can wait on it for the reply to
        /// arrive. It stays unset when the send itself fails.
        /// </summary>
        private AutoResetEvent m_evAppRequest;
        /// <summary>
        /// Target through which the logging delegates are run with ISynchronizeInvoke.Invoke, which
        /// blocks until the delegate has run on the target's thread. MessageIO invokes through it
        /// whenever the matching delegate is non-null, so it has to be given together with any
        /// delegate.
        /// </summary>
        private ISynchronizeInvoke m_iInvoke;
        /// <summary>
        /// Receives each request document just before it is sent.
        /// </summary>
        private delegateSendRequestMsg m_dlgtSendRequestMsg;
        /// <summary>
        /// Receives each reply document after a successful exchange, fault replies included,
        /// because it runs before the reply is inspected.
        /// </summary>
        private delegateRecvResponseMsg m_dlgtRecvResponseMsg;
        private delegateRecvNotifyMsg m_dlgtRecvNotifyMsg;

        /** コンストラクタ */
	    public OpenAPICom() {
		    // Error state starts cleared and the versions start as default-constructed objects.
		    // Address, user name and password stay null until their properties are set, and
		    // MessageIO hands them to AppRequest exactly as they are.
		    m_eErrorCode = OpenAPIErrorCode.NoError;
		    m_nResultErrorCode = 0;
		    m_strResultErrorDesc = "";
		    m_certX509 = null;
		    m_objExVersion = new ExVersion();
		    m_objSetupFuncVer = new FunctionVersion();
		    m_objJobMngFuncVer = new FunctionVersion();
		    m_strSolutionKey = "";
		    m_nPortNo = 0;
		    m_bUseSsl = false;
		    // Default exchange timeout of 500 milliseconds, copied into AppRequest.Timeout on
		    // every MessageIO call until TimeOut is changed.
		    m_nTimeOut = 500;

		    // With no event and no delegates, MessageIO skips signalling and logging until
		    // SetEvent and SetMessageIoDelegate are called.
		    m_evAppRequest = null;
		    m_iInvoke = null;
		    m_dlgtSendRequestMsg = null;
		    m_dlgtRecvResponseMsg = null;
		    m_dlgtRecvNotifyMsg = null;
	    }


        /** エラーコード プロパティ(GETのみ) */
        public OpenAPIErrorCode ErrorCode {
            // Updated by MessageIO and by the parsing in each request method. A false return with
            // this still at NoError means the device answered but its ResultInfo was not "1";
            // ResultErrorCode and ResultErrorDesc then hold the device's reason.
            get { return m_eErrorCode; }
        }

        /** 機能結果のエラーコード プロパティ(GETのみ) */
        public int ResultErrorCode {
            // Reset to 0 at the start of every exchange and filled from the Code element of the
            // reply's ErrorInfo when ResultInfo is not "1".
            get { return m_nResultErrorCode; }
        }

        /** 機能結果のエラー詳細情報 プロパティ(GETのみ) */
        public string ResultErrorDesc {
            // Reset to an empty string at the start of every exchange and filled from the
            // Description element next to the Code that sets ResultErrorCode.
            get { return m_strResultErrorDesc; }
        }

        /** OpenAPI アプリケーション名 プロパティ(GET/SET) */
        public string OpenAPIUserName {
            get {
                return m_strOpenAPIUserName;
            }
            set {
                // Read by MessageIO on every exchange and handed to AppRequest together with the
                // password, so a change takes effect on the next request.
                m_strOpenAPIUserName = value;
            }
        }

        /** OpenAPI アプリケーションパスワード プロパティ(GET/SET) */
        public string OpenAPIPassword {
            get {
                return m_strOpenAPIPassword;
            }
            set {
                m_strOpenAPIPassword = value;
            }
        }

        /** 拡張仕様バージョン プロパティ(GET/SET) */
        public ExVersion ExVersion {
            get {
                return m_objExVersion;
            }
            set {
                // Passed to AppRequest on every exchange. GetSupportVersions returns the values a
                // device offers without storing any of them here.
                m_objExVersion = value;
            }
        }

        /** 本体設定ファンクションバージョン プロパティ(GET/SET) */
        public FunctionVersion SetupFuncVersion {
            get {
                return m_objSetupFuncVer;
            }
            set {
                // Embedded as the FunctionVersion element of the login, logout, application,
                // device-setting and device-info requests, and passed to MessageIO for them. A
                // value of exactly major 3, minor 5 makes AppReqExtSetApplication add the
                // SolutionKey element.
                m_objSetupFuncVer = value;
            }
        }

        /** ジョブ管理ファンクションバージョン プロパティ(GET/SET) */
        public FunctionVersion JobMngFuncVersion {
            get {
                return m_objJobMngFuncVer;
            }
            set {
                // Embedded in the create-log-file, confirm and notify-get-log-file requests,
                // passed to MessageIO for them, and also placed inside the ApplicationRegistration
                // that AppReqExtSetApplication sends.
                m_objJobMngFuncVer = value;
            }
        }

        /** ソリューションキー プロパティ(GET/SET) */
        public string SolutionKey {
            get {
                return m_strSolutionKey;
            }
            set {
                // Sent only by AppReqExtSetApplication and only when the setup function version is
                // 3.5. It is inserted as element text, so it has to be valid XML text for LoadXml
                // to accept the request.
                m_strSolutionKey = value;
            }
        }

        /** アドレス プロパティ(GET/SET) */
        public string Address {
            get {
                return m_strAddress;
            }
            set {
                // Host handed to AppRequest on every exchange. The IPv6 bracketing done by
                // GetSupportVersions and GetOpenApiConfig is not applied to this value.
                m_strAddress = value;
            }
        }

        /** ポート番号 プロパティ(GET/SET) */
        public int PortNo {
            get {
                return m_nPortNo;
            }
            set {
                // Port handed to AppRequest on every exchange. GetOpenApiConfig reports the
                // device's SSL and non-SSL port numbers, and the one chosen here pairs with
                // UseSsl.
                m_nPortNo = value;
            }
        }

        /** SSL通信の使用 プロパティ(GET/SET) */
        public bool UseSsl {
            get {
                return m_bUseSsl;
            }
            set {
                // Selects SSL in AppRequest on every exchange; it pairs with the port number given
                // to PortNo.
                m_bUseSsl = value;
            }
        }

        /** タイムアウト時間(ms) プロパティ(GET/SET) */
        public int TimeOut {
            get {
                return m_nTimeOut;
            }
            set {
                // Milliseconds copied into AppRequest.Timeout per exchange. GetSupportVersions and
                // GetOpenApiConfig take their own timeout argument instead of this value.
                m_nTimeOut = value;
            }
        }

        /** 証明書（Pageスコープ一括設定） プロパティ(GETのみ) */
        public X509Certificate Certificate {
            get {
                // Holds the certificate AppRequest reported after the last successful send; a
                // failed send leaves the previous value in place.
                return m_certX509;
            }
        }

        /**
        * <summary>
        * メッセージ入出力デリゲート設定処理
        * </summary>
        * <param name="iInvoke">シンクロナスインターフェース</param>
        * <param name="dlgtSendRequestMsg">メッセージ送信デリゲート</param>
        * <param name="dlgtRecvResponseMsg">メッセージ受信デリゲート</param>
        * <param name="dlgtRecvNotifyMsg">通知メッセージ受信デリゲート</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool SetMessageIoDelegate(ISynchronizeInvoke iInvoke,
            delegateSendRequestMsg dlgtSendRequestMsg,
            delegateRecvResponseMsg dlgtRecvResponseMsg,
            delegateRecvNotifyMsg dlgtRecvNotifyMsg) {

            // Any argument may be null. A null delegate turns off that logging step, but a
            // non-null delegate needs a non-null iInvoke because MessageIO calls through it. The
            // method returns true in every case.
            m_iInvoke = iInvoke;
            m_dlgtSendRequestMsg = dlgtSendRequestMsg;
            m_dlgtRecvResponseMsg = dlgtRecvResponseMsg;
            m_dlgtRecvNotifyMsg = dlgtRecvNotifyMsg;

            return true;
        }

        /**
        * <summary>
        * メッセージイベント設定処理
        * </summary>
        * <param name="evAppRequest">通知メッセージ受信デリゲート</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool SetEvent(AutoResetEvent evAppRequest) {

            // A null event is refused and any event stored earlier is kept.
            if (evAppRequest == null)
            {
                return false;
            }
            m_evAppRequest = evAppRequest;

            return true;
        }

        /**
        * <summary>
        * 拡張仕様バージョン、ファンクションバージョン取得処理
        * </summary>
        * <param name="ipAddress">IP アドレス</param>
        * <param name="plstExVersion">サポートしている拡張仕様バージョン格納先の参照ポインタ</param>
        * <param name="plstFuncVersion">サポートしているファンクションバージョン 格納先の参照ポインタ</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool GetSupportVersions(string ipAddress, int timeOut, ref List<ExVersion> lstExVersion,
             ref List<FunctionVersion> lstFuncVersion) {
            // Every exception, including a FormatException or OverflowException from Int16.Parse,
            // lands in the outer handler and becomes false. Both lists are appended to and never
            // cleared, so entries added before a failure stay in them.
            try {
                XmlDocument xdoc = new XmlDocument();
                XmlElement xelmDocument = null;
                XmlElement xelmConfiguration = null;
                XmlElement xelmSupportVersionList = null;
                XmlElement xelmOpenAPIVersion = null;
                XmlElement xelmProtocolVersion = null;
                XmlElement xelmImplementVersion = null;
                XmlElement xelmExternal = null;
                XmlElement xelmFuncInfoList = null;
                XmlElement xelmFuncVersion = null;
                ExVersion objExVer = null;
                FunctionVersion objFuncVer = null;

                var strValue = "";
                var strServerUri = "";
                var strAddr = "";

                // Both lists must exist beforehand because entries are added to them in place.
                if (lstExVersion == null || lstFuncVersion == null) {
                    return false;
                }

                // Builds the host part of the URL. An IPv4 literal is used unchanged, an IPv6
                // literal A becomes [A] as URLs require, and anything IPAddress.Parse rejects,
                // such as a host name, is used unchanged.
                try {
                    IPAddress ip = IPAddress.Parse(ipAddress);
                    if (ip.AddressFamily == AddressFamily.InterNetwork) {
                        strAddr = ipAddress;
                    } else if (ip.AddressFamily == AddressFamily.InterNetworkV6) {
                        strAddr = "[" + ipAddress + "]";
                    }
                } catch (FormatException) {
                    strAddr = ipAddress;
                }
                // Plain HTTP scheme, then the host, then CAPABILITY_URL, so the description is
                // always fetched from /OpenAPI/DeviceDescription/ on that host.
                strServerUri = HTTP_HEADER + strAddr + CAPABILITY_URL;
                // This call passes USER_AGENT_NAME as the user agent, whereas GetOpenApiConfig
                // uses the two-argument form. A null document ends the call with false before any
                // parsing.
                xdoc = DRADEVIO.OpenAPISDK.BaseLayer.Discovery.DeviceDescription.GetDeviceCapabilityByHttp(strServerUri, timeOut, USER_AGENT_NAME);
                if (xdoc == null) {
                    return false;
                }
                xelmDocument = xdoc.DocumentElement;

                // Configurationタグを取得
                if (!GetElementByTag(xelmDocument, TAG_CONFIGURATION, ref xelmConfiguration)) {
                    return false;
                }

                // SupportVersionListタグを取得
                if (!GetElementByTag(xelmConfiguration, TAG_SUPPORTVERSIONLIST, ref xelmSupportVersionList)) {
                    return false;
                }

                // SupportVersionタグを取得
                List<XmlElement> xelList = new List<XmlElement>();
                // Collects every direct SupportVersion child; when there are none the loop simply
                // adds nothing and parsing moves on to External.
                GetArrayElement(xelmSupportVersionList, TAG_SUPPORTVERSION, ref xelList);

                // An entry is added only when OpenAPIVersion, ProtocolVersion, Major, Minor,
                // ImplementVersion, Core and DeviceCustomize each occur exactly once. An entry
                // missing any of them is skipped, while a Major or Minor that is not a number, or
                // is outside the Int16 range, aborts the whole call with false.
                foreach (var xelSupportVersion in xelList) {
                    if (GetElementByTag(xelSupportVersion, TAG_OPENAPIVERSION, ref xelmOpenAPIVersion)
                        && GetElementByTag(xelmOpenAPIVersion, TAG_PROTOCOLVER, ref xelmProtocolVersion)) {
                        // A fresh ExVersion per entry, so values from a later entry never change
                        // one already in the list.
                        objExVer = new ExVersion(0, 0, new ImplementVersion());

                        // ExVersionの取得
                        if (GetValueByTag(xelmProtocolVersion, TAG_MAJOR, ref strValue)) {
                            objExVer.Major = Int16.Parse(strValue);
                            if (GetValueByTag(xelmProtocolVersion, TAG_MINOR, ref strValue)) {
                                objExVer.Minor = Int16.Parse(strValue);
                                if (GetElementByTag(xelmOpenAPIVersion, TAG_IMPLEMENTVERSION, ref xelmImplementVersion)
                                    && GetValueByTag(xelmImplementVersion, TAG_CORE, ref strValue)) {
                                    objExVer.ImplementVersion.Core = strValue;
                                    if (GetValueByTag(xelmImplementVersion, TAG_DEVCUSTOMIZE, ref strValue)) {
                                        objExVer.ImplementVersion.DeviceCustomize = strValue;
                                        lstExVersion.Add(objExVer);
                                    }
                                }
                            }
                        }
                    }
                }
                // Externalタグを取得
                if (!GetElementByTag(xelmDocument, TAG_EXTERNAL, ref xelmExternal)) {
                    return false;
                }

                // FunctionInfoListタグを取得
                if (!GetElementByTag(xelmExternal, TAG_FUNCINFOLIST, ref xelmFuncInfoList)) {
                    return false;
                }

                // FunctionInfoタグを取得
                xelList = new List<XmlElement>();
                GetArrayElement(xelmFuncInfoList, TAG_FUNCINFO, ref xelList);

                // Each FunctionInfo becomes an entry only when Type, FunctionVersion, Major and
                // Minor are all present once; Special is left as constructed.
                foreach (var xelFuncInfo in xelList) {
                    objFuncVer = new FunctionVersion(0, 0, 0, null);

                    // FunctionVersionの取得
                    if (GetValueByTag(xelFuncInfo, TAG_TYPE, ref strValue)) {
                        // Type is parsed as int and Major and Minor as Int16; a Major of 70000
                        // overflows Int16, throws, and makes the whole call return false.
                        objFuncVer.ApplicationType = int.Parse(strValue);
                        if (GetElementByTag(xelFuncInfo, TAG_FUNCVERSION, ref xelmFuncVersion) && GetValueByTag(xelmFuncVersion, TAG_MAJOR, ref strValue)) {
                            objFuncVer.Major = Int16.Parse(strValue);
                            if (GetValueByTag(xelmFuncVersion, TAG_MINOR, ref strValue)) {
                                objFuncVer.Minor = Int16.Parse(strValue);
                                lstFuncVersion.Add(objFuncVer);
                            }
                        }
                    }
                }
            } catch (Exception) {
                return false;
            }
            return true;
        }


        /**
        * <summary>
        * OpenAPI設定ファンクションの情報取得
        * </summary>
        * <param name="pbSsl">SSL通信の使用の格納先のポインタ</param>
        * <param name="pnNonSslPortNo">SSL通信未使用ポート番号格納先の参照ポインタ</param>
        * <param name="pnSslPortNo">SSL通信使用ポート番号格納先の参照ポインタ</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool GetOpenApiConfig(string strIpAddress, int nTimeOut, ref bool bSsl, ref int nNonSslPortNo, ref int nSslPortNo) {

            // Reads the OpenApiConfiguration element of the device description and reports whether
            // SSL is on and which two ports are used. The ref outputs are written as each value is
            // read, so a failure part way through can leave bSsl already changed while the ports
            // keep their old values.
            var xdoc = new XmlDocument();

            try {
                XmlElement xelDeviceDesc = null;
                XmlElement xelConfig = null;
                string strValue = "";
                string strServerUri = "";
                var strAddr = "";

                // Same host handling as in GetSupportVersions: IPv6 literals are bracketed,
                // everything else is used as given.
                try {
                    IPAddress ip = IPAddress.Parse(strIpAddress);
                    if (ip.AddressFamily == AddressFamily.InterNetwork) {
                        strAddr = strIpAddress;
                    } else if (ip.AddressFamily == AddressFamily.InterNetworkV6) {
                        strAddr = "[" + strIpAddress + "]";
                    }
                } catch (FormatException) {
                    strAddr = strIpAddress;
                }
                strServerUri = HTTP_HEADER + strAddr + CAPABILITY_URL;
                // Fetched without the user agent argument that GetSupportVersions passes.
                xdoc = DRADEVIO.OpenAPISDK.BaseLayer.Discovery.DeviceDescription.GetDeviceCapabilityByHttp(strServerUri, nTimeOut);
                if (xdoc == null) {
                    return false;
                }
                xelDeviceDesc = xdoc.DocumentElement;

                // Configurationタグを取得
                if (!GetElementByTag(xelDeviceDesc, TAG_OPENAPICONFIG, ref xelConfig))
                    return false;

                // Typeタグを取得
                if (!GetValueByTag(xelConfig, TAG_TYPE, ref strValue))
                    return false;

                // Sslタグを取得
                if (!GetValueByTag(xelConfig, TAG_SSL, ref strValue))
                    return false;
                // Only the exact lowercase text true counts; True, 1 or any other text gives
                // false.
                bSsl = (strValue == "true") ? true : false;

                // OpenApiSslタグを取得
                if (!GetValueByTag(xelConfig, TAG_OPENAPISSL, ref strValue)) {
                    return false;
                }

                // NonSslPortNoタグを取得
                if (!GetValueByTag(xelConfig, TAG_NONSSLPORTNO, ref strValue)) {
                    return false;
                }
                // Convert.ToInt32 throws on empty, non-numeric or out-of-range text, and the
                // handler turns that into false.
                nNonSslPortNo = Convert.ToInt32(strValue);

                // SslPortNoタグを取得
                if (!GetValueByTag(xelConfig, TAG_SSLPORTNO, ref strValue)) {
                    return false;
                }
                nSslPortNo = Convert.ToInt32(strValue);

            } catch (Exception) {
                return false;
            }

            return true;
        }


        /**
        * <summary>
        * タグ作成
        * </summary>
        * <param name="tag">タグ名</param>
        * <param name="text">要素の値</param>
        * <returns>作成したタグ</returns>
        */
        private string CreateTag(string strTagName, string text) {
            // Produces the element text with no escaping. The builders below pass placeholders
            // such as {0} as the text and call string.Format afterwards, so CreateTag of Item with
            // {0}, formatted with 3, gives an Item element containing 3.
            return string.Format("<{0}>{1}</{2}>", strTagName, text, strTagName);
        }

        /**
        * <summary>
        * 開始タグ作成
        * </summary>
        * <param name="tag">タグ名</param>
        * <returns>作成したタグ</returns>
        */
        private string CreateTagStart(string strTagName) {
            return string.Format("<{0}>", strTagName);
        }

        /**
        * <summary>
        * 終了タグ作成
        * </summary>
        * <param name="tag">タグ名</param>
        * <returns>作成したタグ</returns>
        */
        private string CreateTagEnd(string strTagName) {
            return string.Format("</{0}>", strTagName);
        }

        /**
        * <summary>
        * SettingType要素作成
        * </summary>
        * <param name="nSettingType">SettingType設定値（5：ジョブログ設定取得／設定変更要求）</param>
        * <returns>作成した要素</returns>
        */
        private string CreateElementSettingType(int nSettingType) {
            // With nSettingType 5 this yields a SettingType element containing 5; both callers
            // pass OpenAPICode.SETTINGTYPE_JOBLOG.
            var strElem = this.CreateTag(TAG_SETTINGTYPE, "{0}");
            var strMsg = string.Format(strElem, nSettingType);
            return strMsg;
        }

        /**
        * <summary>
        * Item要素作成
        * </summary>
        * <param name="nItem">Item設定値（1：アプリケーション状態／進捗率取得，2：ジョブログファイル情報取得，3：全ジョブログステータス取得）</param>
        * <returns>作成した要素</returns>
        */
        private string CreateElementItem(int nItem) {
            // The number is written unchanged; AppReqExtConfirm passes its caller's nItem straight
            // through.
            var strElem = this.CreateTag(TAG_ITEM, "{0}");
            var strMsg = string.Format(strElem, nItem);
            return strMsg;
        }

        /**
        * <summary>
        * DeviceLock要素作成
        * </summary>
        * <param name="fDevLock">　DeviceLock有効／無効</param>
        * <returns>作成した要素</returns>
        */
        private string CreateElementDeviceLock(bool fDevLock) {
            var strElem = this.CreateTag(TAG_DEVLOCK, "{0}");
            // Maps true to 1 and false to 2, the reverse of CreateStructDetailSetting and
            // CreateStructJobLog, where false is 1 and true is 2.
            var strMsg = string.Format(strElem, (fDevLock == true) ? 1 : 2);
            return strMsg;
        }

        /**
        * <summary>
        * RegistrationType構造体作成
        * </summary>
        * <param name="nRegType">Type設定値</param>
        * <returns>作成した構造体</returns>
        */
        private string CreateStructRegistrationType(int nType) {
            // For nType 2 this gives a RegistrationType element holding a Type element containing
            // 2.
            var strElem = this.CreateTagStart(TAG_REGTYPE)
                            + this.CreateTag(TAG_TYPE, "{0}")
                            + this.CreateTagEnd(TAG_REGTYPE);
            var strMsg = string.Format(strElem, nType);
            return strMsg;
        }

        /**
        * <summary>
        * FunctionVersion構造体作成
        * </summary>
        * <param name="objFuncVersion">FunctionVersion</param>
        * <returns>作成した構造体</returns>
        */
        private string CreateStructFunctionVersion(FunctionVersion objFuncVersion) {
            var strElem = this.CreateTagStart(TAG_FUNCVERSION)
                            + this.CreateTag(TAG_APPTYPE, "{0}")
                            + this.CreateTag(TAG_MAJOR, "{1}")
                            + this.CreateTag(TAG_MINOR, "{2}")
                            + this.CreateTag(TAG_SPECIAL, "{3}")
                            + this.CreateTagEnd(TAG_FUNCVERSION);

            // The four values fill {0} to {3} in order: ApplicationType, Major, Minor, Special. A
            // null Special produces an empty Special element, because string.Format writes null
            // arguments as empty text.
            var strMsg = string.Format(strElem
                , objFuncVersion.ApplicationType
                , objFuncVersion.Major
                , objFuncVersion.Minor
                , objFuncVersion.Special);
            return strMsg;
        }

        /**
        * <summary>
        * Operator Info構造体作成(AuthKey)
        * </summary>
        * <param name="strAuthKey">AuthKey</param>
        * <returns>作成した構造体</returns>
        */
        private string CreateStructOperatorInfo(string strAuthKey) {
            // The key is inserted as given, so it must already be valid XML text.
            var strElem = this.CreateTagStart(TAG_OPERATORINF)
                            + this.CreateTag(TAG_AUTHKEY, "{0}")
                            + this.CreateTagEnd(TAG_OPERATORINF);
            var strMsg = string.Format(strElem, strAuthKey);
            return strMsg;
        }

        /**
        * <summary>
        * Operator Info構造体作成(UserName, UserPassword)
        * </summary>
        * <param name="strUserName">ユーザ名</param>
        * <param name="strUserPassword">ユーザパスワード</param>
        * <returns>作成した構造体</returns>
        */
        private string CreateStructOperatorInfo(string strUserName, string strUserPassword) {
            var strElem = this.CreateTagStart(TAG_OPERATORINF)
                            + this.CreateTag(TAG_USERNAME, "{0}")
                            + this.CreateTag(TAG_USERPASSWORD, "{1}")
                            + this.CreateTagEnd(TAG_OPERATORINF);
            // The only place values go through SecurityElement.Escape, so a password such as a<b&c
            // is sent as a&lt;b&amp;c and LoadXml still parses the request.
            var strMsg = string.Format(strElem, SecurityElement.Escape(strUserName), SecurityElement.Escape(strUserPassword));
            return strMsg;
        }

        /**
        * <summary>
        * Application Registration構造体作成(No)
        * </summary>
        * <param name="nAppNo">AppNo</param>
        * <returns>作成した構造体</returns>
        */
        private string CreateStructApplicationRegistration(int nAppNo) {
            // Form holding only No; used by the delete, set-details and confirm requests.
            var strElem = this.CreateTagStart(TAG_APPREGISTRATION)
                            + this.CreateTag(TAG_NO, "{0}")
                            + this.CreateTagEnd(TAG_APPREGISTRATION);
            var strMsg = string.Format(strElem, nAppNo);
            return strMsg;
        }

        /**
        * <summary>
        * Application Registration構造体作成(ID, No)
        * </summary>
        * <param name="strAppId">AppID</param>
        * <param name="nAppNo">AppNo</param>
        * <returns>作成した構造体</returns>
        */
        private string CreateStructApplicationRegistration(string strAppId, int nAppNo) {
            // Form holding ID then No; used by the get-details, create-log-file and
            // notify-get-log-file requests.
            var strElem = this.CreateTagStart(TAG_APPREGISTRATION)
                            + this.CreateTag(TAG_ID, "{0}")
                            + this.CreateTag(TAG_NO, "{1}")
                            + this.CreateTagEnd(TAG_APPREGISTRATION);
            var strMsg = string.Format(strElem, strAppId, nAppNo);
            return strMsg;
        }

        /**
        * <summary>
        * Application Registration構造体作成(Name, ID, node, Function Version)
        * </summary>
        * <param name="strAppName">AppName</param>
        * <param name="strAppId">AppID</param>
        * <param name="strAppNode">AppNode</param>
        * <param name="objFuncVersion">FuncVersion</param>
        * <returns>作成した構造体</returns>
        */
        private string CreateStructApplicationRegistration(string strAppName, string strAppId
            , string strAppNode, FunctionVersion objFuncVersion) {
            // Used for automatic registration, so no No element is written. The FunctionVersion
            // part is already formatted when it is concatenated, and the outer Format fills only
            // {0} to {2} with name, ID and node.
            var strElem = this.CreateTagStart(TAG_APPREGISTRATION)
                            + this.CreateTag(TAG_NAME, "{0}")
                            + this.CreateTag(TAG_ID, "{1}")
                            + this.CreateTag(TAG_NODE, "{2}")
                            + this.CreateStructFunctionVersion(objFuncVersion)
                            + this.CreateTagEnd(TAG_APPREGISTRATION);
            var strMsg = string.Format(strElem, strAppName, strAppId, strAppNode);
            return strMsg;
        }

        /**
        * <summary>
        * Application Registration構造体作成(Name, ID, No)
        * </summary>
        * <overload>
        * <summary>
        * Application Registration構造体作成(Function Version付き)
        * </summary>
        * </overload>
        * <param name="strAppName">AppName</param>
        * <param name="strAppId">AppID</param>
        * <param name="strAppNode">AppNode</param>
        * <param name="objFuncVersion">FuncVersion</param>
        * <returns>作成した構造体</returns>
        */
        private string CreateStructApplicationRegistration(string strAppName, string strAppId
            , string strMfpId, int nAppNo, FunctionVersion objFuncVersion) {
            // Used for every other registration type: No is written between Node and
            // FunctionVersion and filled from nAppNo as {3}, while strMfpId becomes the Node text.
            var strElem = this.CreateTagStart(TAG_APPREGISTRATION)
                            + this.CreateTag(TAG_NAME, "{0}")
                            + this.CreateTag(TAG_ID, "{1}")
                            + this.CreateTag(TAG_NODE, "{2}")
                            + this.CreateTag(TAG_NO, "{3}")
                            + CreateStructFunctionVersion(objFuncVersion)
                            + this.CreateTagEnd(TAG_APPREGISTRATION);
            var strMsg = string.Format(strElem, strAppName, strAppId, strMfpId, nAppNo);
            return strMsg;
        }

        /**
        * <summary>
        * Detail Setting構造体作成
        * </summary>
        * <param name="strAddress">Address</param>
        * <param name="nPortNo">ポート番号</param>
        * <param name="fUseSsl">SSLの可能性がある</param>
        * <param name="nTimeOut">タイムアウト秒数</param>
        * <param name="fNearFull">ジョブログファイルのニアフル通知 有効／無効</param>
        * <returns>作成した構造体</returns>
        */
        private string CreateStructDetailSetting(string strAddress, int nPortNo, bool fUseSsl, int nTimeOut, bool fNearFull) {
            // Nests DetailSetting, JobLog, OpenAPIProtocolSetting and PrimarySetting, which holds
            // Address, PortNo, SslSetting with its Enable, and TimeOut; NearFullSetting with its
            // own Enable sits under JobLog. AppReqExtGetApplicationDetails reads this same layout
            // back.
            var strElem = this.CreateTagStart(TAG_DETAILSETTING)
                            + this.CreateTagStart(TAG_JOBLOG)
                            + this.CreateTagStart(TAG_OPENAPIPROTOCOLSETTING)
                            + this.CreateTagStart(TAG_PRIMARYSETTING)
                            + this.CreateTag(TAG_ADDRESS, "{0}")
                            + this.CreateTag(TAG_PORTNO, "{1}")
                            + this.CreateTagStart(TAG_SSLSETTING)
                            + this.CreateTag(TAG_ENABLE, "{2}")
                            + this.CreateTagEnd(TAG_SSLSETTING)
                            + this.CreateTag(TAG_TIMEOUT, "{3}")
                            + this.CreateTagEnd(TAG_PRIMARYSETTING)
                            + this.CreateTagEnd(TAG_OPENAPIPROTOCOLSETTING)
                            + this.CreateTagStart(TAG_NEARFULLSETTING)
                            + this.CreateTag(TAG_ENABLE, "{4}")
                            + this.CreateTagEnd(TAG_NEARFULLSETTING)
                            + this.CreateTagEnd(TAG_JOBLOG)
                            + this.CreateTagEnd(TAG_DETAILSETTING);
            // Flags become 1 for false and 2 for true: with fUseSsl false and fNearFull true,
            // SslSetting's Enable is 1 and NearFullSetting's Enable is 2. Address, port and
            // timeout are written as given.
            var strMsg = string.Format(strElem
                    , strAddress
                    , nPortNo
                    , (!fUseSsl) ? 1 : 2
                    , nTimeOut
                    , (!fNearFull) ? 1 : 2);
            return strMsg;
        }

        /**
        * <summary>
        * JobLog構造体作成
        * </summary>
        * <param name="fLogEnable">ジョブログ機能 有効／無効</param>
        * <param name="nOperation">動作モード 1.本格運用モード／2.お試し動作モード</param>
        * <param name="fTotalLog">取得対象機能の有効／無効(Total)</param>
        * <param name="fAccountLog">取得対象機能の有効／無効(Account)</param>
        * <param name="fAuditLog">取得対象機能の有効／無効(Audit)</param>
        * <returns>作成した構造体</returns>
        */
        private string CreateStructJobLog(bool fLogEnable, int nOperation, bool fTotalLog, bool fAccountLog, bool fAuditLog) {
            // Same nesting that AppReqExtGetDeviceSetting parses back: Enable, FullSetting with
            // Operation, then JobLogFunction with ObtainInfo holding Total, Account and Audit.
            var strElem = this.CreateTagStart(TAG_JOBLOG)
                            + this.CreateTag(TAG_ENABLE, "{0}")
                            + this.CreateTagStart(TAG_FULLSETTING)
                            + this.CreateTag(TAG_OPERATION, "{1}")
                            + this.CreateTagEnd(TAG_FULLSETTING)
                            + this.CreateTagStart(TAG_JOBLOGFUNC)
                            + this.CreateTagStart(TAG_OBTAININF)
                            + this.CreateTag(TAG_TOTAL, "{2}")
                            + this.CreateTag(TAG_ACCOUNT, "{3}")
                            + this.CreateTag(TAG_AUDIT, "{4}")
                            + this.CreateTagEnd(TAG_OBTAININF)
                            + this.CreateTagEnd(TAG_JOBLOGFUNC)
                            + this.CreateTagEnd(TAG_JOBLOG);

            // Enable, Total, Account and Audit use the 1 for false, 2 for true encoding, and
            // nOperation is written unchanged. An enabled log with operation 2 and only Audit on
            // gives Enable 2, Operation 2, Total 1, Account 1, Audit 2.
            var strMsg = string.Format(strElem
                    , (!fLogEnable) ? 1 : 2
                    , nOperation
                    , (!fTotalLog) ? 1 : 2
                    , (!fAccountLog) ? 1 : 2
                    , (!fAuditLog) ? 1 : 2);
            return strMsg;
        }

        /**
        * <summary>
        * AppReqExtLogin 要求データ作成
        * </summary>
        * <param name="strUserName">ユーザ名</param>
        * <param name="strUserPassword">ユーザパスワード</param>
        * <param name="fDevLock">デバイスロック有効／無効</param>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtLoginData(string strUserName, string strUserPassword, bool fDevLock) {

            // Every request document is HEADER followed by the request's root element, with
            // FunctionVersion first inside it. LoadXml parses the concatenated text, so anything
            // not well-formed throws XmlException here, and the public method propagates it
            // because it calls the builder outside any try.
            var xdoc = new XmlDocument();
            // Login carries the setup function version, the escaped user name and password, and
            // the DeviceLock flag.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTLOGIN)
                            + this.CreateStructFunctionVersion(m_objSetupFuncVer)
                            + this.CreateStructOperatorInfo(strUserName, strUserPassword)
                            + this.CreateElementDeviceLock(fDevLock)
                            + this.CreateTagEnd(MSG_APPREQEXTLOGIN);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }

        /**
        * <summary>
        * AppReqExtLogout 要求データ作成
        * </summary>
        * <param name="strAuthKey">認証キー</param>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtLogoutData(string strAuthKey) {

            var xdoc = new XmlDocument();
            // Logout carries the AuthKey obtained from AppReqExtLogin instead of a user name and
            // password.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTLOGOUT)
                            + this.CreateStructFunctionVersion(m_objSetupFuncVer)
                            + this.CreateStructOperatorInfo(strAuthKey)
                            + this.CreateTagEnd(MSG_APPREQEXTLOGOUT);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }

        /**
        * <summary>
        * AppReqExtSetApplication 要求データ作成
        * </summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="nRegType">アプリケーション登録処理の種別</param>
        * <param name="strAppName">アプリケーションの名称</param>
        * <param name="strAppId">アプリケーションのユニークID</param>
        * <param name="strAppNode">アプリケーションのノード情報</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtSetApplicationData(string strAuthKey, int nRegType, string strAppName
            , string strAppId, string strAppNode, int nAppNo, FunctionVersion objFuncVersion) {

            // Builds the registration request; its outer FunctionVersion is the setup version
            // while objFuncVersion goes inside ApplicationRegistration.
            var xdoc = new XmlDocument();
            string strAppReg = "";
            bool fFunctionVersion = false;

            // Only exactly 3.5 adds the SolutionKey; 3.4 or 3.6 produce the shorter message
            // without it.
            if (m_objSetupFuncVer.Major == 3 && m_objSetupFuncVer.Minor == 5) {
                fFunctionVersion = true;
            }

            // REGTYPE_AUTO sends no No, so nAppNo is ignored for it; every other type sends nAppNo
            // as No.
            if (nRegType == (int)OpenAPICode.REGTYPE_AUTO) {
                strAppReg = CreateStructApplicationRegistration(strAppName, strAppId, strAppNode, objFuncVersion);
            } else {
                strAppReg = CreateStructApplicationRegistration(strAppName, strAppId, strAppNode, nAppNo, objFuncVersion);
            }

            string strMsg = "";
            if (fFunctionVersion) {
                // The key element follows ApplicationRegistration and is the last child of the
                // request.
                string strSolutionKey = this.CreateTag(TAG_SOLUTIONKEY, m_strSolutionKey);

                strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTSETAPP)
                            + this.CreateStructFunctionVersion(m_objSetupFuncVer)
                            + this.CreateStructOperatorInfo(strAuthKey)
                            + this.CreateStructRegistrationType(nRegType)
                            + strAppReg
                            + strSolutionKey
                            + this.CreateTagEnd(MSG_APPREQEXTSETAPP);
            } else {
                strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTSETAPP)
                            + this.CreateStructFunctionVersion(m_objSetupFuncVer)
                            + this.CreateStructOperatorInfo(strAuthKey)
                            + this.CreateStructRegistrationType(nRegType)
                            + strAppReg
                            + this.CreateTagEnd(MSG_APPREQEXTSETAPP);

            }

            xdoc.LoadXml(strMsg);
            return xdoc;
        }


        /**
        * <summary>
        * AppReqExtDeleteApplication 要求データ作成
        * </summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtDeleteApplicationData(string strAuthKey, int nAppNo) {

            var xdoc = new XmlDocument();
            // Identifies the application only by number, after the AuthKey.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTDELAPP)
                            + this.CreateStructFunctionVersion(m_objSetupFuncVer)
                            + this.CreateStructOperatorInfo(strAuthKey)
                            + this.CreateStructApplicationRegistration(nAppNo)
                            + this.CreateTagEnd(MSG_APPREQEXTDELAPP);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }


        /**
        * <summary>
        * AppReqExtGetApplicationList 要求データ作成
        * </summary>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtGetApplicationListData() {

            var xdoc = new XmlDocument();
            // Carries only the setup function version, with no AuthKey.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTGETAPPLIST)
                            + this.CreateStructFunctionVersion(m_objSetupFuncVer)
                            + this.CreateTagEnd(MSG_APPREQEXTGETAPPLIST);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }


        /**
        * <summary>
        * AppReqExtSetApplicationDetails 要求データ作成
        * </summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <param name="strNotifyAddress">ジョブログ情報を通知する先のIP アドレス</param>
        * <param name="nNotifyPortNo">ジョブログ情報を通知する先のポート番号</param>
        * <param name="bSslSetting">SSL 設定の有効／無効</param>
        * <param name="nTimeOut">通知処理のタイムアウト時間</param>
        * <param name="bNearFullNotify">ジョブログファイルのニアフル通知の有効／無効</param>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtSetApplicationDetailsData(string strAuthKey, int nAppNo,
            string strNotifyAddress, int nNotifyPortNo, bool bSslSetting, int nTimeOut, bool bNearFullNotify) {

            var xdoc = new XmlDocument();
            // AuthKey, then the application number, then the notification details from
            // CreateStructDetailSetting.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTSETAPPDETAILS)
                            + this.CreateStructFunctionVersion(m_objSetupFuncVer)
                            + this.CreateStructOperatorInfo(strAuthKey)
                            + this.CreateStructApplicationRegistration(nAppNo)
                            + this.CreateStructDetailSetting(strNotifyAddress, nNotifyPortNo, bSslSetting, nTimeOut, bNearFullNotify)
                            + this.CreateTagEnd(MSG_APPREQEXTSETAPPDETAILS);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }

        /**
        * <summary>
        * AppReqExtGetApplicationDetails 要求データ作成
        * </summary>
        * <param name="strAppId">アプリケーションのユニークID</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtGetApplicationDetailsData(string strAppId, int nAppNo) {

            var xdoc = new XmlDocument();
            // Carries no AuthKey; the application is identified by its ID and number.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTGETAPPDETAILS)
                            + this.CreateStructFunctionVersion(m_objSetupFuncVer)
                            + this.CreateStructApplicationRegistration(strAppId, nAppNo)
                            + this.CreateTagEnd(MSG_APPREQEXTGETAPPDETAILS);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }

        /**
        * <summary>
        * AppReqExtSetDeviceSetting 要求データ作成(ジョブログ設定変更)
        * </summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="bEnableLog">ジョブログの有効／無効</param>
        * <param name="nOperation">動作モード（ジョブログの強制動作モード）の有効／無効</param>
        * <param name="bEnableTotalLog">ジョブログ対象機能の有効／無効(ジョブログの総合動作ログ)</param>
        * <param name="bEnableAccountLog">ジョブログ対象機能の有効／無効(ジョブログのアカウント管理動作ログ)</param>
        * <param name="bEnableAuditLog">ジョブログ対象機能の有効／無効(ジョブログのセキュリティ設定変更ログ)</param>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtSetDeviceSettingData(string strAuthKey,
            bool bEnableLog, int nOperation, bool bEnableTotalLog, bool bEnableAccountLog, bool bEnableAuditLog) {

            var xdoc = new XmlDocument();
            // The SettingType element tells the device which setting group the following JobLog
            // structure belongs to.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTSETDEVSETTING)
                            + this.CreateStructFunctionVersion(m_objSetupFuncVer)
                            + this.CreateStructOperatorInfo(strAuthKey)
                            + this.CreateElementSettingType((int)OpenAPICode.SETTINGTYPE_JOBLOG)  // SettingType 5:JobLog
                            + this.CreateStructJobLog(bEnableLog, nOperation, bEnableTotalLog, bEnableAccountLog, bEnableAuditLog)
                            + this.CreateTagEnd(MSG_APPREQEXTSETDEVSETTING);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }

        /**
        * <summary>
        * AppReqExtGetDeviceSetting 要求データ作成(ジョブログ設定取得)
        * </summary>
        * <param name="strAuthKey">認証キー</param>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtGetDeviceSettingData(string strAuthKey) {

            var xdoc = new XmlDocument();
            // Same SettingType as the change request, with no JobLog structure, so the reply
            // carries the current job-log settings.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTGETDEVSETTING)
                            + this.CreateStructFunctionVersion(m_objSetupFuncVer)
                            + this.CreateStructOperatorInfo(strAuthKey)
                            + this.CreateElementSettingType((int)OpenAPICode.SETTINGTYPE_JOBLOG)  // SettingType 5:JobLog
                            + this.CreateTagEnd(MSG_APPREQEXTGETDEVSETTING);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }


        /**
        * <summary>
        * AppReqExtCreateLogFile 要求データ作成
        * </summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="strAppId">アプリケーションのユニークID</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtCreateLogFileData(string strAuthKey, string strAppId, int nAppNo) {

            var xdoc = new XmlDocument();
            // Uses the job management function version rather than the setup version, like the
            // other log-file requests.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTCREATELOGFILE)
                            + this.CreateStructFunctionVersion(m_objJobMngFuncVer)
                            + this.CreateStructOperatorInfo(strAuthKey)
                            + this.CreateStructApplicationRegistration(strAppId, nAppNo)
                            + this.CreateTagEnd(MSG_APPREQEXTCREATELOGFILE);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }

        /**
        * <summary>
        * AppReqExtConfirm 要求データ作成
        * </summary>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <param name="nItem">Item設定値（1：アプリケーション状態／進捗率取得，2：ジョブログファイル情報取得，3：全ジョブログステータス取得）</param>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtConfirmData(int nAppNo, int nItem) {

            var xdoc = new XmlDocument();
            // Carries no AuthKey; the Item number selects what the device reports back.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTCONFIRM)
                            + this.CreateStructFunctionVersion(m_objJobMngFuncVer)
                            + this.CreateStructApplicationRegistration(nAppNo)
                            + this.CreateElementItem(nItem)
                            + this.CreateTagEnd(MSG_APPREQEXTCONFIRM);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }

        /**
        * <summary>
        * AppReqExtNotifyGetLogFile 要求データ作成
        * </summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="strAppId">アプリケーションのユニークID</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtNotifyGetLogFileData(string strAuthKey, string strAppId, int nAppNo) {

            var xdoc = new XmlDocument();
            // Same layout as the create-log-file request: job management version, AuthKey, then ID
            // and number.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTNOTIFYGETLOGFILE)
                            + this.CreateStructFunctionVersion(m_objJobMngFuncVer)
                            + this.CreateStructOperatorInfo(strAuthKey)
                            + this.CreateStructApplicationRegistration(strAppId, nAppNo)
                            + this.CreateTagEnd(MSG_APPREQEXTNOTIFYGETLOGFILE);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }

        /**
        * <summary>
        * AppReqExtGetDeviceInfo 要求データ作成
        * </summary>
        * <returns>作成したデータ</returns>
        */
        private XmlDocument CreateAppReqExtGetDeviceInfoData() {

            var xdoc = new XmlDocument();
            // Carries only the setup function version, with no AuthKey.
            var strMsg = HEADER
                            + this.CreateTagStart(MSG_APPREQEXTGETDEVINF)
                            + this.CreateStructFunctionVersion(m_objSetupFuncVer)
                            + this.CreateTagEnd(MSG_APPREQEXTGETDEVINF);

            xdoc.LoadXml(strMsg);
            return xdoc;
        }

        /**
        * <summary>
        * OpenAPIのメッセージ通信を行う
        * </summary>
        * <param name="objFuncVer">ファンクションバージョン</param>
        * <param name="strAPIMsgName">送信API名称</param>
        * <param name="xmlReqMsg">要求メッセージ</param>
        * <param name="xmlResMsg">応答メッセージ</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        private bool MessageIO(FunctionVersion objFuncVer, string strAPIMsgName, XmlDocument xmlReqMsg, ref XmlDocument xmlResMsg) {
            // Clears the three shared error fields first, so values from an earlier call never
            // show up as this call's result.
            m_eErrorCode = OpenAPIErrorCode.NoError;
            m_nResultErrorCode = 0;
            m_strResultErrorDesc = "";

            // A null request, response holder or function version throws ArgumentNullException
            // rather than returning false. The response holder must be a non-null placeholder even
            // though the reply replaces it.
            if (xmlReqMsg == null || xmlResMsg == null || objFuncVer == null) {
                throw new ArgumentNullException();
            } else {
                // A new AppRequest per exchange, built from the current Address, PortNo, UseSsl,
                // user name, password and ExVersion, so property changes apply from the next call.
                var objAppReq = new AppRequest(m_strAddress, m_nPortNo, m_bUseSsl, m_strOpenAPIUserName, m_strOpenAPIPassword, m_objExVersion);
                objAppReq.Timeout = m_nTimeOut;

                // メッセージイベントのリセット
                if (m_evAppRequest != null) {
                    // Reset before sending, so a waiter is released only by this exchange's reply.
                    m_evAppRequest.Reset();
                }

                // 要求データをログ表示
                if (m_dlgtSendRequestMsg != null) {
                    // Logs the request before it goes out, so it is logged even when the send then
                    // fails.
                    m_iInvoke.Invoke(m_dlgtSendRequestMsg, new object[] { xmlReqMsg });
                }

                // OpenAPI電文を送信し、応答を受信
                try {
                    // Replaces xmlResMsg with the reply. Only SdkException is caught here, so an
                    // exception of any other type propagates to the caller.
                    xmlResMsg = objAppReq.Request(strAPIMsgName, 0, 0, xmlReqMsg, objFuncVer);
                } catch (SdkException ex) {
                    // Failures are classified from a WebException: ConnectFailure and Timeout map
                    // to their own codes, any other status and any non-web cause to
                    // CommunicationFailure. The caller gets false, no reply is parsed and the
                    // event is not set.
                    if (ex.GetBaseException().GetType() == typeof(WebException)) {
                        var objWebEx = (WebException)ex.InnerException;
                        switch (objWebEx.Status) {
                            case WebExceptionStatus.ConnectFailure:
                                m_eErrorCode = OpenAPIErrorCode.ConnectFailure;
                                break;
                            case WebExceptionStatus.Timeout:
                                m_eErrorCode = OpenAPIErrorCode.TimeOut;
                                break;
                            default:
                                m_eErrorCode = OpenAPIErrorCode.CommunicationFailure;
                                break;
                        }
                    } else {
                        m_eErrorCode = OpenAPIErrorCode.CommunicationFailure;
                    }

                    return false;
                }

                // 証明書取得
                m_certX509 = objAppReq.Certificate;

                // 応答データをログ表示
                if (m_dlgtRecvResponseMsg != null) {
                    // Logs the reply before its content is checked, so faults and malformed
                    // replies are logged too.
                    m_iInvoke.Invoke(m_dlgtRecvResponseMsg, new object[] { xmlResMsg });
                }

                // メッセージイベントの設定
                if (m_evAppRequest != null) {
                    // Set as soon as a reply arrives, before its content is checked, so a waiter
                    // is released even for faults or malformed replies.
                    m_evAppRequest.Set();
                }

                // 応答データの解析処理
                try {
                    // Any exception in the parsing below, including ArgumentOutOfRangeException
                    // from TransStringToErrCode for an unknown fault name or a non-numeric Code,
                    // ends as InvalidXmlFormat.
                    XmlElement xelDocument = xmlResMsg.DocumentElement;
                    XmlElement xelFaultDetail = null;
                    XmlElement xelFaultResult = null;

                    // A reply whose root element is Fault must contain detail, then Result with
                    // ResultInfo exactly Nack and an ErrorDetails name; that name becomes
                    // ErrorCode and the method returns false whatever it maps to.
                    if (IsValidResponse(MSG_FAULT, xmlResMsg)) // 詳細なエラー情報が格納されているかどうか
				    {
                        // detailを取得
                        if (!GetElementByTag(xelDocument, TAG_DETAIL, ref xelFaultDetail)) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }

                        // Resultを取得
                        if (!GetElementByTag(xelFaultDetail, TAG_RESULT, ref xelFaultResult)) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }

                        // 応答結果信号を取得
                        string strResultInf = "";
                        if (!GetValueByTag(xelFaultResult, TAG_RESULTINF, ref strResultInf)) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }

                        // 応答結果信号の値をチェック
                        if (strResultInf != NACK) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }

                        // エラーコードを取得
                        string strErrInf = "";
                        if (!GetValueByTag(xelFaultResult, TAG_ERRDETAILS, ref strErrInf)) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }

                        // ErrorDetails OpenApiPasswordMismatch, for example, sets ErrorCode to
                        // OpenApiPasswordMismatch and the call returns false.
                        m_eErrorCode = TransStringToErrCode(strErrInf);
                        return false;
                    }

                    // 応答メッセージをチェック
                    XmlElement xmlResult = null;
                    string strResultCode = "";
                    string strResCode = "";
                    string strResDesc = "";

                    // Resultを取得
                    if (!GetElementByTag(xelDocument, TAG_RESULT, ref xmlResult)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // ResultInfを取得
                    if (!GetValueByTag(xmlResult, TAG_RESULTINF, ref strResultCode)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // ResultInfタグが「"1"（has no details）」以外は、機能結果のエラーコードと
                    // 機能結果のエラー詳細情報を取得
                    if (strResultCode != ACK_NUM) {
                        // ErrorDetailsタグを取得
                        if (!GetElementByTag(xmlResult, TAG_ERRINF, ref xelFaultResult)) {
                            // The element fetched is ErrorInfo under Result, and it must contain
                            // exactly one Code and one Description.
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }

                        // Codeタグを取得
                        if (!GetValueByTag(xelFaultResult, TAG_CODE, ref strResCode)) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }

                        // エラーコードを数値に変更
                        m_nResultErrorCode = Convert.ToInt32(strResCode);

                        // Descriptionタグを取得
                        if (!GetValueByTag(xelFaultResult, TAG_DESC, ref strResDesc)) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }

                        // エラー詳細情報を取得
                        m_strResultErrorDesc = strResDesc;
                    }
                } catch (Exception) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // true means the transport worked and the reply is not a fault; whether the device
                // accepted the request is decided by the caller's own ResultInfo check.
                return true;
            }
        }


        /**
        * <summary>
        * xmlタグの値取得
        * </summary>
        * <param name="xmlElem">タグ（XmlElement）</param>
        * <param name="strTagName">タグ名</param>
        * <param name="strValue">取得した文字列の格納先</param>
        * <returns>成功／失敗</returns>
        */
        private bool GetValueByTag(XmlElement xmlElem, string strTagName, ref string strValue) {
            // Looks only at direct children and matches on LocalName. Returns the InnerText of the
            // single match, which joins the text of all its descendants; no match or two or more
            // give false. On a duplicate, strValue already holds the first match's text when false
            // comes back.
            int nCount = 0;

            for (int nIdx = 0; nIdx < xmlElem.ChildNodes.Count; nIdx++) {
                XmlNode xndChild = xmlElem.ChildNodes[nIdx];

                if (xndChild.LocalName == strTagName) {
                    if (nCount > 0) {
                        return false;       // 複数タグが存在
                    }

                    strValue = xndChild.InnerText;
                    nCount++;
                }
            }

            if (nCount <= 0) {
                return false;       // 見つからなかった
            }

            return true;
        }

        /**
        * <summary>
        * xmlタグの値取得
        * </summary>
        * <param name="XmlDoc">ドキュメント</param>
        * <param name="tag">タグ名</param>
        * <param name="value">取得した文字列の格納先</param>
        * <returns>成功／失敗</returns>
        */
        private bool GetValueByTag(XmlDocument XmlDoc, string strTagName, ref string strValue) {
            // Unlike the element overload, GetElementsByTagName searches every descendant at any
            // depth and matches the qualified name, so the tag must occur exactly once in the
            // whole document. Any other count returns false and leaves strValue unchanged.
            XmlElement xelDocument = XmlDoc.DocumentElement;
            XmlNodeList xelNodeLst = xelDocument.GetElementsByTagName(strTagName);

            // タグが存在しない
            if (xelNodeLst.Count != 1) {
                return false;
            }

            // 属性値を取得
            strValue = xelNodeLst.Item(0).InnerText;

            return true;
        }

        /**
        * <summary>
        * xmlタグの要素取得
        * </summary>
        * <param name="XmlParent">親タグ（XmlElement）</param>
        * <param name="strTagName">タグ名</param>
        * <param name="XmlTag">取得した要素の格納先</param>
        * <returns>成功／失敗</returns>
        */
        private bool GetElementByTag(XmlElement xmlParent, string strTagName, ref XmlElement xmlTag) {
            // xmlTag starts null and doubles as the found marker. After a false return it is null
            // when nothing matched, or holds the first match when a second one was found.
            xmlTag = null;

            for (int nIdx = 0; nIdx < xmlParent.ChildNodes.Count; nIdx++) {
                XmlNode xndChild = xmlParent.ChildNodes[nIdx];

                if (xndChild.LocalName == strTagName) {
                    if (xmlTag != null) {
                        return false;       // 複数タグが存在
                    }

                    xmlTag = (XmlElement)xndChild;
                }
            }

            if (xmlTag == null) {
                return false;       // 見つからなかった
            }

            return true;
        }

        /**
        * <summary>
        * 配列構造の要素を取得
        * </summary>
        * <overload>
        * <summary>
        * 配列構造の要素を取得
        * </summary>
        * </overload>
        * <param name="xmlParent">親タグ（XmlElement）</param>
        * <param name="strTagName">タグ名</param>
        * <param name="xmlList">取得した要素の格納先リスト</param>
        * <returns>成功／失敗</returns>
        */
        private int GetArrayElement(XmlElement xmlParent, string strTagName, ref List<XmlElement> xmlList) {
            // Appends every direct child whose LocalName matches, in document order, and returns
            // the list's total count, which includes any entries the list held before the call.
            for (int nIdx = 0; nIdx < xmlParent.ChildNodes.Count; nIdx++) {
                XmlNode xndChild = xmlParent.ChildNodes[nIdx];

                if (xndChild.LocalName == strTagName) {
                    xmlList.Add((XmlElement)xndChild);
                }
            }

            return xmlList.Count;
        }

        /**
        * <summary>
        * 応答マッセージが正常なメッセージかどうかをチェックする
        * </summary>
        * <param name="strCmdName">コマンド名</param>
        * <param name="XmlDoc">応答メッセージ(XMLドキュメント)</param>
        * <returns>TRUE=正常なメッセージ／FALSE=異常なメッセージ</returns>
        */
        private bool IsValidResponse(string strCmdName, XmlDocument XmlDoc) {
            // Re-reads the document's saved text with an XmlTextReader and checks two things in
            // order: the first non-whitespace node is an XML declaration, and the next
            // non-whitespace node is an element named strCmdName. Only the root element is
            // checked, not its content.
            var xdocMemory = new MemoryStream();

            if (XmlDoc == null) {
                return false;
            }

            XmlDoc.Save(xdocMemory);
            xdocMemory.Seek(0, SeekOrigin.Begin);
            var xtrTextReader = new XmlTextReader(xdocMemory);
            // With no resolver the reader does not fetch external resources while re-reading the
            // saved text.
            xtrTextReader.XmlResolver = null;

            try {
                // XMLヘッダチェック
                if (!IsXmlHeader(xtrTextReader)) {
                    return false;
                }
                // 要求コマンドチェック
                if (!SearchXmlSection(xtrTextReader, strCmdName)) {
                    return false;
                }

            } finally {
                // The stream and reader are closed whichever way the checks end, including when
                // one returns false.
                xdocMemory.Seek(0, SeekOrigin.Begin);
                if (xdocMemory != null) {
                    xdocMemory.Close();
                }
                if (xtrTextReader != null) {
                    xtrTextReader.Close();
                }
            }

            return true;
        }

        /**
        * <summary>
        * <?xml?>を判定してXML宣言を解析する
        * </summary>
        * <param name="xmlReader">応答メッセージ(XMLドキュメント)</param>
        * <returns>TRUE=正常なメッセージ／FALSE=異常なメッセージ</returns>
        * <remarks>
        * XmlTextReaderの初期ポジションが、(カレントポジション)が
        * 検索対象のセクションのポインタをさしていること
        * 判定終了後は、メッセージポジションが次のセクションの
        * ポジションになる。
        */
        private bool IsXmlHeader(XmlTextReader xmlReader) {
            // Skips leading whitespace nodes; the node it stops on must be the XML declaration. If
            // the text runs out first, NodeType is None and false is returned. The reader stays on
            // the declaration, ready for SearchXmlSection to continue from there.
            if (xmlReader == null) {
                throw new ArgumentNullException();
            }
            while ((xmlReader.Read()) == true && (xmlReader.NodeType == XmlNodeType.Whitespace)) {
            }

            if (xmlReader.NodeType != XmlNodeType.XmlDeclaration) {
                return false;
            }

            return true;
        }

        /**
        * <summary>
        * XML宣言中に要求があったら戻り値を返す
        * </summary>
        * <param name="xmlReader">応答メッセージ(XMLドキュメント)</param>
        * <param name="strSection">コマンド名</param>
        * <returns>TRUE=正常なメッセージ／FALSE=異常なメッセージ</returns>
        * <remarks>
        * XmlTextReaderの初期ポジションが、(カレントポジション)が
        * 検索対象のセクションのポインタをさしていること
        * 判定終了後は、メッセージポジションが次のセクションの
        * ポジションになる。
        */
        private bool SearchXmlSection(XmlTextReader xmlReader, string strSection) {
            // Reads forward from the declaration past whitespace only, so a comment or processing
            // instruction between the declaration and the root element makes the check fail.
            if (xmlReader == null) {
                throw new ArgumentNullException();
            }
            while ((xmlReader.Read()) == true && (xmlReader.NodeType == XmlNodeType.Whitespace)) {
            }

            if (xmlReader.NodeType != XmlNodeType.Element) {
                return false;
            }

            // Compared by LocalName, so a prefixed root element still matches.
            if (xmlReader.LocalName != strSection) {
                return false;
            }

            return true;
        }
        /**
        * <summary>
        * エラーメッセージを
        * OpenAPIErrorCode型に変換して返す
        * </summary>
        * <param name="strErrMsg">エラーメッセージ</param>
        * <returns>OpenAPIErrorCode型の値</returns>
        */
        private OpenAPIErrorCode TransStringToErrCode(string strErrMsg) {
            // Maps each known ErrorDetails name to the enum member of the same name; matching is
            // exact and case-sensitive. An unknown name throws ArgumentOutOfRangeException, which
            // MessageIO's handler turns into InvalidXmlFormat, so the NoError start value is never
            // returned.
            OpenAPIErrorCode eErrCode = OpenAPIErrorCode.NoError;   // エラーコード

            // エラーメッセージからエラーコードを取得する
            switch (strErrMsg) {
                case "GeneralUnknownRequest":
                    eErrCode = OpenAPIErrorCode.GeneralUnknownRequest;
                    break;
                case "GeneralNotSupportedRequest":
                    eErrCode = OpenAPIErrorCode.GeneralNotSupportedRequest;
                    break;
                case "GeneralTagMissing":
                    eErrCode = OpenAPIErrorCode.GeneralTagMissing;
                    break;
                case "GeneralParserError":
                    eErrCode = OpenAPIErrorCode.GeneralParserError;
                    break;
                case "GeneralNameSpaceMissing":
                    eErrCode = OpenAPIErrorCode.GeneralNameSpaceMissing;
                    break;
                case "GeneralNameSpaceOver":
                    eErrCode = OpenAPIErrorCode.GeneralNameSpaceOver;
                    break;
                case "GeneralNameSpaceStringOver":
                    eErrCode = OpenAPIErrorCode.GeneralNameSpaceStringOver;
                    break;
                case "GeneralIllegalNameSpace":
                    eErrCode = OpenAPIErrorCode.GeneralIllegalNameSpace;
                    break;
                case "GeneralIllegalEncoding":
                    eErrCode = OpenAPIErrorCode.GeneralIllegalEncoding;
                    break;
                case "GeneralIllegalTag":
                    eErrCode = OpenAPIErrorCode.GeneralIllegalTag;
                    break;
                case "GeneralIllegalValue":
                    eErrCode = OpenAPIErrorCode.GeneralIllegalValue;
                    break;
                case "GeneralPrefixStirngOver":
                    eErrCode = OpenAPIErrorCode.GeneralPrefixStirngOver;
                    break;
                case "GeneralXmlError":
                    eErrCode = OpenAPIErrorCode.GeneralXmlError;
                    break;
                case "OpenApiPasswordMismatch":
                    eErrCode = OpenAPIErrorCode.OpenApiPasswordMismatch;
                    break;
                case "OpenApiNotPermittedRequest":
                    eErrCode = OpenAPIErrorCode.OpenApiNotPermittedRequest;
                    break;
                default:
                    // 該当するエラーコードなし
                    throw new ArgumentOutOfRangeException();
            }

            return eErrCode;
        }



        /**
        * <summary>
        * デバイス情報取得
        * <summary>
        * <param name="pDevInfoAll">デバイス情報の格納先の参照ポインタ</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtGetDeviceInfo(ref DeviceInfoAll DevInfoAll) {
            // Sends a request with only the setup function version and copies the optional
            // sections of the reply into DevInfoAll. Each field is first set to an empty or zero
            // default, so an absent section or value leaves that default rather than older data.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";
            string strValue = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtGetDeviceInfoData();

            // AppReqExtGetDeviceInfoメッセージ送受信（送受信にはリトライ機能が付与される）
            if (this.MessageIO(m_objSetupFuncVer, MSG_APPREQEXTGETDEVINF, xdocReqMsg, ref xdocResMsg)) {

                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTGETDEVINF, xdocResMsg)) {
                    // After MessageIO the reply's root must be the matching response name; a reply
                    // rooted at any other element is rejected as InvalidXmlFormat.
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // XMLを解析
                XmlElement xelDocument = xdocResMsg.DocumentElement;
                XmlElement xelGetDeviceInfoResult = null;
                XmlElement xelDeviceInformation = null;
                XmlElement xelOpenAPIInformation = null;
                XmlElement xelOpenAPIVersionInfo = null;
                XmlElement xelNetworkInformation = null;
                XmlElement xelHDD = null;
                XmlElement xelJobLogInformation = null;
                XmlElement xelLogVersion = null;

                // 応答結果要素取得
                if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelGetDeviceInfoResult)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 応答結果信号取得
                if (!GetValueByTag(xelGetDeviceInfoResult, TAG_RESULTINF, ref strResultInf)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 信号は1以外はnackで戻る信号に設定されるので、
                // 1以外の場合はnackと判断する
                if (strResultInf != ACK_NUM) {
                    // A ResultInfo other than 1 returns false while leaving ErrorCode at NoError;
                    // the device's reason is in ResultErrorCode and ResultErrorDesc, which
                    // MessageIO filled from the same reply.
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }

                // Device Information
                DevInfoAll.DevInfo.strProductName = "";
                DevInfoAll.DevInfo.strProductID = "";
                DevInfoAll.DevInfo.strDeviceID = "";
                DevInfoAll.DevInfo.strSerialNo = "";
                if (GetElementByTag(xelDocument, TAG_DEVINF, ref xelDeviceInformation)) {
                    // Each value is optional on its own; a missing ProductName does not prevent
                    // ProductID or the others from being read.
                    if (GetValueByTag(xelDeviceInformation, TAG_PRODUCTNAME, ref strValue)) {
                        DevInfoAll.DevInfo.strProductName = strValue;
                    }

                    if (GetValueByTag(xelDeviceInformation, TAG_PRODUCTID, ref strValue)) {
                        DevInfoAll.DevInfo.strProductID = strValue;
                    }

                    if (GetValueByTag(xelDeviceInformation, TAG_DEVID, ref strValue)) {
                        DevInfoAll.DevInfo.strDeviceID = strValue;
                    }

                    if (GetValueByTag(xelDeviceInformation, TAG_SERIALNO, ref strValue)) {
                        DevInfoAll.DevInfo.strSerialNo = strValue;
                    }
                }

                // OpenAPI Information
                DevInfoAll.OpenAPIInfo.ProtocolVer.nMajor = 0;
                DevInfoAll.OpenAPIInfo.ProtocolVer.nMinor = 0;
                if (GetElementByTag(xelDocument, TAG_OPENAPIINF, ref xelOpenAPIInformation)
                    && GetElementByTag(xelOpenAPIInformation, TAG_PROTOCOLVER, ref xelOpenAPIVersionInfo)) {
                    if (GetValueByTag(xelOpenAPIVersionInfo, TAG_MAJOR, ref strValue)) {
                        // No try surrounds these conversions, so a non-numeric Major or Minor
                        // throws FormatException out of the method instead of returning false.
                        DevInfoAll.OpenAPIInfo.ProtocolVer.nMajor = Convert.ToInt32(strValue);
                    }

                    if (GetValueByTag(xelOpenAPIVersionInfo, TAG_MINOR, ref strValue)) {
                        DevInfoAll.OpenAPIInfo.ProtocolVer.nMinor = Convert.ToInt32(strValue);
                    }
                }

                // Network Information
                DevInfoAll.NetInfo.strMacAddress = "";
                if (GetElementByTag(xelDocument, TAG_NETWORKINF, ref xelNetworkInformation)
                    && GetValueByTag(xelNetworkInformation, TAG_MACADDRESS, ref strValue)) {
                    DevInfoAll.NetInfo.strMacAddress = strValue;
                }

                // HDD
                DevInfoAll.HddInfo.bInstalled = false;
                if (GetElementByTag(xelDocument, TAG_HDD, ref xelHDD)
                    && GetValueByTag(xelHDD, TAG_INSTALLED, ref strValue)) {
                    // An Installed value of 2 means an HDD is present; 1 or any other number gives
                    // false, and non-numeric text throws out of the method.
                    DevInfoAll.HddInfo.bInstalled = (Convert.ToInt32(strValue) == 2) ? true : false;
                }

                // JobLogInformation
                DevInfoAll.JobLogInfo.LogVer.nMajor = 0;
                DevInfoAll.JobLogInfo.LogVer.nMinor = 0;
                // Log version Major and Minor are read only when both JobLogInformation and
                // LogVersion are present; otherwise they stay 0.
                if (GetElementByTag(xelDocument, TAG_JOBLOGINF, ref xelJobLogInformation)
                    && GetElementByTag(xelJobLogInformation, TAG_LOGVER, ref xelLogVersion)) {
                    if (GetValueByTag(xelLogVersion, TAG_MAJOR, ref strValue)) {
                        DevInfoAll.JobLogInfo.LogVer.nMajor = Convert.ToInt32(strValue);
                    }

                    if (GetValueByTag(xelLogVersion, TAG_MINOR, ref strValue)) {
                        DevInfoAll.JobLogInfo.LogVer.nMinor = Convert.ToInt32(strValue);
                    }
                }
            } else {
                return false;
            }

            return true;
        }

        /**
        * <summary>
        * ログイン処理
        * <summary>
        * <param name="strUserName">ユーザ名</param>
        * <param name="strUserPassword">ユーザパスワード</param>
        * <param name="fDevLock">デバイスロック</param>
        * <param name="pstrAuthKey">認証キーの格納先の参照ポインタ</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtLogin(string strUserName, string strUserPassword, bool fDevLock, ref string strAuthKey) {
            // Logs in with a user name and password and returns the AuthKey that logout and the
            // setting requests send back. DeviceLock is sent with true as 1 and false as 2.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtLoginData(strUserName, strUserPassword, fDevLock);
            // AppReqExtLoginメッセージ送受信（送受信にはリトライ機能が付与される）
            if (this.MessageIO(m_objSetupFuncVer, MSG_APPREQEXTLOGIN, xdocReqMsg, ref xdocResMsg)) {
                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTLOGIN, xdocResMsg)) {
                    // The reply must be rooted at the login response name, or InvalidXmlFormat is
                    // reported.
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // XMLを解析
                XmlElement xelDocument = xdocResMsg.DocumentElement;
                XmlElement xelLoginResult = null;
                XmlElement xelOperatorInfomation = null;

                // 応答結果要素取得
                if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelLoginResult)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // 応答結果信号取得
                if (!GetValueByTag(xelLoginResult, TAG_RESULTINF, ref strResultInf)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 信号は1以外はnackで戻る信号が設定されるので、
                // 1以外の場合はnackと判断する
                if (strResultInf != ACK_NUM) {
                    // A rejected login, such as one refused by the device, returns false with
                    // ErrorCode NoError; ResultErrorCode and ResultErrorDesc tell why.
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }
                // Operator Information要素取得
                if (!GetElementByTag(xelDocument, TAG_OPERATORINF, ref xelOperatorInfomation)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 認証キー取得
                if (!GetValueByTag(xelOperatorInfomation, TAG_AUTHKEY, ref strAuthKey)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
            } else {
                return false;
            }
            return true;
        }

        /**
        * <summary>
        * ログアウト処理
        * <summary>
        * <param name="strAuthKey">認証キー</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtLogout(string strAuthKey) {
            // Ends the session named by strAuthKey; success means only an ack in ResultInfo, and
            // no other part of the reply is read.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtLogoutData(strAuthKey);
            // AppReqExtLogoutメッセージ送受信（送受信にはリトライ機能が付与される）
            if (this.MessageIO(m_objSetupFuncVer, MSG_APPREQEXTLOGOUT, xdocReqMsg, ref xdocResMsg)) {
                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTLOGOUT, xdocResMsg)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // XMLを解析
                XmlElement xelDocument = xdocResMsg.DocumentElement;
                XmlElement xelLogoutResult = null;

                // 応答結果要素取得
                if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelLogoutResult)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 応答結果信号取得
                if (!GetValueByTag(xelLogoutResult, TAG_RESULTINF, ref strResultInf)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 信号は1以外はnackで戻る信号が設定されるので、
                // 1以外の場合はnackと判断する
                if (strResultInf != ACK_NUM) {
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }
            } else {
                return false;
            }
            return true;
        }

        /**
        * <summary>
        * アプリケーション登録
        * <summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="objAppRegInfo">アプリケーション管理情報</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtSetApplication(string strAuthKey, ref AppRegInfo objAppRegInfo) {
			// Passes the nAppNo field by reference, so the number the device assigns is written
			// straight back into objAppRegInfo.
			return AppReqExtSetApplication(strAuthKey, objAppRegInfo.nRegType, objAppRegInfo.strAppName, objAppRegInfo.strAppId, objAppRegInfo.strAppNode, ref objAppRegInfo.nAppNo);
        }

        /**
        * <summary>
        * アプリケーション登録
        * <summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="nRegType">アプリケーション登録処理の種別</param>
        * <param name="strAppName">アプリケーションの名称</param>
        * <param name="strAppId">アプリケーションのユニークID</param>
        * <param name="strAppNode">アプリケーションのノード情報</param>
        * <param name="pnAppNo">アプリケーション登録情報（アプリケーションに固有の番号）の参照ポインタ</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtSetApplication(string strAuthKey, int nRegType, string strAppName
            , string strAppId, string strAppNode, ref int nAppNo) {

            // nAppNo goes out in the request, unless the type is automatic, and is replaced by the
            // No the device returns. The setup version heads the request and goes to MessageIO,
            // while the job management version is embedded in ApplicationRegistration.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";
            string strValue = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtSetApplicationData(strAuthKey, nRegType, strAppName
                , strAppId, strAppNode, nAppNo, m_objJobMngFuncVer);

            // AppReqExtSetApplicationメッセージ送受信（送受信にはリトライ機能が付与される）
            if (this.MessageIO(m_objSetupFuncVer, MSG_APPREQEXTSETAPP, xdocReqMsg, ref xdocResMsg)) {

                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTSETAPP, xdocResMsg)) {
                    // The reply must be rooted at the set-application response name, or
                    // InvalidXmlFormat is reported.
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // XMLを解析
                XmlElement xelDocument = xdocResMsg.DocumentElement;
                XmlElement xelSetAppResult = null;
                XmlElement xelAppRegInfo = null;

                // 応答結果要素取得
                if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelSetAppResult)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 応答結果信号取得
                if (!GetValueByTag(xelSetAppResult, TAG_RESULTINF, ref strResultInf)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 信号は1以外はnackで戻る信号が設定されるので、
                // 1以外の場合はnackと判断する
                if (strResultInf != ACK_NUM) {
                    // Rejection by the device returns false with ErrorCode NoError, leaving nAppNo
                    // unchanged.
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }

                // Application Registration要素取得
                if (!GetElementByTag(xelDocument, TAG_APPREGISTRATION, ref xelAppRegInfo)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // AppNo取得
                if (!GetValueByTag(xelAppRegInfo, TAG_NO, ref strValue)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // Reached only after an ack. No try surrounds this parse, so a non-numeric No
                // throws FormatException out of the method.
                nAppNo = Convert.ToInt32(strValue);
            } else {
                return false;
            }
            return true;
        }


        /**
        * <summary>
        * アプリケーション登録解除処理
        * <summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtDeleteApplication(string strAuthKey, int nAppNo) {
            // Removes the registration with number nAppNo. Success needs an ack and also an
            // ApplicationRegistration containing a No in the reply.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";
            string strValue = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtDeleteApplicationData(strAuthKey, nAppNo);

            // AppResExtDeleteApplicationメッセージ送受信（送受信にはリトライ機能が付与される）
            if (this.MessageIO(m_objSetupFuncVer, MSG_APPREQEXTDELAPP, xdocReqMsg, ref xdocResMsg)) {

                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTDELAPP, xdocResMsg)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // XMLを解析
                XmlElement xelDocument = xdocResMsg.DocumentElement;
                XmlElement xelDeleteAppResult = null;
                XmlElement xelAppRegInfo = null;

                // 応答結果要素取得
                if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelDeleteAppResult)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 応答結果信号取得
                if (!GetValueByTag(xelDeleteAppResult, TAG_RESULTINF, ref strResultInf)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 信号は1以外はnackで戻る信号を設定されるので、
                // 1以外の場合はnackと判断する
                if (strResultInf != ACK_NUM) {
                    // A rejected delete returns false with ErrorCode NoError; the reason is in
                    // ResultErrorCode and ResultErrorDesc.
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }

                // Application Registration要素取得
                if (!GetElementByTag(xelDocument, TAG_APPREGISTRATION, ref xelAppRegInfo)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // AppNo取得
                if (!GetValueByTag(xelAppRegInfo, TAG_NO, ref strValue)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
            } else {
                return false;
            }
            return true;
        }

		/**
        * <summary>
        * 配置済みアプリ一覧取得
        * </summary>
        * <param name="lstAppList">アプリ一覧の格納先リスト</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtGetApplicationList(List<AppList> lstAppList) {
            // Sends no AuthKey and appends one AppList per registered application to the caller's
            // list, which is never cleared first.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";
            string strValue = "";
            int nArraySize = 0;

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtGetApplicationListData();

            // AppReqExtGetApplicationListメッセージ送受信
            if (this.MessageIO(m_objSetupFuncVer, MSG_APPREQEXTGETAPPLIST, xdocReqMsg, ref xdocResMsg)) {

                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTGETAPPLIST, xdocResMsg)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // Everything after the root check runs inside this try, so non-numeric or
                // out-of-range numbers end as InvalidXmlFormat rather than escaping.
                try {
                    // XMLを解析
                    XmlElement xelDocument = xdocResMsg.DocumentElement;
                    XmlElement xelAppListResult = null;
                    XmlElement xelAppRegList = null;
                    XmlElement xelFuncVersion = null;

                    List<XmlElement> lstAppRegInfo = new List<XmlElement>();

                    // 応答結果要素取得
                    if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelAppListResult)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 応答結果信号取得
                    if (!GetValueByTag(xelAppListResult, TAG_RESULTINF, ref strResultInf)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 信号は1以外はnackで戻る信号を設定されるので、
                    // 1以外の場合はnackと判断する
                    if (strResultInf != ACK_NUM) {
                        m_eErrorCode = OpenAPIErrorCode.NoError;
                        return false;
                    }

                    // Application Registration List要素取得
                    if (!GetElementByTag(xelDocument, TAG_APPREGISTRATIONLST, ref xelAppRegList)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // ArraySize取得
                    if (!GetValueByTag(xelAppRegList, TAG_ARRAYSIZE, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // ArraySize states how many entries the device claims; the loop trusts it
                    // instead of the element count.
                    nArraySize = Convert.ToInt32(strValue);

                    // Zero or a negative ArraySize returns true with nothing added. Otherwise at
                    // least that many ApplicationRegistration children must exist: ArraySize 3
                    // with two elements fails, while ArraySize 2 with three elements reads the
                    // first two and ignores the third.
                    if (nArraySize > 0) {
                        if (GetArrayElement(xelAppRegList, TAG_APPREGISTRATION, ref lstAppRegInfo) < nArraySize) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }

                        for (int i = 0; i < nArraySize; i++) {
                            XmlElement xelAppRegInfo = lstAppRegInfo[i];
                            // A fresh AppList per entry, so each list item is a separate object.
                            AppList objAppList = new AppList();

                            // Name取得
                            if (!GetValueByTag(xelAppRegInfo, TAG_NAME, ref strValue)) {
                                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                                return false;
                            }

                            objAppList.strAppName = strValue;

                            // AppNo取得
                            if (!GetValueByTag(xelAppRegInfo, TAG_NO, ref strValue)) {
                                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                                return false;
                            }

                            objAppList.nAppNo = Convert.ToInt32(strValue);

                            // Function Version要素取得
                            objAppList.objFuncVersion = new FunctionVersion();
                            if (!GetElementByTag(xelAppRegInfo, TAG_FUNCVERSION, ref xelFuncVersion)) {
                                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                                return false;
                            }

                            // Application Type取得
                            if (!GetValueByTag(xelFuncVersion, TAG_APPTYPE, ref strValue)) {
                                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                                return false;
                            }                         
                            objAppList.objFuncVersion.ApplicationType = Convert.ToInt32(strValue);

                            // Major取得
                            if (!GetValueByTag(xelFuncVersion, TAG_MAJOR, ref strValue)) {
                                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                                return false;
                            }
                            // Convert.ToInt16 overflows on values such as 40000, and the handler
                            // reports InvalidXmlFormat.
                            objAppList.objFuncVersion.Major = Convert.ToInt16(strValue);

                            // Minor取得
                            if (!GetValueByTag(xelFuncVersion, TAG_MINOR, ref strValue)) {
                                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                                return false;
                            }
                            objAppList.objFuncVersion.Minor = Convert.ToInt16(strValue);

                            // Special取得
                            if (!GetValueByTag(xelFuncVersion, TAG_SPECIAL, ref strValue)) {
                                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                                return false;
                            }
                            objAppList.objFuncVersion.Special = strValue;

                            // Entries are appended as each one is completed, so a failure on a
                            // later entry leaves the earlier ones in the caller's list.
                            lstAppList.Add(objAppList);
                        }
                    }
                } catch (Exception) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
            } else {
                return false;
            }
            return true;
        }


        /**
        * <summary>
        * アプリケーションの詳細設定
        * <summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <param name="objDetailSetting">詳細設定情報</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtSetApplicationDetails(string strAuthKey, int nAppNo, DetailSetting objDetailSetting) {
            // bEnableNotify from DetailSetting becomes the near-full notification flag of the
            // request.
            return AppReqExtSetApplicationDetails(strAuthKey, nAppNo, objDetailSetting.strNotifyAddress, objDetailSetting.nNotifyPortNo, objDetailSetting.bNotifyUseSsl, objDetailSetting.nNotifyTimeOut, objDetailSetting.bEnableNotify);
        }

        /**
        * <summary>
        * アプリケーションの詳細設定
        * <summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <param name="strNotifyAddress">ジョブログ情報を通知する先のIP アドレス</param>
        * <param name="nNotifyPortNo">ジョブログ情報を通知する先のポート番号</param>
        * <param name="bNotifyUseSsl">SSL 設定の有効／無効</param>
        * <param name="nNotifyTimeOut">通知処理のタイムアウト時間</param>
        * <param name="bNearFullNotify">ジョブログファイルのニアフル通知の有効／無効</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtSetApplicationDetails(string strAuthKey, int nAppNo,
            string strNotifyAddress, int nNotifyPortNo, bool bNotifyUseSsl, int nNotifyTimeOut, bool bNearFullNotify) {
            // Success means only that the device acknowledged the new notification settings;
            // nothing else in the reply is read.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtSetApplicationDetailsData(strAuthKey, nAppNo, strNotifyAddress, nNotifyPortNo, bNotifyUseSsl, nNotifyTimeOut, bNearFullNotify);

            // AppReqExtSetApplicationDetails送受信
            if (this.MessageIO(m_objSetupFuncVer, MSG_APPREQEXTSETAPPDETAILS, xdocReqMsg, ref xdocResMsg)) {
                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTSETAPPDETAILS, xdocResMsg)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                try {
                    // XMLを解析
                    XmlElement xelDocument = xdocResMsg.DocumentElement;
                    XmlElement xelSetAppDetailResult = null;

                    // 応答結果要素取得
                    if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelSetAppDetailResult)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 応答結果信号取得
                    if (!GetValueByTag(xelSetAppDetailResult, TAG_RESULTINF, ref strResultInf)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 信号は1以外はnackで戻る信号が設定されるので、
                    // 1以外の場合はnackと判断する
                    if (strResultInf != ACK_NUM) {
                        m_eErrorCode = OpenAPIErrorCode.NoError;
                        return false;
                    }
                } catch (Exception) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
            } else {
                return false;
            }
            return true;
        }

        /**
        * <summary>
        * アプリケーションの詳細設定取得
        * <summary>
        * <param name="strAppId">アプリケーションのユニークID</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <param name="objAppDetails">アプリケーション詳細局面情報の参照ポインタ</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtGetApplicationDetails(string strAppId, int nAppNo, ref AppDetails objAppDetails) {
            // Sends no AuthKey; the application is identified by ID and number. objAppDetails is
            // filled step by step, so a failure part way leaves the fields read so far already
            // changed.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";
            string strValue = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtGetApplicationDetailsData(strAppId, nAppNo);

            // AppReqExtGetApplicationDetails送受信
            if (this.MessageIO(m_objSetupFuncVer, MSG_APPREQEXTGETAPPDETAILS, xdocReqMsg, ref xdocResMsg)) {
                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTGETAPPDETAILS, xdocResMsg)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                try {
                    // XMLを解析
                    XmlElement xelDocument = xdocResMsg.DocumentElement;
                    XmlElement xelGetAppDetailResult = null;
                    XmlElement xelAppResInfInfo = null;
                    XmlElement xelDetailSetting = null;
                    XmlElement xelJobLog = null;
                    XmlElement xelOpenAPIProtocolSetting = null;
                    XmlElement xelPrimarySetting = null;
                    XmlElement xelSslSetting = null;
                    XmlElement xelNearFullSetting = null;

                    // 応答結果要素取得
                    if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelGetAppDetailResult)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 応答結果信号取得
                    if (!GetValueByTag(xelGetAppDetailResult, TAG_RESULTINF, ref strResultInf)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 信号は1以外はnackで戻る信号が設定されるので、
                    // 1以外の場合はnackと判断する
                    if (strResultInf != ACK_NUM) {
                        m_eErrorCode = OpenAPIErrorCode.NoError;
                        return false;
                    }

                    // nRegType and strAppId are cleared rather than read, because only Name, Node
                    // and No are taken from the reply's ApplicationRegistration.
                    objAppDetails.objAppRegInfo.nRegType = 0;
                    objAppDetails.objAppRegInfo.strAppId = "";

                    // Application Registration要素取得
                    if (!GetElementByTag(xelDocument, TAG_APPREGISTRATION, ref xelAppResInfInfo)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Name取得
                    if (!GetValueByTag(xelAppResInfInfo, TAG_NAME, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    objAppDetails.objAppRegInfo.strAppName = strValue;
                    // Node取得
                    if (!GetValueByTag(xelAppResInfInfo, TAG_NODE, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    objAppDetails.objAppRegInfo.strAppNode = strValue;
                    // App No取得
                    if (!GetValueByTag(xelAppResInfInfo, TAG_NO, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    objAppDetails.objAppRegInfo.nAppNo = Convert.ToInt32(strValue);

                    // Detail Setting要素取得
                    if (!GetElementByTag(xelDocument, TAG_DETAILSETTING, ref xelDetailSetting)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // JobLog要素取得
                    if (!GetElementByTag(xelDetailSetting, TAG_JOBLOG, ref xelJobLog)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // OpenAPI Protocol Setting要素取得
                    if (!GetElementByTag(xelJobLog, TAG_OPENAPIPROTOCOLSETTING, ref xelOpenAPIProtocolSetting)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // Primary Setting要素取得
                    if (!GetElementByTag(xelOpenAPIProtocolSetting, TAG_PRIMARYSETTING, ref xelPrimarySetting)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Address取得
                    if (!GetValueByTag(xelPrimarySetting, TAG_ADDRESS, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // The notification target comes from the PrimarySetting nested under
                    // DetailSetting, JobLog and OpenAPIProtocolSetting, the same path
                    // CreateStructDetailSetting writes.
                    objAppDetails.objDetailSetting.strNotifyAddress = strValue;
                    // Port No取得
                    if (!GetValueByTag(xelPrimarySetting, TAG_PORTNO, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    objAppDetails.objDetailSetting.nNotifyPortNo = Convert.ToInt32(strValue);

                    // SSL setting要素取得
                    if (!GetElementByTag(xelPrimarySetting, TAG_SSLSETTING, ref xelSslSetting)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Enable(SSL) 取得
                    if (!GetValueByTag(xelSslSetting, TAG_ENABLE, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Enable 2 means SSL is used for notifications; 1 or any other number gives
                    // false.
                    objAppDetails.objDetailSetting.bNotifyUseSsl = (Convert.ToInt32(strValue) == 2) ? true : false;

                    // Timeout(ms) 取得
                    if (!GetValueByTag(xelPrimarySetting, TAG_TIMEOUT, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // The timeout number is stored as given, with no unit conversion.
                    objAppDetails.objDetailSetting.nNotifyTimeOut = Convert.ToInt32(strValue);

                    // Enable(Near Full) 取得
                    // Near Full Setting要素取得
                    if (!GetElementByTag(xelJobLog, TAG_NEARFULLSETTING, ref xelNearFullSetting)) {
                        // NearFullSetting sits under JobLog beside OpenAPIProtocolSetting, not
                        // under PrimarySetting.
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    if (!GetValueByTag(xelNearFullSetting, TAG_ENABLE, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Enable 2 turns near-full notification on; any other number gives false.
                    objAppDetails.objDetailSetting.bEnableNotify = (Convert.ToInt32(strValue) == 2) ? true : false;

                } catch (Exception) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
            } else {
                return false;
            }
            return true;
        }

        /**
        * <summary>
        * デバイス設定情報変更（ジョブログ設定変更）
        * <summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="bEnableLog">ジョブログの有効／無効</param>
        * <param name="nOperation">動作モード（ジョブログの強制動作モード）の有効／無効</param>
        * <param name="bEnableTotalLog">ジョブログ対象機能の有効／無効(ジョブログの総合動作ログ)</param>
        * <param name="bEnableAccountLog">ジョブログ対象機能の有効／無効(ジョブログのアカウント管理動作ログ)</param>
        * <param name="bEnableAuditLog">ジョブログ対象機能の有効／無効(ジョブログのセキュリティ設定変更ログ)</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtSetDeviceSetting(string strAuthKey, DeviceSetting objDevSetting) {
            // Unpacks DeviceSetting into the overload that builds the JobLog structure.
            return AppReqExtSetDeviceSetting(strAuthKey, objDevSetting.bEnableLog, objDevSetting.nOperation, 
                objDevSetting.bEnableTotalLog, objDevSetting.bEnableAccountLog, objDevSetting.bEnableAuditLog);
        }

        /**
        * <summary>
        * デバイス設定情報変更（ジョブログ設定変更）
        * <summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="bEnableLog">ジョブログの有効／無効</param>
        * <param name="nOperation">動作モード（ジョブログの強制動作モード）の有効／無効</param>
        * <param name="bEnableTotalLog">ジョブログ対象機能の有効／無効(ジョブログの総合動作ログ)</param>
        * <param name="bEnableAccountLog">ジョブログ対象機能の有効／無効(ジョブログのアカウント管理動作ログ)</param>
        * <param name="bEnableAuditLog">ジョブログ対象機能の有効／無効(ジョブログのセキュリティ設定変更ログ)</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtSetDeviceSetting(string strAuthKey, 
            bool bEnableLog, int nOperation, bool bEnableTotalLog, bool bEnableAccountLog, bool bEnableAuditLog) {
            // Success means only an ack; the reply carries nothing else that is read.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtSetDeviceSettingData(strAuthKey, bEnableLog, nOperation, bEnableTotalLog, bEnableAccountLog, bEnableAuditLog);

            // AppReqExtSetDeviceSetting送受信
            if (this.MessageIO(m_objSetupFuncVer, MSG_APPREQEXTSETDEVSETTING, xdocReqMsg, ref xdocResMsg)) {
                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTSETDEVSETTING, xdocResMsg)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                try {
                    // XMLを解析
                    XmlElement xelDocument = xdocResMsg.DocumentElement;
                    XmlElement xelSetDevSetResult = null;

                    // 応答結果要素取得
                    if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelSetDevSetResult)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 応答結果信号取得
                    if (!GetValueByTag(xelSetDevSetResult, TAG_RESULTINF, ref strResultInf)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 信号は1以外はnackで戻る信号が設定されるので、
                    // 1以外の場合はnackと判断する
                    if (strResultInf != ACK_NUM) {
                        m_eErrorCode = OpenAPIErrorCode.NoError;
                        return false;
                    }
                } catch (Exception) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
            } else {
                return false;
            }
            return true;
        }

        /**
        * <summary>
        * デバイス設定情報取得（ジョブログ設定取得）
        * </summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="objDetailSetting">デバイス設定情報の参照ポインタ</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtGetDeviceSetting(string strAuthKey, ref DeviceSetting objDevSetting) {
            // Passes the DeviceSetting fields by reference, so the values read from the reply land
            // directly in objDevSetting.
            return AppReqExtGetDeviceSetting(strAuthKey, ref objDevSetting.bEnableLog, ref objDevSetting.nOperation, 
                ref objDevSetting.bEnableTotalLog, ref objDevSetting.bEnableAccountLog, ref objDevSetting.bEnableAuditLog);
        }

        /**
        * <summary>
        * デバイス設定情報取得（ジョブログ設定取得）
        * <summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="bEnableLog">ジョブログの有効／無効</param>
        * <param name="nOperation">動作モード（ジョブログの強制動作モード）の有効／無効</param>
        * <param name="bEnableTotalLog">ジョブログ対象機能の有効／無効(ジョブログの総合動作ログ)</param>
        * <param name="bEnableAccountLog">ジョブログ対象機能の有効／無効(ジョブログのアカウント管理動作ログ)</param>
        * <param name="bEnableAuditLog">ジョブログ対象機能の有効／無効(ジョブログのセキュリティ設定変更ログ)</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtGetDeviceSetting(string strAuthKey,
            ref bool bEnableLog, ref int nOperation, ref bool bEnableTotalLog, ref bool bEnableAccountLog, ref bool bEnableAuditLog) {
            // Each ref output is written as soon as its value is read, so a later failure leaves
            // the earlier outputs already changed.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";
            string strValue = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtGetDeviceSettingData(strAuthKey);

            // AppReqExtGetDeviceSetting送受信
            if (this.MessageIO(m_objSetupFuncVer, MSG_APPREQEXTGETDEVSETTING, xdocReqMsg, ref xdocResMsg)) {
                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTGETDEVSETTING, xdocResMsg)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                try {
                    // XMLを解析
                    XmlElement xelDocument = xdocResMsg.DocumentElement;
                    XmlElement xelGetSetDevResult = null;
                    XmlElement xelJobLog = null;
                    XmlElement xelFullSetting = null;
                    XmlElement xelObtainInfo = null;
                    XmlElement xelJobLogFunc = null;

                    // 応答結果要素取得
                    if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelGetSetDevResult)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 応答結果信号取得
                    if (!GetValueByTag(xelGetSetDevResult, TAG_RESULTINF, ref strResultInf)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 信号は1以外はnackで戻る信号が設定されるので、
                    // 1以外の場合はnackと判断する
                    if (strResultInf != ACK_NUM) {
                        m_eErrorCode = OpenAPIErrorCode.NoError;
                        return false;
                    }

                    // JobLog要素取得
                    if (!GetElementByTag(xelDocument, TAG_JOBLOG, ref xelJobLog)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Enable取得
                    if (!GetValueByTag(xelJobLog, TAG_ENABLE, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Enable 2 means job logging is on; 1 or any other number gives false.
                    bEnableLog = (Convert.ToInt32(strValue) == 2) ? true : false;

                    // Full Setting要素取得
                    if (!GetElementByTag(xelJobLog, TAG_FULLSETTING, ref xelFullSetting)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Operation取得
                    if (!GetValueByTag(xelFullSetting, TAG_OPERATION, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Operation is returned as the raw number, not mapped to a flag.
                    nOperation = Convert.ToInt32(strValue);

                    // JobLog function要素取得
                    if (!GetElementByTag(xelJobLog, TAG_JOBLOGFUNC, ref xelJobLogFunc)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // Obtain info要素取得
                    if (!GetElementByTag(xelJobLogFunc, TAG_OBTAININF, ref xelObtainInfo)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Total取得
                    if (!GetValueByTag(xelObtainInfo, TAG_TOTAL, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Total, Account and Audit each use 2 for on and any other number for off.
                    bEnableTotalLog = (Convert.ToInt32(strValue) == 2) ? true : false;

                    // Account取得
                    if (!GetValueByTag(xelObtainInfo, TAG_ACCOUNT, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    bEnableAccountLog = (Convert.ToInt32(strValue) == 2) ? true : false;

                    // Audit取得
                    if (!GetValueByTag(xelObtainInfo, TAG_AUDIT, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    bEnableAuditLog = (Convert.ToInt32(strValue) == 2) ? true : false;
                } catch (Exception) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
            } else {
                return false;
            }
            return true;
        }

        /**
        * <summary>
        * ジョブログファイルの生成要求
        * <summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="strAppId">アプリケーションのユニークID</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtCreateLogFile(string strAuthKey, string strAppId, int nAppNo) {
            // Uses the job management function version for both the request body and MessageIO.
            // Success means only an ack; AppReqExtConfirm reports LogFileInfo once State is
            // Created.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtCreateLogFileData(strAuthKey, strAppId, nAppNo);

            // AppReqExtCreateLogFile送受信
            if (this.MessageIO(m_objJobMngFuncVer, MSG_APPREQEXTCREATELOGFILE, xdocReqMsg, ref xdocResMsg)) {
                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTCREATELOGFILE, xdocResMsg)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                try {
                    // XMLを解析
                    XmlElement xelDocument = xdocResMsg.DocumentElement;
                    XmlElement xelCreateLogFileResult = null;

                    // 応答結果要素取得
                    if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelCreateLogFileResult)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 応答結果信号取得
                    if (!GetValueByTag(xelCreateLogFileResult, TAG_RESULTINF, ref strResultInf)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 信号は1以外はnackで戻る信号が設定されるので、
                    // 1以外の場合はnackと判断する
                    if (strResultInf != ACK_NUM) {
                        m_eErrorCode = OpenAPIErrorCode.NoError;
                        return false;
                    }
                } catch (Exception) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
            } else {
                return false;
            }
            return true;
        }

        /**
        * <summary>
        * アプリケーション状態／進捗率取得
        * <summary>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <param name="nItem">Item設定値（1：アプリケーション状態／進捗率取得，2：ジョブログファイル情報取得，3：全ジョブログステータス取得）</param>
        * <param name="objLogInfo">ログ情報の格納先の参照ポインタ</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtConfirm(int nAppNo, int nItem, ref LogInfo objLogInfo) {
            // Asks for the item selected by nItem and fills objLogInfo. State is always required,
            // ProgressRate only in the Creating or Created states, and file information only when
            // Created.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";
            string strValue = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtConfirmData(nAppNo, nItem);

            // AppReqExtConfirm送受信
            if (this.MessageIO(m_objJobMngFuncVer, MSG_APPREQEXTCONFIRM, xdocReqMsg, ref xdocResMsg)) {
                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTCONFIRM, xdocResMsg)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                try {
                    // XMLを解析
                    XmlElement xelDocument = xdocResMsg.DocumentElement;
                    XmlElement xelConfirmResult = null;
                    XmlElement xelJobLogStatus = null;
                    XmlElement xelLogFileInfo = null;
                    XmlElement xelFilePath = null;
                    XmlElement xelV4Path = null;
                    XmlElement xelV6Path = null;

                    // 応答結果要素取得
                    if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelConfirmResult)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 応答結果信号取得
                    if (!GetValueByTag(xelConfirmResult, TAG_RESULTINF, ref strResultInf)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 信号は1以外はnackで戻る信号が設定されるので、
                    // 1以外の場合はnackと判断する
                    if (strResultInf != ACK_NUM) {
                        m_eErrorCode = OpenAPIErrorCode.NoError;
                        return false;
                    }

                    // Sentinels of -1 and empty strings mark values the reply did not supply,
                    // since most of them are read only in certain states.
                    objLogInfo.nState = -1;
                    objLogInfo.nProgressRate = -1;
                    objLogInfo.strV4Address = "";
                    objLogInfo.strV6GlobalAddress = "";
                    objLogInfo.strV6LocalAddress = "";
                    objLogInfo.nOverWrite = -1;
                    objLogInfo.nFileState = -1;

                    // JobLogStatus要素取得
                    if (!GetElementByTag(xelDocument, TAG_JOBLOGSTATUS, ref xelJobLogStatus)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // State取得
                    if (!GetValueByTag(xelJobLogStatus, TAG_STATE, ref strValue)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    objLogInfo.nState = Convert.ToInt32(strValue);

                    // Creating and Created both carry a ProgressRate; any other State leaves
                    // nProgressRate at -1.
                    switch (objLogInfo.nState) {
                        case (int)LogState.Creating:
                        case (int)LogState.Created:
                            // ProgressRate取得
                            if (!GetValueByTag(xelJobLogStatus, TAG_PROGRESSRATE, ref strValue)) {
                                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                                return false;
                            }
                            objLogInfo.nProgressRate = Convert.ToInt32(strValue);
                            break;
                        default:
                            break;
                    }

                    // Only the Created state carries LogFileInfo, whose FilePath must exist even
                    // though its V4Path and V6Path parts are optional.
                    if (objLogInfo.nState == (int)LogState.Created) {   // Exporting
                        // LogFileInfo要素取得
                        if (!GetElementByTag(xelDocument, TAG_LOGFILEINF, ref xelLogFileInfo)) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }
                        // FilePath要素取得
                        if (!GetElementByTag(xelLogFileInfo, TAG_FILEPATH, ref xelFilePath)) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }
                        // V4Path取得
                        if (GetElementByTag(xelFilePath, TAG_V4PATH, ref xelV4Path)
                                && GetValueByTag(xelV4Path, TAG_V4ADDRESS, ref strValue)) {
                            objLogInfo.strV4Address = strValue;
                        }

                        // V6Path取得
                        if (GetElementByTag(xelFilePath, TAG_V6PATH, ref xelV6Path)) {
                            if (GetValueByTag(xelV6Path, TAG_GLOBALADDRESS, ref strValue)) {
                                objLogInfo.strV6GlobalAddress = strValue;
                            }

                            if (GetValueByTag(xelV6Path, TAG_LOCALADDRESS, ref strValue)) {
                                objLogInfo.strV6LocalAddress = strValue;
                            }
                        }

                        // OverWrite取得
                        if (!GetValueByTag(xelLogFileInfo, TAG_OVERWRITE, ref strValue)) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }
                        // OverWrite and FileState are required whenever State is Created.
                        objLogInfo.nOverWrite = Convert.ToInt32(strValue);

                        // FileState取得
                        if (!GetValueByTag(xelLogFileInfo, TAG_FILESTATE, ref strValue)) {
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }
                        objLogInfo.nFileState = Convert.ToInt32(strValue);
                    }
                } catch (Exception) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
            } else {
                return false;
            }

            return true;
        }

        /**
        * <summary>
        * ジョブログファイル取得要求の通知
        * <summary>
        * <param name="strAuthKey">認証キー</param>
        * <param name="strAppId">アプリケーションのユニークID</param>
        * <param name="nAppNo">アプリケーション登録情報（アプリケーションに固有の番号）</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool AppReqExtNotifyGetLogFile(string strAuthKey, string strAppId, int nAppNo) {
            // Uses the job management function version for both the request body and MessageIO.
            // Success means only an ack from the device.
            var xdocReqMsg = new XmlDocument();
            var xdocResMsg = new XmlDocument();
            string strResultInf = "";

            // 要求データ作成
            xdocReqMsg = this.CreateAppReqExtNotifyGetLogFileData(strAuthKey, strAppId, nAppNo);

            // AppReqExtNotifyGetLogFile送受信
            if (this.MessageIO(m_objJobMngFuncVer, MSG_APPREQEXTNOTIFYGETLOGFILE, xdocReqMsg, ref xdocResMsg)) {
                // 応答メッセージをチェック
                if (!this.IsValidResponse(MSG_APPRESEXTNOTIFYGETLOGFILE, xdocResMsg)) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                try {
                    // XMLを解析
                    XmlElement xelDocument = xdocResMsg.DocumentElement;
                    XmlElement xelGetLogFileResult = null;

                    // 応答結果要素取得
                    if (!GetElementByTag(xelDocument, TAG_RESULT, ref xelGetLogFileResult)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 応答結果信号取得
                    if (!GetValueByTag(xelGetLogFileResult, TAG_RESULTINF, ref strResultInf)) {
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 信号は1以外はnackで戻る信号が設定されるので、
                    // 1以外の場合はnackと判断する
                    if (strResultInf != ACK_NUM) {
                        m_eErrorCode = OpenAPIErrorCode.NoError;
                        return false;
                    }
                } catch (Exception) {
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
            } else {
                return false;
            }

            return true;
        }

        /**
        * <summary>
        * ジョブログファイル取得
        * </summary>
        * <param name="strUserName">ユーザ名</param>
        * <param name="strPassword">パスワード</param>
        * <param name="strSrcLogFilePath">ジョブログファイル情報</param>
        * <param name="strDstLogFilePath">ローカルドライブのジョブログファイルパス</param>
        * <param name="dlgtDownLogFile">ジョブログファイル取得デリゲート</param>
        * <param name="pbConnectError">接続エラー発生有無の格納先の参照ポインタ</param>
        * <param name="pbCanceled">取得処理の中止発生有無の格納先の参照ポインタ</param>
        * <returns>True=正常終了／False=異常終了</returns>
        */
        public bool DownloadLogFile(string strUserName, string strPassword, string strSrcLogFilePath, string strDstLogFilePath,
            delegateDownloadLogFile dlgtDownLogFile, ref bool bConnectError, ref bool bCanceled) {

            // Streams the file from strSrcLogFilePath to strDstLogFilePath in 10240-byte chunks,
            // calling dlgtDownLogFile with a percentage before each chunk and once more at the
            // end. The callback returning false cancels the download. bConnectError and bCanceled
            // tell the caller why the result came out as it did.
            WebClient webClient = null;
            System.IO.Stream s = null;
            System.IO.BinaryReader br = null;
            System.IO.BinaryWriter bw = null;

            // Both outputs are reset first, so they never carry values from an earlier call.
            bConnectError = false;
            bCanceled = false;
            try {
                try {
                    webClient = new WebClient();
                    // Credentials come from the given user name and password; WebClient presents
                    // them when the server asks for authentication.
                    webClient.Credentials = new NetworkCredential(strUserName, strPassword, "Digest");
                    long total_read_byte = 0;   // 読み込んだ総バイト数
                    long file_size = 0;         // ファイルサイズ

                    // An HTTP error status here arrives as a WebException with status
                    // ProtocolError, which is reported through bConnectError.
                    s = webClient.OpenRead(strSrcLogFilePath);
                    br = new System.IO.BinaryReader(s);
                    // FileMode.Create overwrites any existing file, so a failed or canceled
                    // download leaves a partial file at the destination.
                    bw = new System.IO.BinaryWriter(System.IO.File.Open(strDstLogFilePath, System.IO.FileMode.Create));

                    // レスポンスヘッダからファイルサイズを取得
                    WebHeaderCollection resHeaders = webClient.ResponseHeaders;
                    // The header key is compared exactly; without a Content-Length, file_size
                    // stays 0 and every reported percentage is 0.
                    for (int nIdx = 0; nIdx < resHeaders.Count; nIdx++) {
                        if (resHeaders.GetKey(nIdx) == "Content-Length") {
                            file_size = Convert.ToInt64(resHeaders.Get(nIdx));
                            break;
                        }
                    }

                    bool read_end = false;
                    int retry = 0;
                    while (!read_end) {
                        // デリゲート処理
                        if (dlgtDownLogFile != null) {
                            int per = 0;

                            if (file_size > 0) {
                                // 5120 bytes read of a 10240-byte file gives 5120 times 100
                                // divided by 10240, so 50.
                                per = (int)((total_read_byte * 100) / file_size);
                            }
                            // A false return stops before the next chunk is read, leaving only the
                            // bytes already written.
                            if (!dlgtDownLogFile(per)) {
                                // 操作中断
                                bCanceled = true;
                                break;
                            }
                        }

                        // 10KBずつ読込・書込する
                        byte[] data = br.ReadBytes(10240);
                        // Writing an empty chunk writes nothing, so empty reads do not change the
                        // file.
                        bw.Write(data);
                        total_read_byte += data.Length;
                        // An empty read counts toward the end: after 21 empty reads in a row, each
                        // followed by a 250 ms sleep, about 5.25 seconds, the loop ends. Any data
                        // resets the count.
                        if (data.Length <= 0) {
                            retry++;
                            if (retry > 20) {
                                read_end = true;
                            }
                            Thread.Sleep(250);
                        } else {
                            retry = 0;
                        }
                    }

                    // A final callback reports the last percentage, so a complete download with a
                    // known size reports 100. A false return here only marks the download as
                    // canceled.
                    if (!bCanceled && dlgtDownLogFile != null) {
                        int per = 0;

                        if (file_size > 0) {
                            per = (int)((total_read_byte * 100) / file_size);
                        }
                        if (!dlgtDownLogFile(per)) {
                            // 操作中断
                            bCanceled = true;
                        }
                    }
                } catch (WebException ex) {
                    // ConnectFailure and ProtocolError set bConnectError; Timeout and every other
                    // status leave it false. All of them return false after tracing the message.
                    switch (ex.Status) {
                        case WebExceptionStatus.ConnectFailure:
                        case WebExceptionStatus.ProtocolError:
                            bConnectError = true;
                            break;
                        case WebExceptionStatus.Timeout:
                        default:
                            break;
                    }
                    System.Diagnostics.Trace.WriteLine(ex.Message);
                    return false;
                } catch (Exception ex) {
                    System.Diagnostics.Trace.WriteLine(ex.Message);
                    return false;
                }
            } finally {
                // Reader, writer and source stream are closed in that order whichever way the
                // download ends.
                if (br != null) {
                    br.Close();
                    br = null;
                }

                if (bw != null) {
                    bw.Close();
                    bw = null;
                }

                if (s != null) {
                    s.Close();
                    s = null;
                }

                webClient.Dispose();
                webClient = null;
            }
            // true is also returned after a cancellation, so callers have to check bCanceled
            // before trusting the file.
            return true;
        }
    }
}
