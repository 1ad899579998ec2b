/*
 * Sends XML requests to a device's management interface and reads the replies. There are three
 * parts. GetSupportVersions and GetOpenApiConfig fetch a capability document over plain HTTP. The
 * AppReqExt* methods build a request string from tag constants and load it into an XmlDocument,
 * then pass it to MessageIO, which sends it through a new AppRequest made from the connection
 * properties. Each request method then checks the reply's root name with IsValidResponse and reads
 * it with the exactly-one-child lookup helpers. All requests share the connection properties, the
 * two function versions and one error state, which MessageIO clears at the start of each exchange.
 * DownloadLogFile stands apart: it streams a file from a URL through WebClient and reports
 * progress through a delegate.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Collections.Generic;
using System.Threading;
using System.ComponentModel;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Diagnostics;
using System.Xml;
using DRADEVIO.OpenAPISDK.Common.SdkException;
using DRADEVIO.OpenAPISDK.BaseLayer.Discovery;
using DRADEVIO.OpenAPISDK.BaseLayer.DataModels;
using DRADEVIO.OpenAPISDK.BaseLayer.AppRequest;
using DRADEVIO.OpenAPISDK.BaseLayer;

namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    /// <summary>
    /// Client for the device management API. Each AppReqExt* method builds the request as XML text,
    /// sends it through MessageIO, checks that the root element has the expected reply name, and
    /// requires Result/ResultInfo to be "1". Failures return false with the cause in ErrorCode.
    /// </summary>
    class OpenAPICom
    {
        private const string CERTIFICATE_FILE = "syoumei.pem";
        private const string NONE_CERTIFICATE_FILE = "";
        /// <summary>
        /// GetSupportVersions and GetOpenApiConfig build the capability URL as HTTP_HEADER, then
        /// the address, then CAPABILITY_URL. An IPv6 literal is wrapped in square brackets first,
        /// so that its colons are not read as a port separator.
        /// </summary>
        private const string HTTP_HEADER = "http://";
        private const string CAPABILITY_URL = "/OpenAPI/DeviceDescription/";
        private const string USER_AGENT_NAME = "LMU";

        /// <summary>
        /// Every request string built below starts with this declaration. The reply check in
        /// IsValidResponse separately requires the device's reply to begin with a declaration of
        /// its own.
        /// </summary>
        private const string HEADER = "<?xml version=\"1.0\" encoding=\"utf-8\"?>";
        /// <summary>
        /// The constants come in request and reply pairs. MessageIO is given the request name, and
        /// the public method passes the matching reply name to IsValidResponse. A reply whose root
        /// element does not carry the paired reply name is reported as InvalidXmlFormat, even when
        /// its Result says success.
        /// </summary>
        private const string MSG_APPREQEXTLOGIN = "AppReqExtLogin";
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
        /// A reply whose root is named Fault is handled entirely inside MessageIO, before the
        /// normal Result check, and never reaches the parsing in the public methods.
        /// </summary>
        private const string MSG_FAULT = "Fault";

        /// <summary>
        /// Lookups compare these strings with an element's LocalName using ordinal, case-sensitive
        /// equality, so each one must match the device's element name exactly. TAG_DETAIL is lower
        /// case, unlike the rest.
        /// </summary>
        private const string TAG_ACCOUNT = "Account";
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

        /// <summary>
        /// Fault replies carry "Nack" in ResultInfo. Normal replies carry "1" for success.
        /// </summary>
        private const string NACK = "Nack";
        /// <summary>
        /// ResultInfo is compared as text, not as a number. A value such as "01" or " 1" therefore
        /// counts as a refusal, and the ErrorInfo block is then required.
        /// </summary>
        private const string ACK_NUM = "1";

        /// <summary>
        /// There is one error state per instance, and every request overwrites it. It describes
        /// only the most recent call, and calls from several threads overwrite each other's
        /// results.
        /// </summary>
        private OpenAPIErrorCode m_eErrorCode;
        /// <summary>
        /// MessageIO clears both result fields before every exchange and fills them only from an
        /// ErrorInfo block. A Fault reply or a transport failure leaves them at 0 and empty.
        /// </summary>
        private int m_nResultErrorCode;
        private string m_strResultErrorDesc;

        /// <summary>
        /// Kept in a field because the AppRequest that received it is a local variable of MessageIO
        /// and is dropped when that method returns.
        /// </summary>
        private X509Certificate m_certX509;

        /// <summary>
        /// These credentials go to the AppRequest constructor on every exchange. They are separate
        /// from the user name and password that AppReqExtLogin places in the request body.
        /// </summary>
        private string m_strOpenAPIUserName;
        private string m_strOpenAPIPassword;
        private ExVersion m_objExVersion;
        /// <summary>
        /// The setup version fills the FunctionVersion header of every request except create-log,
        /// confirm and notify-get-log-file, which use the job-management version.
        /// </summary>
        private FunctionVersion m_objSetupFuncVer;
        private FunctionVersion m_objJobMngFuncVer;
        /// <summary>
        /// Starts empty and is read only while the set-application request is being built.
        /// </summary>
        private string m_strSolutionKey;

        /// <summary>
        /// Address has no default and stays null until it is set. MessageIO passes it, with the
        /// port, SSL flag and timeout, to each new AppRequest.
        /// </summary>
        private string m_strAddress;
        private int m_nPortNo;
        private bool m_bUseSsl;
        private int m_nTimeOut;

        /// <summary>
        /// Stays null unless SetEvent receives a non-null event, and MessageIO skips every event
        /// step while it is null.
        /// </summary>
        private AutoResetEvent m_evAppRequest;

        /// <summary>
        /// The invoker runs the send and response delegates. MessageIO passes each one a
        /// single-element object array that holds the request or the reply XmlDocument.
        /// </summary>
        private ISynchronizeInvoke m_iInvoke;
        private delegateSendRequestMsg m_dlgtSendRequestMsg;
        private delegateRecvResponseMsg m_dlgtRecvResponseMsg;
        private delegateRecvNotifyMsg m_dlgtRecvNotifyMsg;

        /// <summary>
        /// The constructor leaves Address, OpenAPIUserName and OpenAPIPassword null. MessageIO
        /// passes them to AppRequest as they are, so they are normally set before the first
        /// request.
        /// </summary>
        public OpenAPICom()
        {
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
            // This value is passed unchanged to AppRequest.Timeout for every request.
            m_nTimeOut = 500;

            m_evAppRequest = null;

            m_iInvoke = null;
            m_dlgtSendRequestMsg = null;
            m_dlgtRecvResponseMsg = null;
            m_dlgtRecvNotifyMsg = null;
        }
        #region property

        /// <summary>
        /// Valid only after the most recent request method. NoError together with a false return
        /// means the device refused the request.
        /// </summary>
        public OpenAPIErrorCode ErrorCode
        {
            get
            {
                return m_eErrorCode;
            }
        }
        /// <summary>
        /// Set from the reply's ErrorInfo when ResultInfo is not "1". Otherwise it is 0 after each
        /// request.
        /// </summary>
        public int ResultErrorCode
        {
            get
            {
                return m_nResultErrorCode;
            }
        }
        /// <summary>
        /// Holds the Description text from ErrorInfo when ResultInfo is not "1". It is empty after
        /// a success, a Fault or a transport failure, and also when ErrorInfo has a Code but no
        /// Description.
        /// </summary>
        public string ResultErrorDesc
        {
            get
            {
                return m_strResultErrorDesc;
            }
        }
        /// <summary>
        /// Not escaped or checked here. MessageIO reads the value when it builds each AppRequest,
        /// so a change applies from the next call on.
        /// </summary>
        public string OpenAPIUserName
        {
            get
            {
                return m_strOpenAPIUserName;
            }
            set
            {
                m_strOpenAPIUserName = value;
            }
        }
        public string OpenAPIPassword
        {
            get
            {
                return m_strOpenAPIPassword;
            }
            set
            {
                m_strOpenAPIPassword = value;
            }
        }
        /// <summary>
        /// Starts as a new ExVersion from the constructor. GetSupportVersions lists the versions
        /// the device offers but never assigns this property, so the caller chooses one and sets it
        /// here.
        /// </summary>
        public ExVersion ExVersion
        {
            get
            {
                return m_objExVersion;
            }
            set
            {
                m_objExVersion = value;
            }
        }
        /// <summary>
        /// Replacing this object changes the FunctionVersion block written into setup requests and
        /// the version that MessageIO passes to AppRequest for them. It also decides whether
        /// SolutionKey is sent.
        /// </summary>
        public FunctionVersion SetupFuncVersion
        {
            get
            {
                return m_objSetupFuncVer;
            }
            set
            {
                m_objSetupFuncVer = value;
            }
        }
        /// <summary>
        /// Used for the create-log, confirm and notify-get-log-file requests, in both the request
        /// header and the MessageIO call.
        /// </summary>
        public FunctionVersion JobMngFuncVersion
        {
            get
            {
                return m_objJobMngFuncVer;
            }
            set
            {
                m_objJobMngFuncVer = value;
            }
        }
        /// <summary>
        /// Inserted through CreateTag without escaping, so the same markup rule as CreateTag
        /// applies to its text.
        /// </summary>
        public string SolutionKey
        {
            get
            {
                return m_strSolutionKey;
            }
            set
            {
                m_strSolutionKey = value;
            }
        }
        /// <summary>
        /// Passed to AppRequest unchanged. Unlike the capability methods, which take their own
        /// address argument, nothing here adds brackets to an IPv6 literal.
        /// </summary>
        public string Address
        {
            get
            {
                return m_strAddress;
            }
            set
            {
                m_strAddress = value;
            }
        }
        /// <summary>
        /// Starts at 0. GetOpenApiConfig reports the device's SSL and non-SSL ports through its ref
        /// arguments but does not set this property.
        /// </summary>
        public int PortNo
        {
            get
            {
                return m_nPortNo;
            }
            set
            {
                m_nPortNo = value;
            }
        }
        /// <summary>
        /// Starts false. GetOpenApiConfig reports the device's SSL flag through its ref argument
        /// and leaves this property unchanged.
        /// </summary>
        public bool UseSsl
        {
            get
            {
                return m_bUseSsl;
            }
            set
            {
                m_bUseSsl = value;
            }
        }
        public int TimeOut
        {
            get
            {
                return m_nTimeOut;
            }
            set
            {
                m_nTimeOut = value;
            }
        }
        /// <summary>
        /// Null until the first successful exchange, then replaced after every successful one.
        /// </summary>
        public X509Certificate Certificate {
            get {
                return m_certX509;
            }
        }

        #endregion

        #region method

        /// <summary>
        /// The notify delegate is only stored; the shown requests invoke only the send and response
        /// delegates. Always returns true.
        /// </summary>
        public bool SetMessageIoDelegate(ISynchronizeInvoke iInvoke,
            delegateSendRequestMsg dlgtSendRequestMsg,
            delegateRecvResponseMsg dlgtRecvResponseMsg,
            delegateRecvNotifyMsg dlgtRecvNotifyMsg)
        {
            // Stored without checks. Passing null for all four clears them, after which MessageIO
            // sends and receives without calling any delegate.
            m_iInvoke = iInvoke;
            m_dlgtSendRequestMsg = dlgtSendRequestMsg;
            m_dlgtRecvResponseMsg = dlgtRecvResponseMsg;
            m_dlgtRecvNotifyMsg = dlgtRecvNotifyMsg;
            return true;
        }

        /// <summary>
        /// A null event is rejected, and the previously set event is kept.
        /// </summary>
        public bool SetEvent(AutoResetEvent evAppRequest)
        {
            if (evAppRequest == null)
            {
                return false;
            }

            m_evAppRequest = evAppRequest;
            return true;
        }
        /// <summary>
        /// Results are appended to both lists, which are never cleared. Version entries are already
        /// in lstExVersion when a later missing External block makes the call return false. Any
        /// exception, including a bad number or an unreachable device, is turned into false.
        /// </summary>
        public bool GetSupportVersions(string ipAddress, int timeOut, ref List<ExVersion> lstExVersion, ref List<FunctionVersion> lstFuncVersion)
        {
            try
            {
                XmlDocument XmlDoc = new XmlDocument();
                XmlElement xmlCapaElem = null;
                XmlElement xmlConfigElem = null;
                XmlElement xmlVerListElem = null;
                XmlElement xmlVerElem = null;
                XmlElement xmlOpenApiVerElem = null;
                XmlElement xmlProtVerElem = null;
                XmlElement xmlImpVerElem = null;
                XmlElement xmlExtElem = null;
                XmlElement xmlFuncInfoListElem = null;
                XmlElement xmlFuncVerElem = null;
                List<XmlElement> xmlElemList;
                ExVersion objExVer = null;
                FunctionVersion objFuncVer = null;
                string strValue = "";
                string formattedIpAddress = "";

                // Both lists are checked before any network access, so a null list costs no
                // request.
                if ((lstExVersion == null) || (lstFuncVersion == null))
                {
                    return false;
                }
                // Only FormatException is caught here. A null ipAddress throws
                // ArgumentNullException instead, which skips this fallback and reaches the outer
                // catch, so the call returns false before any network access.
                try
                {
                    // 機器の情報設定IPアドレスから送信アドレスを設定する
                    IPAddress ipAddr = IPAddress.Parse(ipAddress);
                    if (ipAddr.AddressFamily == AddressFamily.InterNetwork)
                    {
                        formattedIpAddress = ipAddress;
                    }
                    else if (ipAddr.AddressFamily == AddressFamily.InterNetworkV6)
                    {
                        formattedIpAddress = "[" + ipAddress + "]";
                    }
                }
                catch (FormatException)
                {
                    // A host name fails IPAddress.Parse and is used as given, without brackets, so
                    // the capability URL can target a name as well as a literal address.
                    formattedIpAddress = ipAddress;
                }

                // The capability document is always fetched over plain HTTP, whatever UseSsl says.
                // Only this call passes the user agent name.
                XmlDoc = DeviceDescription.GetDeviceCapabilityByHttp(HTTP_HEADER + formattedIpAddress + CAPABILITY_URL,
                                                                     timeOut,
                                                                     USER_AGENT_NAME);
                // A null document means there is no capability data to read, so neither list is
                // touched.
                if (XmlDoc == null)
                {
                    return false;
                }

                xmlCapaElem = XmlDoc.DocumentElement;
                // Configuration and SupportVersionList must each appear exactly once, and directly
                // under their parent. A missing or duplicated one fails the call before any entry
                // is added to either list.
                if (!GetElementByTag(xmlCapaElem, TAG_CONFIGURATION, ref xmlConfigElem))
                {
                    return false;
                }

                if (!GetElementByTag(xmlConfigElem, TAG_SUPPORTVERSIONLIST, ref xmlVerListElem))
                {
                    return false;
                }

                xmlElemList = new List<XmlElement>();
                GetArrayElement(xmlVerListElem, TAG_SUPPORTVERSION, ref xmlElemList);
                // Each SupportVersion needs Major, Minor, Core and DeviceCustomize. An entry
                // missing any of them, or holding one twice, is skipped instead of failing the
                // call.
                foreach (XmlElement xmlElem in xmlElemList)
                {
                    if (!GetElementByTag(xmlElem, TAG_OPENAPIVERSION, ref xmlOpenApiVerElem))
                    {
                        continue;
                    }

                    if (!GetElementByTag(xmlOpenApiVerElem, TAG_PROTOCOLVER, ref xmlProtVerElem))
                    {
                        continue;
                    }

                    // プロトコルバージョン格納
                    objExVer = new ExVersion(0, 0, new ImplementVersion());
                    if (!GetValueByTag(xmlProtVerElem, TAG_MAJOR, ref strValue))
                    {
                        continue;
                    }
                    // Int16.Parse throws on non-numeric text or values outside -32768 to 32767.
                    // The outer catch turns that into false for the whole call.
                    objExVer.Major = Int16.Parse(strValue);
                    if (!GetValueByTag(xmlProtVerElem, TAG_MINOR, ref strValue))
                    {
                        continue;
                    }
                    objExVer.Minor = Int16.Parse(strValue);

                    // 実装バージョン格納
                    if (!GetElementByTag(xmlOpenApiVerElem, TAG_IMPLEMENTVERSION, ref xmlImpVerElem))
                    {
                        continue;
                    }
                    if (!GetValueByTag(xmlImpVerElem, TAG_CORE, ref strValue))
                    {
                        continue;
                    }
                    objExVer.ImplementVersion.Core = strValue;
                    if (!GetValueByTag(xmlImpVerElem, TAG_DEVCUSTOMIZE, ref strValue))
                    {
                        continue;
                    }
                    objExVer.ImplementVersion.DeviceCustomize = strValue;

                    // プロトコルバージョンリストに追加
                    lstExVersion.Add(objExVer);
                }


                // External and FunctionInfoList are looked up directly under the root, as siblings
                // of Configuration, not inside it.
                if (!GetElementByTag(xmlCapaElem, TAG_EXTERNAL, ref xmlExtElem))
                {
                    return false;
                }

                if (!GetElementByTag(xmlExtElem, TAG_FUNCINFOLIST, ref xmlFuncInfoListElem)) 
                {
                    return false;
                }

                xmlElemList = new List<XmlElement>();
                GetArrayElement(xmlFuncInfoListElem, TAG_FUNCINFO, ref xmlElemList);
                // Each FunctionInfo needs Type and a FunctionVersion with Major and Minor, or it
                // is skipped. Special stays null, since the capability document is not read for
                // it.
                foreach (XmlElement xmlElem in xmlElemList)
                {
                    objFuncVer = new FunctionVersion(0, 0, 0, null);
                    // アプリケーションタイプ格納
                    if (!GetValueByTag(xmlElem, TAG_TYPE, ref strValue))
                    {
                        continue;
                    }
                    // int.Parse accepts the full 32-bit range here, while the versions use
                    // Int16.Parse. A non-numeric Type throws and ends the whole call with false,
                    // not just this entry.
                    objFuncVer.ApplicationType = int.Parse(strValue);

                    // 機能バージョン格納
                    if (!GetElementByTag(xmlElem, TAG_FUNCVERSION, ref xmlFuncVerElem))
                    {
                        continue;
                    }
                    if (!GetValueByTag(xmlFuncVerElem, TAG_MAJOR, ref strValue))
                    {
                        continue;
                    }
                    objFuncVer.Major = Int16.Parse(strValue);
                    if (!GetValueByTag(xmlFuncVerElem, TAG_MINOR, ref strValue))
                    {
                        continue;
                    }
                    objFuncVer.Minor = Int16.Parse(strValue);

                    // 機能バージョンリストに追加
                    lstFuncVersion.Add(objFuncVer);
                }
            }
            catch (Exception)
            {
                return false;
            }

            // Also returns true when no entry was usable and both lists are unchanged, so the
            // caller can tell an empty result only from the list counts.
            return true;
        }

        /// <summary>
        /// Type and OpenApiSsl must be present, but their values are not used. The out values are
        /// written as they are read, so a failure part-way can leave bSsl set while the ports keep
        /// their old values.
        /// </summary>
        public bool GetOpenApiConfig(string strIpAddress, int nTimeOut,
            ref bool bSsl, ref int nNonSslPortNo, ref int nSslPortNo)
        {
            XmlDocument XmlDoc = new XmlDocument();
            try
            {
                XmlElement xmlCapaElem = null;
                XmlElement xmlOpenApiConfigElem = null;
                string strValue = "";
                string formattedIpAddress = "";

                // As in GetSupportVersions, a null address throws ArgumentNullException, which
                // this inner catch does not handle. The outer catch returns false.
                try
                {
                    // 機器の情報設定IPアドレスから送信アドレスを設定する
                    IPAddress ipAddr = IPAddress.Parse(strIpAddress);
                    if (ipAddr.AddressFamily == AddressFamily.InterNetwork)
                    {
                        formattedIpAddress = strIpAddress;
                    }
                    else if (ipAddr.AddressFamily == AddressFamily.InterNetworkV6)
                    {
                        formattedIpAddress = "[" + strIpAddress + "]";
                    }
                }
                catch (FormatException)
                {
                    formattedIpAddress = strIpAddress;
                }

                // The timeout here is the caller's nTimeOut, not the TimeOut property used for the
                // AppReqExt* requests. The user agent argument is omitted.
                XmlDoc = DeviceDescription.GetDeviceCapabilityByHttp(HTTP_HEADER + formattedIpAddress + CAPABILITY_URL, nTimeOut);
                if (XmlDoc == null)
                {
                    return false;
                }

                // OpenApi設定情報取得
                xmlCapaElem = XmlDoc.DocumentElement;
                // OpenApiConfiguration must appear exactly once, directly under the root of the
                // capability document.
                if (!GetElementByTag(xmlCapaElem, TAG_OPENAPICONFIG, ref xmlOpenApiConfigElem))
                {
                    return false;
                }

                if (!GetValueByTag(xmlOpenApiConfigElem, TAG_TYPE, ref strValue))
                {
                    return false;
                }

                if (!GetValueByTag(xmlOpenApiConfigElem, TAG_SSL, ref strValue))
                {
                    return false;
                }
                // Only the exact, case-sensitive text "true" enables SSL.
                bSsl = (strValue == "true") ? true : false;

                if (!GetValueByTag(xmlOpenApiConfigElem, TAG_OPENAPISSL, ref strValue))
                {
                    return false;
                }

                if (!GetValueByTag(xmlOpenApiConfigElem, TAG_NONSSLPORTNO, ref strValue))
                {
                    return false;
                }
                // Convert.ToInt32 throws on empty or non-numeric text, and the catch below turns
                // that into false.
                nNonSslPortNo = Convert.ToInt32(strValue);

                if (!GetValueByTag(xmlOpenApiConfigElem, TAG_SSLPORTNO, ref strValue))
                {
                    return false;
                }
                // Neither port is range-checked, so any value that fits in an int, including 0, is
                // returned unchanged.
                nSslPortNo = Convert.ToInt32(strValue);
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        #endregion

        #region build xml document

        /// <summary>
        /// strText goes into the markup without escaping, so it must already be valid XML content.
        /// A '&lt;' or '&amp;' in a name changes the document, and LoadXml then throws
        /// XmlException. The login user name and password are escaped before they get here.
        /// </summary>
        private string CreateTag(string strTagName, string strText)
        {
            return string.Format("<{0}>{1}</{2}>", strTagName, strText, strTagName);
        }
        /// <summary>
        /// Used for nested blocks whose content is built separately and placed between the opening
        /// and closing tags.
        /// </summary>
        private string CreateTagStart(string strTagName)
        {
            return string.Format("<{0}>", strTagName);
        }
        private string CreateTagEnd(string strTagName)
        {
            return string.Format("</{0}>", strTagName);
        }
        /// <summary>
        /// The tag pair doubles as a format string. Example: 5 gives
        /// "&lt;SettingType&gt;5&lt;/SettingType&gt;".
        /// </summary>
        private string CreateElementSettingType(int nSettingType)
        {
            return string.Format(CreateTag(TAG_SETTINGTYPE, "{0}"), nSettingType);
        }
        /// <summary>
        /// Same pattern as CreateElementSettingType, for the Item number of the confirm request.
        /// Example: 3 gives Item 3 wrapped in its element.
        /// </summary>
        private string CreateElementItem(int nItem)
        {
            return string.Format(CreateTag(TAG_ITEM, "{0}"), nItem);
        }
        /// <summary>
        /// Here true is sent as 1 and false as 2, the reverse of the Enable and log flags
        /// elsewhere, where 2 means on. Example: true gives
        /// "&lt;DeviceLock&gt;1&lt;/DeviceLock&gt;".
        /// </summary>
        private string CreateElementDeviceLock(bool bDevLock)
        {
            return string.Format(CreateTag(TAG_DEVLOCK, "{0}"), ((bDevLock == true) ? 1 : 2));
        }
        /// <summary>
        /// Example: 2 gives a RegistrationType block holding a single Type element with the text 2.
        /// </summary>
        private string CreateStructRegistrationType(int nType)
        {
            return string.Format(CreateTagStart(TAG_REGTYPE) +
                                    CreateTag(TAG_TYPE, "{0}") +
                                    CreateTagEnd(TAG_REGTYPE),
                                    nType);
        }
        /// <summary>
        /// Each field is formatted with its own ToString, and string.Format writes a null argument
        /// as empty text, so a null Special gives an empty Special element. Example: type 4,
        /// version 1.0, Special "x" gives ApplicationType 4, Major 1, Minor 0, Special x.
        /// </summary>
        private string CreateStructFunctionVersion(FunctionVersion objFuncVersion)
        {
            return string.Format(CreateTagStart(TAG_FUNCVERSION) +
                                    CreateTag(TAG_APPTYPE, "{0}") +
                                    CreateTag(TAG_MAJOR, "{1}") +
                                    CreateTag(TAG_MINOR, "{2}") +
                                    CreateTag(TAG_SPECIAL, "{3}") +
                                    CreateTagEnd(TAG_FUNCVERSION),
                                    objFuncVersion.ApplicationType,
                                    objFuncVersion.Major, objFuncVersion.Minor, objFuncVersion.Special);
        }
        /// <summary>
        /// The auth key is inserted without escaping, unlike the user name and password in the
        /// other overload, so it follows the same markup rule as CreateTag.
        /// </summary>
        private string CreateStructOperatorInfo(string strAuthKey)
        {
            return string.Format(CreateTagStart(TAG_OPERATORINF) +
                                    CreateTag(TAG_AUTHKEY, "{0}") +
                                    CreateTagEnd(TAG_OPERATORINF),
                                    strAuthKey);
        }
        /// <summary>
        /// SecurityElement.Escape replaces the five XML special characters with entities. Example:
        /// a password a&lt;b is sent as a&amp;lt;b, and LoadXml then reads it back as a&lt;b.
        /// </summary>
        private string CreateStructOperatorInfo(string strUserName, string strUserPassword)
        {
            return string.Format(CreateTagStart(TAG_OPERATORINF) +
                                    CreateTag(TAG_USERNAME, "{0}") +
                                    CreateTag(TAG_USERPASSWORD, "{1}") +
                                    CreateTagEnd(TAG_OPERATORINF),
                                    SecurityElement.Escape(strUserName), SecurityElement.Escape(strUserPassword));
        }
        /// <summary>
        /// The No-only form identifies an existing registration for delete, detail setting and
        /// confirm.
        /// </summary>
        private string CreateStructApplicationRegistration(int nAppNo)
        {
            string strRetMsg;
            // The start and end tags go through string.Format with no arguments, which returns
            // them unchanged. Example: 7 gives an ApplicationRegistration block holding No 7.
            strRetMsg = string.Format(CreateTagStart(TAG_APPREGISTRATION));
            strRetMsg += string.Format(CreateTag(TAG_NO, "{0}"), nAppNo);
            strRetMsg += string.Format(CreateTagEnd(TAG_APPREGISTRATION));
            return strRetMsg;
        }
        /// <summary>
        /// The ID and number together name a registration for the get-details, create-log and
        /// notify-get-log-file requests. The ID is not escaped.
        /// </summary>
        private string CreateStructApplicationRegistration(string strAppId, int nAppNo)
        {
            return string.Format(CreateTagStart(TAG_APPREGISTRATION) +
                                    CreateTag(TAG_ID, "{0}") +
                                    CreateTag(TAG_NO, "{1}") +
                                    CreateTagEnd(TAG_APPREGISTRATION),
                                    strAppId, nAppNo);
        }
        /// <summary>
        /// The function-version block is already filled in before the outer string.Format runs. Its
        /// Special text therefore becomes part of that format string and must not contain '{' or
        /// '}', or string.Format throws FormatException.
        /// </summary>
        private string CreateStructApplicationRegistration(string strAppName, string strAppId, string strAppNode, FunctionVersion objFuncVersion)
        {
            return string.Format(CreateTagStart(TAG_APPREGISTRATION) + 
                                    CreateTag(TAG_NAME, "{0}") +
                                    CreateTag(TAG_ID, "{1}") +
                                    CreateTag(TAG_NODE, "{2}") +
                                    CreateStructFunctionVersion(objFuncVersion) +
                                    CreateTagEnd(TAG_APPREGISTRATION),
                                    strAppName, strAppId, strAppNode);
        }
        /// <summary>
        /// Used for every registration type except automatic, and sends the caller's number as No.
        /// The same Special restriction as the overload above applies, since the function-version
        /// block is again part of the format string.
        /// </summary>
        private string CreateStructApplicationRegistration(string strAppName, string strAppId, string strMfpId, int nAppNo, FunctionVersion objFuncVersion)
        {
            return string.Format(CreateTagStart(TAG_APPREGISTRATION) +
                                    CreateTag(TAG_NAME, "{0}") +
                                    CreateTag(TAG_ID, "{1}") +
                                    CreateTag(TAG_NODE, "{2}") +
                                    CreateTag(TAG_NO, "{3}") +
                                    CreateStructFunctionVersion(objFuncVersion) +
                                    CreateTagEnd(TAG_APPREGISTRATION),
                                    strAppName, strAppId, strMfpId, nAppNo);
        }
        /// <summary>
        /// The SSL and near-full flags use the encoding where 2 means on, and
        /// AppReqExtGetApplicationDetails decodes Enable the same way. Example: SSL on, timeout 30,
        /// near-full off gives SslSetting Enable 2, TimeOut 30, NearFullSetting Enable 1. The
        /// address is not escaped.
        /// </summary>
        private string CreateStructDetailSetting(string strAddress, int nPortNo, bool bUseSsl, int nTimeOut, bool bNearFull)
        {
            return string.Format(CreateTagStart(TAG_DETAILSETTING) +
                                    CreateTagStart(TAG_JOBLOG) +
                                    CreateTagStart(TAG_OPENAPIPROTOCOLSETTING) +
                                    CreateTagStart(TAG_PRIMARYSETTING) +
                                    CreateTag(TAG_ADDRESS, "{0}") +
                                    CreateTag(TAG_PORTNO, "{1}") +
                                    CreateTagStart(TAG_SSLSETTING) +
                                    CreateTag(TAG_ENABLE, "{2}") +
                                    CreateTagEnd(TAG_SSLSETTING) +
                                    CreateTag(TAG_TIMEOUT, "{3}") +
                                    CreateTagEnd(TAG_PRIMARYSETTING) +
                                    CreateTagEnd(TAG_OPENAPIPROTOCOLSETTING) +
                                    CreateTagStart(TAG_NEARFULLSETTING) +
                                    CreateTag(TAG_ENABLE, "{4}") +
                                    CreateTagEnd(TAG_NEARFULLSETTING) +
                                    CreateTagEnd(TAG_JOBLOG) +
                                    CreateTagEnd(TAG_DETAILSETTING),
                                    strAddress, nPortNo, ((bUseSsl == true) ? 2 : 1),
                                    nTimeOut, ((bNearFull == true) ? 2 : 1));
        }
        /// <summary>
        /// Every flag is sent as 2 for true and 1 for false, and nOperation is sent unchanged.
        /// Example: (true, 3, false, true, false) gives Enable 2, Operation 3, Total 1, Account 2,
        /// Audit 1. AppReqExtGetDeviceSetting decodes only 2 as true.
        /// </summary>
        private string CreateStructJobLog(bool bEnable, int nOperation,
            bool bTotalLog, bool bAccountLog, bool bAuditLog)
        {
            return string.Format(CreateTagStart(TAG_JOBLOG) +
                                    CreateTag(TAG_ENABLE, "{0}") +
                                    CreateTagStart(TAG_FULLSETTING) +
                                    CreateTag(TAG_OPERATION, "{1}") +
                                    CreateTagEnd(TAG_FULLSETTING) +
                                    CreateTagStart(TAG_JOBLOGFUNC) +
                                    CreateTagStart(TAG_OBTAININF) +
                                    CreateTag(TAG_TOTAL, "{2}") +
                                    CreateTag(TAG_ACCOUNT, "{3}") +
                                    CreateTag(TAG_AUDIT, "{4}") +
                                    CreateTagEnd(TAG_OBTAININF) +
                                    CreateTagEnd(TAG_JOBLOGFUNC) +
                                    CreateTagEnd(TAG_JOBLOG),
                                    ((bEnable == true) ? 2 : 1), nOperation,
                                    ((bTotalLog == true) ? 2 : 1),
                                    ((bAccountLog == true) ? 2 : 1),
                                    ((bAuditLog == true) ? 2 : 1));
        }

        /// <summary>
        /// Any XmlException from LoadXml is not caught by the public AppReqExt* methods, because
        /// they build the request outside their try blocks. It reaches their caller instead of
        /// becoming a false return.
        /// </summary>
        private XmlDocument CreateAppReqExtLoginData(string strUserName, string strUserPassword, bool bDevLock)
        {
            XmlDocument XmlDoc = new XmlDocument();
            // Login is the only request that sends a user name and password in OperatorInfo. The
            // other requests that carry OperatorInfo send the AuthKey form instead.
            string strReqMsg = HEADER +
                                CreateTagStart(MSG_APPREQEXTLOGIN) +
                                CreateStructFunctionVersion(m_objSetupFuncVer) +
                                CreateStructOperatorInfo(strUserName, strUserPassword) +
                                CreateElementDeviceLock(bDevLock) +
                                CreateTagEnd(MSG_APPREQEXTLOGIN);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        /// <summary>
        /// The logout request names the session only by its auth key, alongside the setup function
        /// version.
        /// </summary>
        private XmlDocument CreateAppReqExtLogoutData(string strAuthKey)
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg = HEADER +
                                CreateTagStart(MSG_APPREQEXTLOGOUT) +
                                CreateStructFunctionVersion(m_objSetupFuncVer) +
                                CreateStructOperatorInfo(strAuthKey) +
                                CreateTagEnd(MSG_APPREQEXTLOGOUT);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        /// <summary>
        /// The SolutionKey element is added only when the setup function version is exactly 3.5;
        /// other versions send no SolutionKey at all. The header uses the setup version, while the
        /// registration block carries objFuncVersion, which AppReqExtSetApplication passes as the
        /// job-management version.
        /// </summary>
        private XmlDocument CreateAppReqExtSetApplicationData(string strAuthKey, int nRegType,
            string strAppName, string strAppId, string strAppNode, int nAppNo, FunctionVersion objFuncVersion)
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg;
            string strAppRegInf;
            bool bSolKeyAvail;

            bSolKeyAvail = false;
            // Both parts must match. Example: a setup version of 3.4 or 4.5 leaves bSolKeyAvail
            // false.
            if ((m_objSetupFuncVer.Major == 3) && (m_objSetupFuncVer.Minor == 5))
            {
                bSolKeyAvail = true;
            }
            else
            {
                bSolKeyAvail = false;
            }

            // アプリ登録情報設定
            if (nRegType == (int)OpenAPICode.REGTYPE_AUTO)
            {
                strAppRegInf = CreateStructApplicationRegistration(strAppName, strAppId, strAppNode, objFuncVersion);
            }
            else
            {
                strAppRegInf = CreateStructApplicationRegistration(strAppName, strAppId, strAppNode, nAppNo, objFuncVersion);
            }

            if (bSolKeyAvail)
            {
                // The key is placed after the registration block and becomes the last child of the
                // request element.
                string strSolutionKey = CreateTag(TAG_SOLUTIONKEY, m_strSolutionKey);
                strReqMsg = HEADER +
                                CreateTagStart(MSG_APPREQEXTSETAPP) +
                                CreateStructFunctionVersion(m_objSetupFuncVer) +
                                CreateStructOperatorInfo(strAuthKey) +
                                CreateStructRegistrationType(nRegType) +
                                strAppRegInf +
                                strSolutionKey +
                                CreateTagEnd(MSG_APPREQEXTSETAPP);
            }
            else
            {
                strReqMsg = HEADER +
                                CreateTagStart(MSG_APPREQEXTSETAPP) +
                                CreateStructFunctionVersion(m_objSetupFuncVer) +
                                CreateStructOperatorInfo(strAuthKey) +
                                CreateStructRegistrationType(nRegType) +
                                strAppRegInf +
                                CreateTagEnd(MSG_APPREQEXTSETAPP);
            }
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        private XmlDocument CreateAppReqExtDeleteApplicationData(string strAuthKey, int nAppNo)
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg;

            strReqMsg = HEADER +
                            CreateTagStart(MSG_APPREQEXTDELAPP) +
                            CreateStructFunctionVersion(m_objSetupFuncVer) +
                            CreateStructOperatorInfo(strAuthKey) +
                            CreateStructApplicationRegistration(nAppNo) +
                            CreateTagEnd(MSG_APPREQEXTDELAPP);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        /// <summary>
        /// The application list and device information requests carry no OperatorInfo, only the
        /// setup function version.
        /// </summary>
        private XmlDocument CreateAppReqExtGetApplicationListData()
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg;

            strReqMsg = HEADER +
                        CreateTagStart(MSG_APPREQEXTGETAPPLIST) +
                        CreateStructFunctionVersion(m_objSetupFuncVer) +
                        CreateTagEnd(MSG_APPREQEXTGETAPPLIST);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        /// <summary>
        /// The DetailSetting block comes after the registration number. Its address, port, SSL
        /// flag, timeout and near-full flag are taken from the arguments, not from the connection
        /// properties.
        /// </summary>
        private XmlDocument CreateAppReqExtSetApplicationDetailsData(string strAuthKey, int nAppNo,
            string strNotifyAddress, int nNotifyPortNo, bool bSslSetting, int nTimeOut, bool bNearFull)
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg;

            strReqMsg = HEADER +
                        CreateTagStart(MSG_APPREQEXTSETAPPDETAILS) +
                        CreateStructFunctionVersion(m_objSetupFuncVer) +
                        CreateStructOperatorInfo(strAuthKey) +
                        CreateStructApplicationRegistration(nAppNo) +
                        CreateStructDetailSetting(strNotifyAddress, nNotifyPortNo, bSslSetting, nTimeOut, bNearFull) +
                        CreateTagEnd(MSG_APPREQEXTSETAPPDETAILS);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        /// <summary>
        /// Get-details carries no OperatorInfo. It names the registration by ID and number, with
        /// the setup function version.
        /// </summary>
        private XmlDocument CreateAppReqExtGetApplicationDetailsData(string strAppId, int nAppNo)
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg;

            strReqMsg = HEADER +
                        CreateTagStart(MSG_APPREQEXTGETAPPDETAILS) +
                        CreateStructFunctionVersion(m_objSetupFuncVer) +
                        CreateStructApplicationRegistration(strAppId, nAppNo) +
                        CreateTagEnd(MSG_APPREQEXTGETAPPDETAILS);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        private XmlDocument CreateAppReqExtSetDeviceSettingData(string strAuthKey,
            bool bEnableLog, int nOperation, bool bEnableTotalLog, bool bEnableAccountLog, bool bEnableAuditLog)
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg;

            // Get and set both send SettingType 5, and both expect the reply to carry the JobLog
            // block built by CreateStructJobLog.
            strReqMsg = HEADER +
                        CreateTagStart(MSG_APPREQEXTSETDEVSETTING) +
                        CreateStructFunctionVersion(m_objSetupFuncVer) +
                        CreateStructOperatorInfo(strAuthKey) +
                        CreateElementSettingType((int)OpenAPICode.SETTINGTYPE_JOBLOG) +
                        CreateStructJobLog(bEnableLog, nOperation, bEnableTotalLog, bEnableAccountLog, bEnableAuditLog) +
                        CreateTagEnd(MSG_APPREQEXTSETDEVSETTING);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        private XmlDocument CreateAppReqExtGetDeviceSettingData(string strAuthKey)
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg;

            strReqMsg = HEADER +
                        CreateTagStart(MSG_APPREQEXTGETDEVSETTING) +
                        CreateStructFunctionVersion(m_objSetupFuncVer) +
                        CreateStructOperatorInfo(strAuthKey) +
                        CreateElementSettingType((int)OpenAPICode.SETTINGTYPE_JOBLOG) +
                        CreateTagEnd(MSG_APPREQEXTGETDEVSETTING);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        private XmlDocument CreateAppReqExtCreateLogFileData(string strAuthKey, string strAppId, int nAppNo)
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg;

            // Creating the log file, confirming it and notifying its retrieval are the only
            // requests that carry the job-management function version. All other requests carry
            // the setup version. MessageIO is given the same version as the one written into the
            // header.
            strReqMsg = HEADER +
                        CreateTagStart(MSG_APPREQEXTCREATELOGFILE) +
                        CreateStructFunctionVersion(m_objJobMngFuncVer) +
                        CreateStructOperatorInfo(strAuthKey) +
                        CreateStructApplicationRegistration(strAppId, nAppNo) +
                        CreateTagEnd(MSG_APPREQEXTCREATELOGFILE);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        /// <summary>
        /// The confirm request has no OperatorInfo, so it needs no auth key, unlike the other
        /// job-log requests.
        /// </summary>
        private XmlDocument CreateAppReqExtConfirmData(int nAppNo, int nItem)
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg;

            strReqMsg = HEADER +
                        CreateTagStart(MSG_APPREQEXTCONFIRM) +
                        CreateStructFunctionVersion(m_objJobMngFuncVer) +
                        CreateStructApplicationRegistration(nAppNo) +
                        CreateElementItem(nItem) +
                        CreateTagEnd(MSG_APPREQEXTCONFIRM);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        /// <summary>
        /// The body matches the create-log request field for field, and only the message name
        /// differs.
        /// </summary>
        private XmlDocument CreateAppReqExtNotifyGetLogFileData(string strAuthKey, string strAppId, int nAppNo)
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg;

            strReqMsg = HEADER +
                        CreateTagStart(MSG_APPREQEXTNOTIFYGETLOGFILE) +
                        CreateStructFunctionVersion(m_objJobMngFuncVer) +
                        CreateStructOperatorInfo(strAuthKey) +
                        CreateStructApplicationRegistration(strAppId, nAppNo) +
                        CreateTagEnd(MSG_APPREQEXTNOTIFYGETLOGFILE);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }
        /// <summary>
        /// Same shape as the application list request, under a different message name.
        /// </summary>
        private XmlDocument CreateAppReqExtGetDeviceInfoData()
        {
            XmlDocument XmlDoc = new XmlDocument();
            string strReqMsg;

            strReqMsg = HEADER +
                        CreateTagStart(MSG_APPREQEXTGETDEVINF) +
                        CreateStructFunctionVersion(m_objSetupFuncVer) +
                        CreateTagEnd(MSG_APPREQEXTGETDEVINF);
            XmlDoc.LoadXml(strReqMsg);
            return XmlDoc;
        }

        #endregion

        #region internal method

        /// <summary>
        /// 機器と情報を送受信する
        /// </summary>
        /// <param name="objFuncVer">機能バージョン</param>
        /// <param name="strAPIMsgName">MessageName</param>
        /// <param name="xmlReqMsg">XmlDocument リクエストデータ</param>
        /// <param name="xmlResMsg">XmlDocument レスポンスデータ/nullの場合データ無し</param>
        /// <returns>true:処理成功 false:処理失敗</returns>
        private bool MessageIO(FunctionVersion objFuncVer, string strAPIMsgName,
            XmlDocument xmlReqMsg, ref XmlDocument xmlResMsg)
        {
            string strErrMsg = "";
            string strResult = "";
            AppRequest objAppReq;

            // The error state is cleared before anything else, so a true return always leaves
            // ErrorCode at NoError, ResultErrorCode at 0 and ResultErrorDesc empty. A reply whose
            // ResultInfo is not "1" still returns true from here, with ResultErrorCode and
            // ResultErrorDesc filled in from ErrorInfo. Each public caller then re-reads
            // ResultInfo and returns false with ErrorCode left at NoError. So "false plus NoError"
            // means the device refused the request, and the reason is in ResultErrorCode and
            // ResultErrorDesc.
            m_eErrorCode = OpenAPIErrorCode.NoError;
            m_nResultErrorCode = 0;
            m_strResultErrorDesc = "";
            // xmlResMsg is replaced by the reply, but it must still be non-null on entry, so every
            // caller passes a fresh XmlDocument. A null here throws instead of returning false.
            if ((xmlReqMsg == null) || (xmlResMsg == null) || (objFuncVer == null))
            {
                throw new ArgumentNullException();
            }

            // A new AppRequest is built for every call from the current Address, PortNo, UseSsl,
            // user name, password and ExVersion. A property change takes effect on the next
            // request and never affects one already in progress.
            objAppReq = new AppRequest(m_strAddress, m_nPortNo, m_bUseSsl,
                                        m_strOpenAPIUserName, m_strOpenAPIPassword, m_objExVersion);
            objAppReq.Timeout = m_nTimeOut;
            // The event is reset before the send and set only once a reply has arrived. When the
            // request throws, it stays reset, so a waiter with a timeout sees a failed exchange as
            // a missed signal.
            if (m_evAppRequest != null)
            {
                m_evAppRequest.Reset();
            }
            // ISynchronizeInvoke.Invoke runs the delegate synchronously on the invoker's thread,
            // so the request is not sent until the send handler returns. Any non-null delegate
            // needs a non-null invoker, because m_iInvoke is used here without a check.
            if (m_dlgtSendRequestMsg != null)
            {
                m_iInvoke.Invoke(m_dlgtSendRequestMsg, new Object[] { xmlReqMsg });
            }
            try
            {
                // The reply document replaces xmlResMsg. If Request returns null, the response
                // delegate still runs and the event is still set, and reading DocumentElement
                // below then throws and is reported as InvalidXmlFormat.
                xmlResMsg = objAppReq.Request(strAPIMsgName, 0, 0, xmlReqMsg, objFuncVer);
            }
            catch (SdkException exobj)
            {
                // The WebException status is mapped to ConnectFailure, TimeOut or
                // CommunicationFailure. Any other SdkException becomes CommunicationFailure.
                // Exceptions other than SdkException are not caught here and reach the caller of
                // the public method.
                if (exobj.GetBaseException().GetType() == typeof(WebException))
                {
                    if (((WebException)exobj.InnerException).Status == WebExceptionStatus.ConnectFailure)
                    {
                        m_eErrorCode = OpenAPIErrorCode.ConnectFailure;
                    }
                    else if (((WebException)exobj.InnerException).Status == WebExceptionStatus.Timeout)
                    {
                        m_eErrorCode = OpenAPIErrorCode.TimeOut;
                    }
                    else
                    {
                        m_eErrorCode = OpenAPIErrorCode.CommunicationFailure;
                    }
                }
                else 
                {
                    m_eErrorCode = OpenAPIErrorCode.CommunicationFailure;
                }
                return false;
            }

            // The certificate is taken only after a reply has been received, so Certificate keeps
            // the one from the last successful exchange.
            m_certX509 = objAppReq.Certificate;

            if (m_dlgtRecvResponseMsg != null)
            {
                // The response delegate runs before any check of the reply, so it also sees Fault
                // replies, refusals and malformed documents.
                m_iInvoke.Invoke(m_dlgtRecvResponseMsg, new Object[] { xmlResMsg });
            }
            if (m_evAppRequest != null)
            {
                // The event is set for every reply that arrives, whatever it contains. A waiter
                // learns only that an exchange finished, and the outcome is in ErrorCode and the
                // return value.
                m_evAppRequest.Set();
            }

            try
            {
                // 処理結果格納用XmlElement取得
                XmlElement objRootElem = xmlResMsg.DocumentElement;
                XmlElement xmlDetailElem = null;
                XmlElement xmlResultElem = null;

                // Fault判定
                if (IsValidResponse(MSG_FAULT, xmlResMsg))
                {

                    // Detail格納用XmlElement取得
                    if (!GetElementByTag(objRootElem, TAG_DETAIL, ref xmlDetailElem))
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    if (!GetElementByTag(xmlDetailElem, TAG_RESULT, ref xmlResultElem))
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // 結果情報取得
                    if (!GetValueByTag(xmlResultElem, TAG_RESULTINF, ref strResult))
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // A Fault whose ResultInfo is anything other than Nack, compared
                    // case-sensitively, is reported as InvalidXmlFormat instead of a device error
                    // code.
                    if (strResult != NACK)
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // エラー情報取得
                    if (!GetValueByTag(xmlResultElem, TAG_ERRDETAILS, ref strErrMsg))
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // An ErrorDetails string that TransStringToErrCode does not list makes it
                    // throw. The catch below turns that into InvalidXmlFormat.
                    m_eErrorCode = TransStringToErrCode(strErrMsg);
                    return false;
                }

                // 処理結果格納用XmlElement取得
                XmlElement xmlErrInfoElem = null;
                string strResultInf = "";
                string strErrCode = "";
                string strErrDesc = "";

                // Result/ResultInfo must be present for every non-Fault reply, so the public
                // methods that read them again can rely on them being there.
                if (!GetElementByTag(objRootElem, TAG_RESULT, ref xmlResultElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // 結果情報取得
                if (!GetValueByTag(xmlResultElem, TAG_RESULTINF, ref strResultInf))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // Example: ResultInfo 0 with ErrorInfo Code 101 and a Description gives a true
                // return here, ResultErrorCode 101 and that description. The public method then
                // returns false with NoError.
                if (strResultInf != ACK_NUM)
                {
                    if (!GetElementByTag(xmlResultElem, TAG_ERRINF, ref xmlErrInfoElem))
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // エラー情報-エラーコード取得
                    if (!GetValueByTag(xmlErrInfoElem, TAG_CODE, ref strErrCode))
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // A non-numeric Code throws and ends in InvalidXmlFormat. If Code parses but
                    // Description is missing, ResultErrorCode keeps the parsed value while
                    // ErrorCode reports InvalidXmlFormat.
                    m_nResultErrorCode = Convert.ToInt32(strErrCode);

                    // エラー情報-詳細情報取得
                    if (!GetValueByTag(xmlErrInfoElem, TAG_DESC, ref strErrDesc))
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    m_strResultErrorDesc = strErrDesc;
                }
            }
            catch (Exception)
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Only direct children are searched, and they are matched by LocalName, so a namespace
        /// prefix is ignored. Exactly one match is required; none or more than one returns false.
        /// On a duplicate, strValue already holds the first match's text when false is returned.
        /// InnerText joins all text under the element.
        /// </summary>
        private bool GetValueByTag(XmlElement xmlElem, string strTagName, ref string strValue)
        {
            int nTagCount = 0;

            // ChildNodes also holds text, whitespace and comment nodes, whose LocalName is a
            // special value such as #text, so only element children can match these tag names.
            for (int i = 0; i < xmlElem.ChildNodes.Count; i++)
            {
                XmlNode node = xmlElem.ChildNodes[i];
                if (node.LocalName == strTagName)
                {
                    if (nTagCount > 0)
                    {
                        return false;
                    }
                    strValue = node.InnerText;
                    nTagCount++;
                }
            }

            if (nTagCount <= 0)
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Unlike the element overload, this one searches every descendant by qualified name and
        /// requires exactly one match.
        /// </summary>
        private bool GetValueByTag(XmlDocument XmlDoc, string strTagName, ref string strValue)
        {
            // GetElementsByTagName compares the qualified name, so a prefixed element such as
            // x:Code does not match Code here, while the LocalName checks in the other overload
            // would match it.
            XmlNodeList xmlList = XmlDoc.DocumentElement.GetElementsByTagName(strTagName);

            if (xmlList.Count != 1)
            {
                return false;
            }
            strValue = xmlList.Item(0).InnerText;

            return true;
        }
        /// <summary>
        /// The same rule applies: exactly one direct child with that LocalName. On a duplicate,
        /// xmlTag is left pointing at the first match even though false is returned.
        /// </summary>
        private bool GetElementByTag(XmlElement xmlParent, string strTagName, ref XmlElement xmlTag)
        {
            // Reset first, so a not-found result always leaves xmlTag null, even when the caller
            // passes a variable reused from an earlier lookup or loop pass.
            xmlTag = null;

            for (int i = 0; i < xmlParent.ChildNodes.Count; i++)
            {
                XmlNode node = xmlParent.ChildNodes[i];
                if (node.LocalName == strTagName)
                {
                    if (xmlTag != null)
                    {
                        return false;
                    }
                    xmlTag = (XmlElement)node;
                }
            }

            if (xmlTag == null)
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Matches are appended to whatever xmlList already holds, and the returned count includes
        /// those earlier entries. Callers pass a fresh list so the count equals the number of
        /// matches.
        /// </summary>
        private int GetArrayElement(XmlElement xmlParent, string strTagName, ref List<XmlElement> xmlList)
        {
            // Matches are added in document order. AppReqExtGetApplicationList relies on this when
            // it takes the first ArraySize entries.
            for (int i = 0; i < xmlParent.ChildNodes.Count; i++)
            {
                XmlNode node = xmlParent.ChildNodes[i];
                if (node.LocalName == strTagName)
                {
                    xmlList.Add((XmlElement)node);
                }
            }

            return xmlList.Count;
        }
        /// <summary>
        /// The document is saved and read again from its start. The first non-whitespace node must
        /// be the XML declaration, and the next must be the root element named strCmdName. A
        /// comment or DOCTYPE between them makes the check fail. XmlResolver is null, so no
        /// external resource is fetched while reading.
        /// </summary>
        private bool IsValidResponse(string strCmdName, XmlDocument XmlDoc)
        {
            MemoryStream strm = new MemoryStream();

            if (XmlDoc == null)
            {
                return false;
            }

            // The check reads a saved copy in memory with a forward-only reader, so it can see
            // node order, including the declaration.
            XmlDoc.Save(strm);
            strm.Seek(0, SeekOrigin.Begin);
            XmlTextReader XmlReader = new XmlTextReader(strm);
            XmlReader.XmlResolver = null;
            try
            {
                if (!IsXmlHeader(XmlReader))
                {
                    return false;
                }
                if (!SearchXmlSection(XmlReader, strCmdName))
                {
                    return false;
                }
            }
            finally
            {
                // The finally block closes both the stream and the reader on every path, including
                // the early false returns.
                strm.Seek(0, SeekOrigin.Begin);
                if (strm != null)
                {
                    strm.Close();
                }
                if (XmlReader != null)
                {
                    XmlReader.Close();
                }
            }

            return true;
        }
        /// <summary>
        /// The loop stops at the first non-whitespace node or at the end of input. An empty stream
        /// leaves NodeType at None, so the method returns false.
        /// </summary>
        private bool IsXmlHeader(XmlTextReader xmlReader)
        {
            if (xmlReader == null)
            {
                throw new ArgumentNullException();
            }

            while (xmlReader.Read() && xmlReader.NodeType == XmlNodeType.Whitespace) ;

            if (xmlReader.NodeType != XmlNodeType.XmlDeclaration)
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Continues reading from where IsXmlHeader stopped, so it must be called right after it.
        /// The root name is compared by LocalName, so a prefixed root such as s:Fault still matches
        /// Fault.
        /// </summary>
        private bool SearchXmlSection(XmlTextReader xmlReader, string strSection)
        {
            if (xmlReader == null)
            {
                throw new ArgumentNullException();
            }

            while (xmlReader.Read() && xmlReader.NodeType == XmlNodeType.Whitespace) ;

            if (xmlReader.NodeType != XmlNodeType.Element)
            {
                return false;
            }

            if (xmlReader.LocalName != strSection)
            {
                return false;
            }
            return true;
        }
        private OpenAPIErrorCode TransStringToErrCode(string strErrMsg)
        {
            // The NoError start value is never returned, because every case assigns a code and the
            // default case throws.
            OpenAPIErrorCode eErrCode = OpenAPIErrorCode.NoError;

            // Only these fifteen strings are recognised, and the match is exact and
            // case-sensitive. Any other string throws ArgumentOutOfRangeException, which MessageIO
            // reports as InvalidXmlFormat.
            switch (strErrMsg)
            {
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
                    throw new ArgumentOutOfRangeException();
            }

            return eErrCode;
        }

        #endregion

        #region device information

        /// <summary>
        /// Only Result/ResultInfo is required. Every information block is optional, and a missing
        /// one leaves its defaults of empty string, 0 or false. The Convert.ToInt32 calls here run
        /// outside any try, so a non-numeric version or Installed value throws out of this method.
        /// </summary>
        public bool AppReqExtGetDeviceInfo(ref DeviceInfoAll DevInfoAll)
        {
            XmlDocument XmlReqMsg = CreateAppReqExtGetDeviceInfoData();
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";
            string strValue = "";

            // 通信処理
            if (!MessageIO(m_objSetupFuncVer, MSG_APPREQEXTGETDEVINF, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTGETDEVINF, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 処理結果格納用XmlElement取得
            XmlElement XmlRootElem = XmlResMsg.DocumentElement;
            XmlElement xmlResultElem = null;
            XmlElement xmlDevInfoElem = null;
            XmlElement xmlOpenApiInfoElem = null;
            XmlElement xmlProtocolVerElem = null;
            XmlElement xmlNetInfoElem = null;
            XmlElement xmlHddInfoElem = null;
            XmlElement xmlJobLogInfoElem = null;
            XmlElement xmlLogVerElem = null;

            if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref xmlResultElem))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 結果情報取得
            if (!GetValueByTag(xmlResultElem, TAG_RESULTINF, ref strResultInf))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }
            // false with NoError means the device refused the request. ResultErrorCode and
            // ResultErrorDesc were set by MessageIO.
            if (strResultInf != ACK_NUM)
            {
                m_eErrorCode = OpenAPIErrorCode.NoError;
                return false;
            }

            // 機器情報
            DevInfoAll.DevInfo.strProductName = "";
            DevInfoAll.DevInfo.strProductID = "";
            DevInfoAll.DevInfo.strDeviceID = "";
            DevInfoAll.DevInfo.strSerialNo = "";
            if (GetElementByTag(XmlRootElem, TAG_DEVINF, ref xmlDevInfoElem))
            {
                // A duplicated child fails GetValueByTag and leaves the empty default in place,
                // because strValue is copied into the struct only after a successful lookup.
                if (GetValueByTag(xmlDevInfoElem, TAG_PRODUCTNAME, ref strValue))
                {
                    DevInfoAll.DevInfo.strProductName = strValue;
                }
                if (GetValueByTag(xmlDevInfoElem, TAG_PRODUCTID, ref strValue))
                {
                    DevInfoAll.DevInfo.strProductID = strValue;
                }
                if (GetValueByTag(xmlDevInfoElem, TAG_DEVID, ref strValue))
                {
                    DevInfoAll.DevInfo.strDeviceID = strValue;
                }
                if (GetValueByTag(xmlDevInfoElem, TAG_SERIALNO, ref strValue))
                {
                    DevInfoAll.DevInfo.strSerialNo = strValue;
                }
            }

            // OpenAPI情報
            DevInfoAll.OpenAPIInfo.ProtocolVer.nMajor = 0;
            DevInfoAll.OpenAPIInfo.ProtocolVer.nMinor = 0;
            // The && stops at the first missing element, so the version is read only when both
            // OpenAPIInformation and ProtocolVersion are present exactly once.
            if (GetElementByTag(XmlRootElem, TAG_OPENAPIINF, ref xmlOpenApiInfoElem) &&
                GetElementByTag(xmlOpenApiInfoElem, TAG_PROTOCOLVER, ref xmlProtocolVerElem))
            {
                if (GetValueByTag(xmlProtocolVerElem, TAG_MAJOR, ref strValue))
                {
                    DevInfoAll.OpenAPIInfo.ProtocolVer.nMajor = Convert.ToInt32(strValue);
                }
                if (GetValueByTag(xmlProtocolVerElem, TAG_MINOR, ref strValue))
                {
                    DevInfoAll.OpenAPIInfo.ProtocolVer.nMinor = Convert.ToInt32(strValue);
                }
            }

            // ネットワーク情報
            DevInfoAll.NetInfo.strMacAddress = "";
            if (GetElementByTag(XmlRootElem, TAG_NETWORKINF, ref xmlNetInfoElem) &&
                GetValueByTag(xmlNetInfoElem, TAG_MACADDRESS, ref strValue))
            {
                DevInfoAll.NetInfo.strMacAddress = strValue;
            }

            // HDD情報
            DevInfoAll.HddInfo.bInstalled = false;
            // Example: Installed 2 gives true, and 1 or 0 gives false.
            if (GetElementByTag(XmlRootElem, TAG_HDD, ref xmlHddInfoElem) &&
                GetValueByTag(xmlHddInfoElem, TAG_INSTALLED, ref strValue))
            {
                // Only 2 counts as an installed HDD.
                DevInfoAll.HddInfo.bInstalled = (Convert.ToInt32(strValue) == 2) ? true : false;
            }

            // JobLog情報
            DevInfoAll.JobLogInfo.LogVer.nMajor = 0;
            DevInfoAll.JobLogInfo.LogVer.nMinor = 0;
            if (GetElementByTag(XmlRootElem, TAG_JOBLOGINF, ref xmlJobLogInfoElem) &&
                GetElementByTag(xmlJobLogInfoElem, TAG_LOGVER, ref xmlLogVerElem))
            {
                if (GetValueByTag(xmlLogVerElem, TAG_MAJOR, ref strValue))
                {
                    DevInfoAll.JobLogInfo.LogVer.nMajor = Convert.ToInt32(strValue);
                }
                if (GetValueByTag(xmlLogVerElem, TAG_MINOR, ref strValue))
                {
                    DevInfoAll.JobLogInfo.LogVer.nMinor = Convert.ToInt32(strValue);
                }
            }
            return true;
        }

        #endregion

        #region openapi setting

        /// <summary>
        /// strAuthKey is written only when a single AuthKey is found, except on a duplicate, where
        /// it may already hold the first value when false is returned. The key is what the other
        /// requests put into OperatorInfo.
        /// </summary>
        public bool AppReqExtLogin(string strUserName, string strUserPassword, bool bDevLock, ref string strAuthKey)
        {
            // The request is built before MessageIO clears the error state. If building it throws,
            // ErrorCode still holds the result of the previous call.
            XmlDocument XmlReqMsg = CreateAppReqExtLoginData(strUserName, strUserPassword, bDevLock);
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";

            // 通信処理
            if (!MessageIO(m_objSetupFuncVer, MSG_APPREQEXTLOGIN, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTLOGIN, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 処理結果格納用XmlElement取得
            XmlElement XmlRootElem = XmlResMsg.DocumentElement;
            XmlElement XmlResultElem = null;
            XmlElement XmlOperatorInfElem = null;

            if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref XmlResultElem))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 結果情報取得
            if (!GetValueByTag(XmlResultElem, TAG_RESULTINF, ref strResultInf))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }
            if (strResultInf != ACK_NUM)
            {
                m_eErrorCode = OpenAPIErrorCode.NoError;
                return false;
            }

            // OperatorInfo is looked up directly under the reply's root, as a sibling of Result,
            // not inside it.
            if (!GetElementByTag(XmlRootElem, TAG_OPERATORINF, ref XmlOperatorInfElem))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 未設定パラメータ取得
            // AuthKey
            if (!GetValueByTag(XmlOperatorInfElem, TAG_AUTHKEY, ref strAuthKey))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 戻り値に成功を設定する  
            return true;
        }
        /// <summary>
        /// Uses the same Result/ResultInfo rule as the other requests: false with NoError means the
        /// device refused.
        /// </summary>
        public bool AppReqExtLogout(string strAuthKey)
        {
            XmlDocument XmlReqMsg = CreateAppReqExtLogoutData(strAuthKey);
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";

            // 通信処理
            if (!MessageIO(m_objSetupFuncVer, MSG_APPREQEXTLOGOUT, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTLOGOUT, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 処理結果格納用XmlElement取得
            XmlElement XmlRootElem = XmlResMsg.DocumentElement;
            XmlElement XmlResultElem = null;

            if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref XmlResultElem))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 結果情報取得
            if (!GetValueByTag(XmlResultElem, TAG_RESULTINF, ref strResultInf))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }
            if (strResultInf != ACK_NUM)
            {
                m_eErrorCode = OpenAPIErrorCode.NoError;
                return false;
            }

            // 戻り値に成功を設定する  
            return true;
        }
        /// <summary>
        /// The device-assigned number is written straight into objAppRegInfo.nAppNo through the ref
        /// argument.
        /// </summary>
        public bool AppReqExtSetApplication(string strAuthKey, ref AppRegInfo objAppRegInfo)
        {
            // The name, ID, node and registration type are read from the struct and stay as they
            // were sent.
            return AppReqExtSetApplication(strAuthKey, objAppRegInfo.nRegType,
                objAppRegInfo.strAppName, objAppRegInfo.strAppId, 
                objAppRegInfo.strAppNode, ref objAppRegInfo.nAppNo);
        }
        /// <summary>
        /// nAppNo is input only when nRegType is not 1, and on success it is overwritten with the
        /// number from the reply. The Convert.ToInt32 on the reply runs outside any try, so a
        /// non-numeric No throws out of this method.
        /// </summary>
        public bool AppReqExtSetApplication(string strAuthKey, int nRegType,
            string strAppName, string strAppId, string strAppNode, ref int nAppNo)
        {
            XmlDocument XmlReqMsg = CreateAppReqExtSetApplicationData(strAuthKey, nRegType,
                strAppName, strAppId, strAppNode, nAppNo, m_objJobMngFuncVer);
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";
            string strAppNo = "";

            // 通信処理
            if (!MessageIO(m_objSetupFuncVer, MSG_APPREQEXTSETAPP, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTSETAPP, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 処理結果格納用XmlElement取得
            XmlElement XmlRootElem = XmlResMsg.DocumentElement;
            XmlElement xmlResultInfoElem = null;
            XmlElement xmlAppRegElem = null;

            if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref xmlResultInfoElem))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 結果情報取得
            if (!GetValueByTag(xmlResultInfoElem, TAG_RESULTINF, ref strResultInf))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }
            if (strResultInf != ACK_NUM)
            {
                m_eErrorCode = OpenAPIErrorCode.NoError;
                return false;
            }

            // アプリ登録情報要素格納
            if (!GetElementByTag(XmlRootElem, TAG_APPREGISTRATION, ref xmlAppRegElem))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 未設定パラメータ取得
            // アプリ番号
            if (!GetValueByTag(xmlAppRegElem, TAG_NO, ref strAppNo))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }
            // Example: a reply No of 12 sets nAppNo to 12, even for a non-automatic registration
            // that sent a different number.
            nAppNo = Convert.ToInt32(strAppNo);

            // 戻り値に成功を設定する  
            return true;
        }
        /// <summary>
        /// This method has no try around its parsing, since the only steps after MessageIO are tag
        /// lookups and none of them converts text.
        /// </summary>
        public bool AppReqExtDeleteApplication(string strAuthKey, int nAppNo)
        {
            XmlDocument XmlReqMsg = CreateAppReqExtDeleteApplicationData(strAuthKey, nAppNo);
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";
            string strAppNo = "";

            // 通信処理
            if (!MessageIO(m_objSetupFuncVer, MSG_APPREQEXTDELAPP, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTDELAPP, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 処理結果格納用XmlElement取得
            XmlElement XmlRootElem = XmlResMsg.DocumentElement;
            XmlElement XmlResultInfoElem = null;
            XmlElement XmlAppRegElem = null;

            if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref XmlResultInfoElem))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 結果情報取得
            if (!GetValueByTag(XmlResultInfoElem, TAG_RESULTINF, ref strResultInf))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }
            if (strResultInf != ACK_NUM)
            {
                m_eErrorCode = OpenAPIErrorCode.NoError;
                return false;
            }

            // アプリ登録情報要素格納
            if (!GetElementByTag(XmlRootElem, TAG_APPREGISTRATION, ref XmlAppRegElem))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // アプリ番号
            if (!GetValueByTag(XmlAppRegElem, TAG_NO, ref strAppNo))
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 戻り値に成功を設定する  
            return true;
        }
        /// <summary>
        /// Entries are appended to lstAppList, which is never cleared. A failure part-way leaves
        /// the entries parsed so far in it. A null list throws inside the try and is reported as
        /// InvalidXmlFormat.
        /// </summary>
        public bool AppReqExtGetApplicationList(List<AppList> lstAppList)
        {
            XmlDocument XmlReqMsg = CreateAppReqExtGetApplicationListData();
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";
            XmlElement XmlRootElem = null;
            XmlElement XmlResultElem = null;
            XmlElement XmlAppRegListElem = null;
            XmlElement XmlFuncVerElem = null;
            List<XmlElement> lstXmlAppRegElem;
            string strTmp = "";
            string strArraySize = "";
            int nArraySize = 0;
            AppList objAppList;

            // 通信処理
            if (!MessageIO(m_objSetupFuncVer, MSG_APPREQEXTGETAPPLIST, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTGETAPPLIST, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // レスポンス解析
            try
            {
                // 処理結果格納用XmlElement取得
                XmlRootElem = XmlResMsg.DocumentElement;
                XmlResultElem = null;
                XmlAppRegListElem = null;
                XmlFuncVerElem = null;
                lstXmlAppRegElem = new List<XmlElement>();

                if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref XmlResultElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 結果情報取得
                if (!GetValueByTag(XmlResultElem, TAG_RESULTINF, ref strResultInf))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                if (strResultInf != ACK_NUM)
                {
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }

                // アプリ登録情報要素格納
                if (!GetElementByTag(XmlRootElem, TAG_APPREGISTRATIONLST, ref XmlAppRegListElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // アプリ登録情報配列サイズ取得
                if (!GetValueByTag(XmlAppRegListElem, TAG_ARRAYSIZE, ref strArraySize))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // Example: ArraySize 2 with three ApplicationRegistration elements parses the
                // first two, and with only one element it fails before anything is added.
                // ArraySize 0 or a negative number adds nothing and returns true.
                nArraySize = Convert.ToInt32(strArraySize);

                // アプリ登録情報要素
                if (nArraySize > 0)
                {
                    if (GetArrayElement(XmlAppRegListElem, TAG_APPREGISTRATION, ref lstXmlAppRegElem) < nArraySize)
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // Only the first nArraySize elements are parsed, and each must have Name, No
                    // and a FunctionVersion with ApplicationType, Major, Minor and Special.
                    for (int i = 0; i < nArraySize; i++)
                    {
                        XmlElement XmlAppRegElem = lstXmlAppRegElem[i];

                        // アプリ登録情報
                        objAppList = new AppList();

                        // アプリ名
                        if (!GetValueByTag(XmlAppRegElem, TAG_NAME, ref strTmp))
                        {
                            // 無効なXMLファイル形式エラー設定
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }
                        objAppList.strAppName = strTmp;

                        // アプリ番号
                        if (!GetValueByTag(XmlAppRegElem, TAG_NO, ref strTmp))
                        {
                            // 無効なXMLファイル形式エラー設定
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }
                        objAppList.nAppNo = Convert.ToInt32(strTmp);

                        // 機能バージョン情報
                        objAppList.objFuncVersion = new FunctionVersion();

                        if (!GetElementByTag(XmlAppRegElem, TAG_FUNCVERSION, ref XmlFuncVerElem))
                        {
                            // 無効なXMLファイル形式エラー設定
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }

                        // アプリケーションタイプ
                        if (!GetValueByTag(XmlFuncVerElem, TAG_APPTYPE, ref strTmp))
                        {
                            // 無効なXMLファイル形式エラー設定
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }
                        objAppList.objFuncVersion.ApplicationType = Convert.ToInt32(strTmp);

                        // バージョン(Major)
                        if (!GetValueByTag(XmlFuncVerElem, TAG_MAJOR, ref strTmp))
                        {
                            // 無効なXMLファイル形式エラー設定
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }
                        // Convert.ToInt16 throws above 32767. The catch below reports that as
                        // InvalidXmlFormat.
                        objAppList.objFuncVersion.Major = Convert.ToInt16(strTmp);

                        // バージョン(Minor)
                        if (!GetValueByTag(XmlFuncVerElem, TAG_MINOR, ref strTmp))
                        {
                            // 無効なXMLファイル形式エラー設定
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }
                        objAppList.objFuncVersion.Minor = Convert.ToInt16(strTmp);

                        // スペシャル
                        if (!GetValueByTag(XmlFuncVerElem, TAG_SPECIAL, ref strTmp))
                        {
                            // 無効なXMLファイル形式エラー設定
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }
                        objAppList.objFuncVersion.Special = strTmp;

                        // アプリ登録情報要素に追加
                        lstAppList.Add(objAppList);
                    }
                }
            }
            catch (Exception)
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 戻り値に成功を設定する  
            return true;
        }
        /// <summary>
        /// bEnableNotify is the value sent as the near-full flag.
        /// </summary>
        public bool AppReqExtSetApplicationDetails(string strAuthKey, int nAppNo, DetailSetting objDetailSetting)
        {
            return AppReqExtSetApplicationDetails(strAuthKey, nAppNo,
                objDetailSetting.strNotifyAddress, objDetailSetting.nNotifyPortNo, objDetailSetting.bNotifyUseSsl,
                objDetailSetting.nNotifyTimeOut, objDetailSetting.bEnableNotify);
        }
        /// <summary>
        /// The reply is checked only for its ResultInfo, and nothing from it is returned to the
        /// caller.
        /// </summary>
        public bool AppReqExtSetApplicationDetails(string strAuthKey, int nAppNo,
            string strNotifyAddress, int nNotifyPortNo, bool bNotifyUseSsl, int nNotifyTimeOut, bool bNearFullNotify)
        {
            XmlDocument XmlReqMsg = CreateAppReqExtSetApplicationDetailsData(strAuthKey, nAppNo,
                strNotifyAddress, nNotifyPortNo, bNotifyUseSsl, nNotifyTimeOut, bNearFullNotify);
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";

            // 通信処理
            if (!MessageIO(m_objSetupFuncVer, MSG_APPREQEXTSETAPPDETAILS, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTSETAPPDETAILS, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // レスポンス解析
            try
            {
                // 処理結果格納用XmlElement取得
                XmlElement XmlRootElem = XmlResMsg.DocumentElement;
                XmlElement XmlResultElem = null;

                if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref XmlResultElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 結果情報取得
                if (!GetValueByTag(XmlResultElem, TAG_RESULTINF, ref strResultInf))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                if (strResultInf != ACK_NUM)
                {
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }
            }
            catch (Exception)
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 戻り値に成功を設定する  
            return true;
        }
        /// <summary>
        /// objAppDetails is filled in reply order, so a failure part-way leaves the fields read so
        /// far. nRegType and strAppId are reset to 0 and empty instead of being read from the
        /// reply.
        /// </summary>
        public bool AppReqExtGetApplicationDetails(string strAppId, int nAppNo, ref AppDetails objAppDetails)
        {
            XmlDocument XmlReqMsg = CreateAppReqExtGetApplicationDetailsData(strAppId, nAppNo);
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";
            XmlElement XmlRootElem = null;
            XmlElement XmlResultElem = null;
            XmlElement XmlAppRegElem = null;
            XmlElement XmlDetailSetElem = null;
            XmlElement XmlJobLogElem = null;
            XmlElement XmlOpenApiProtocolSetElem = null;
            XmlElement XmlPrimarySetElem = null;
            XmlElement XmlSslSettingElem = null;
            XmlElement XmlNearFullSettingElem = null;
            string strTmp = "";

            // 通信処理
            if (!MessageIO(m_objSetupFuncVer, MSG_APPREQEXTGETAPPDETAILS, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTGETAPPDETAILS, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // レスポンス解析
            try
            {
                // 処理結果格納用XmlElement取得
                XmlRootElem = XmlResMsg.DocumentElement;

                if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref XmlResultElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 結果情報取得
                if (!GetValueByTag(XmlResultElem, TAG_RESULTINF, ref strResultInf))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                if (strResultInf != ACK_NUM)
                {
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }

                // アプリ登録情報
                objAppDetails.objAppRegInfo.nRegType = 0;
                objAppDetails.objAppRegInfo.strAppId = "";

                // 処理結果格納用XmlElement取得
                if (!GetElementByTag(XmlRootElem, TAG_APPREGISTRATION, ref XmlAppRegElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // アプリ名
                if (!GetValueByTag(XmlAppRegElem, TAG_NAME, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                objAppDetails.objAppRegInfo.strAppName = strTmp;

                // ノード
                if (!GetValueByTag(XmlAppRegElem, TAG_NODE, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                objAppDetails.objAppRegInfo.strAppNode = strTmp;

                // アプリ番号
                if (!GetValueByTag(XmlAppRegElem, TAG_NO, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                objAppDetails.objAppRegInfo.nAppNo = Convert.ToInt32(strTmp);

                // 詳細設定
                // 処理結果格納用XmlElement取得
                if (!GetElementByTag(XmlRootElem, TAG_DETAILSETTING, ref XmlDetailSetElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // ジョブログ設定
                // 処理結果格納用XmlElement取得
                if (!GetElementByTag(XmlDetailSetElem, TAG_JOBLOG, ref XmlJobLogElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // OpenAPIプロトコル設定
                // 処理結果格納用XmlElement取得
                if (!GetElementByTag(XmlJobLogElem, TAG_OPENAPIPROTOCOLSETTING, ref XmlOpenApiProtocolSetElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // プライマリ設定
                // 処理結果格納用XmlElement取得
                if (!GetElementByTag(XmlOpenApiProtocolSetElem, TAG_PRIMARYSETTING, ref XmlPrimarySetElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // アドレス
                if (!GetValueByTag(XmlPrimarySetElem, TAG_ADDRESS, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                objAppDetails.objDetailSetting.strNotifyAddress = strTmp;

                // ポート番号
                if (!GetValueByTag(XmlPrimarySetElem, TAG_PORTNO, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                objAppDetails.objDetailSetting.nNotifyPortNo = Convert.ToInt32(strTmp);

                // SSL設定
                // 処理結果格納用XmlElement取得
                if (!GetElementByTag(XmlPrimarySetElem, TAG_SSLSETTING, ref XmlSslSettingElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // 有効/無効
                if (!GetValueByTag(XmlSslSettingElem, TAG_ENABLE, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // Example: Enable 2 gives true, and 1 or 0 gives false.
                objAppDetails.objDetailSetting.bNotifyUseSsl = (Convert.ToInt32(strTmp) == 2) ? true : false;

                // タイムアウト値
                if (!GetValueByTag(XmlPrimarySetElem, TAG_TIMEOUT, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // TimeOut is returned as the number received, unchanged.
                objAppDetails.objDetailSetting.nNotifyTimeOut = Convert.ToInt32(strTmp);

                // ニアフル設定
                if (!GetElementByTag(XmlJobLogElem, TAG_NEARFULLSETTING, ref XmlNearFullSettingElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // 有効/無効
                if (!GetValueByTag(XmlNearFullSettingElem, TAG_ENABLE, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // The near-full Enable goes into bEnableNotify, the same field the DetailSetting
                // overload of AppReqExtSetApplicationDetails sends as the near-full flag. A read
                // followed by a write keeps the device's value.
                objAppDetails.objDetailSetting.bEnableNotify = (Convert.ToInt32(strTmp) == 2) ? true : false;
            }
            catch (Exception)
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 戻り値に成功を設定する  
            return true;
        }

        #endregion

        #region device setting

        /// <summary>
        /// The struct fields are passed by value, so objDevSetting is not changed.
        /// </summary>
        public bool AppReqExtSetDeviceSetting(string strAuthKey, DeviceSetting objDevSetting)
        {
            return AppReqExtSetDeviceSetting(strAuthKey, objDevSetting.bEnableLog, objDevSetting.nOperation,
                objDevSetting.bEnableTotalLog, objDevSetting.bEnableAccountLog, objDevSetting.bEnableAuditLog);
        }
        /// <summary>
        /// As with set-details, the reply is checked only for its ResultInfo.
        /// </summary>
        public bool AppReqExtSetDeviceSetting(string strAuthKey,
            bool bEnableLog, int nOperation, bool bEnableTotalLog, bool bEnableAccountLog, bool bEnableAuditLog)
        {
            XmlDocument XmlReqMsg = CreateAppReqExtSetDeviceSettingData(strAuthKey, bEnableLog, nOperation, 
                bEnableTotalLog, bEnableAccountLog, bEnableAuditLog);
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";

            // 通信処理
            if (!MessageIO(m_objSetupFuncVer, MSG_APPREQEXTSETDEVSETTING, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTSETDEVSETTING, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // レスポンス解析
            try
            {
                // 処理結果格納用XmlElement取得
                XmlElement XmlRootElem = XmlResMsg.DocumentElement;
                XmlElement XmlResultElem = null;

                if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref XmlResultElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 結果情報取得
                if (!GetValueByTag(XmlResultElem, TAG_RESULTINF, ref strResultInf))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                if (strResultInf != ACK_NUM)
                {
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }
            }
            catch (Exception)
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 戻り値に成功を設定する  
            return true;
        }
        /// <summary>
        /// The struct fields are filled through ref, so objDevSetting keeps the fields read so far
        /// when parsing stops part-way.
        /// </summary>
        public bool AppReqExtGetDeviceSetting(string strAuthKey, ref DeviceSetting objDevSetting)
        {
            return AppReqExtGetDeviceSetting(strAuthKey, ref objDevSetting.bEnableLog, ref objDevSetting.nOperation,
                ref objDevSetting.bEnableTotalLog, ref objDevSetting.bEnableAccountLog, ref objDevSetting.bEnableAuditLog);
        }
        public bool AppReqExtGetDeviceSetting(string strAuthKey,
            ref bool bEnableLog, ref int nOperation, ref bool bEnableTotalLog, ref bool bEnableAccountLog, ref bool bEnableAuditLog)
        {
            XmlDocument XmlReqMsg = CreateAppReqExtGetDeviceSettingData(strAuthKey);
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";
            string strTmp = "";

            // 通信処理
            if (!MessageIO(m_objSetupFuncVer, MSG_APPREQEXTGETDEVSETTING, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTGETDEVSETTING, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // レスポンス解析
            try
            {
                // 処理結果格納用XmlElement取得
                XmlElement XmlResultElem = null;
                XmlElement XmlRootElem = XmlResMsg.DocumentElement;
                XmlElement XmlJobLogElem = null;
                XmlElement XmlFullSetElem = null;
                XmlElement XmlJobLogFuncElem = null;
                XmlElement XmlObtainInfoElem = null;

                if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref XmlResultElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 結果情報取得
                if (!GetValueByTag(XmlResultElem, TAG_RESULTINF, ref strResultInf))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                if (strResultInf != ACK_NUM)
                {
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }

                // ジョブログ設定
                // 処理結果格納用XmlElement取得
                if (!GetElementByTag(XmlRootElem, TAG_JOBLOG, ref XmlJobLogElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 有効/無効
                if (!GetValueByTag(XmlJobLogElem, TAG_ENABLE, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // Only 2 counts as enabled. Every other number gives false, and nOperation is
                // returned as received.
                bEnableLog = (Convert.ToInt32(strTmp) == 2) ? true : false;

                // フル設定取得
                if (!GetElementByTag(XmlJobLogElem, TAG_FULLSETTING, ref XmlFullSetElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                //運用
                if (!GetValueByTag(XmlFullSetElem, TAG_OPERATION, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // A value read here can be passed straight back through AppReqExtSetDeviceSetting,
                // because CreateStructJobLog sends nOperation unchanged.
                nOperation = Convert.ToInt32(strTmp);

                // ジョブログ取得情報
                // 処理結果格納用XmlElement取得
                if (!GetElementByTag(XmlJobLogElem, TAG_JOBLOGFUNC, ref XmlJobLogFuncElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 情報取得
                // 処理結果格納用XmlElement取得
                if (!GetElementByTag(XmlJobLogFuncElem, TAG_OBTAININF, ref XmlObtainInfoElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 合計ページ数ログ
                if (!GetValueByTag(XmlObtainInfoElem, TAG_TOTAL, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // Example: Total 2, Account 1 and Audit 2 give true, false and true, the same
                // encoding CreateStructJobLog uses for these flags.
                bEnableTotalLog = (Convert.ToInt32(strTmp) == 2) ? true : false;

                // 集計管理ログ
                if (!GetValueByTag(XmlObtainInfoElem, TAG_ACCOUNT, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                bEnableAccountLog = (Convert.ToInt32(strTmp) == 2) ? true : false;

                // ユーザー認証ログ
                if (!GetValueByTag(XmlObtainInfoElem, TAG_AUDIT, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                bEnableAuditLog = (Convert.ToInt32(strTmp) == 2) ? true : false;
            }
            catch (Exception)
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 戻り値に成功を設定する  
            return true;
        }

        #endregion

        #region job log

        /// <summary>
        /// This only asks the device to start building the file. Progress and the download location
        /// come from polling AppReqExtConfirm.
        /// </summary>
        public bool AppReqExtCreateLogFile(string strAuthKey, string strAppId, int nAppNo)
        {
            XmlDocument XmlReqMsg = CreateAppReqExtCreateLogFileData(strAuthKey, strAppId, nAppNo);
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";

            // 通信処理
            if (!MessageIO(m_objJobMngFuncVer, MSG_APPREQEXTCREATELOGFILE, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTCREATELOGFILE, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // レスポンス解析
            try
            {
                // 処理結果格納用XmlElement取得
                XmlElement XmlRootElem = XmlResMsg.DocumentElement;
                XmlElement XmlResultElem = null;

                if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref XmlResultElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 結果情報取得
                if (!GetValueByTag(XmlResultElem, TAG_RESULTINF, ref strResultInf))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                if (strResultInf != ACK_NUM)
                {
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }
            }
            catch (Exception)
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 戻り値に成功を設定する  
            return true;
        }
        /// <summary>
        /// There is no auth key here; the request is tied to the job-management function version
        /// and nAppNo. All conversions run inside the try, so any bad number becomes
        /// InvalidXmlFormat.
        /// </summary>
        public bool AppReqExtConfirm(int nAppNo, int nItem, ref LogInfo objLogInfo)
        {
            // nItem is sent as the Item element. Only JobLogStatus and, when creation is complete,
            // LogFileInfo are read from the reply.
            XmlDocument XmlReqMsg = CreateAppReqExtConfirmData(nAppNo, nItem);
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";
            string strTmp = "";

            // 通信処理
            if (!MessageIO(m_objJobMngFuncVer, MSG_APPREQEXTCONFIRM, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTCONFIRM, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // レスポンス解析
            try
            {
                // 処理結果格納用XmlElement取得
                XmlElement XmlRootElem = XmlResMsg.DocumentElement;
                XmlElement XmlResultElem = null;
                XmlElement XmlJobLogStatusElem = null;
                XmlElement XmlLogFileInfElem = null;
                XmlElement XmlFilePathElem = null;
                XmlElement XmlV4PathElem = null;
                XmlElement XmlV6PathElem = null;

                if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref XmlResultElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 結果情報取得
                if (!GetValueByTag(XmlResultElem, TAG_RESULTINF, ref strResultInf))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                if (strResultInf != ACK_NUM)
                {
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }

                // 初期化
                objLogInfo.nState = -1;
                objLogInfo.nProgressRate = -1;
                objLogInfo.strV4Address = "";
                objLogInfo.strV6GlobalAddress = "";
                objLogInfo.strV6LocalAddress = "";
                objLogInfo.nOverWrite = -1;
                objLogInfo.nFileState = -1;

                // ジョブログ状態
                if (!GetElementByTag(XmlRootElem, TAG_JOBLOGSTATUS, ref XmlJobLogStatusElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 状態(State)取得
                if (!GetValueByTag(XmlJobLogStatusElem, TAG_STATE, ref strTmp))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                // Example: a Creating state with ProgressRate 40 sets nProgressRate to 40 and
                // returns true without needing LogFileInfo.
                objLogInfo.nState = Convert.ToInt32(strTmp);

                // ProgressRate is required only in states 1 and 2. For any other state, only
                // nState is set and nProgressRate stays -1.
                switch (objLogInfo.nState)
                {
                    case (int)LogState.Creating:      // 生成中
                    case (int)LogState.Created:      // 生成完了
                        // 進捗率取得
                        if (!GetValueByTag(XmlJobLogStatusElem, TAG_PROGRESSRATE, ref strTmp))
                        {
                            // 無効なXMLファイル形式エラー設定
                            m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                            return false;
                        }
                        objLogInfo.nProgressRate = Convert.ToInt32(strTmp);
                        break;
                }

                // LogFileInfo, FilePath, OverWrite and FileState are required only when generation
                // is complete. The V4 and V6 paths are optional, and a missing one leaves its
                // address empty.
                if (objLogInfo.nState == (int)LogState.Created)      // 生成完了
                {
                    // ログファイル情報取得
                    if (!GetElementByTag(XmlRootElem, TAG_LOGFILEINF, ref XmlLogFileInfElem))
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // ファイルパス取得
                    if (!GetElementByTag(XmlLogFileInfElem, TAG_FILEPATH, ref XmlFilePathElem))
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }

                    // V4アドレス取得
                    if (GetElementByTag(XmlFilePathElem, TAG_V4PATH, ref XmlV4PathElem))
                    {
                        // A V4Path without a V4Address, or with two of them, leaves the address
                        // empty and does not fail the call. The same holds for each V6 address.
                        if (GetValueByTag(XmlV4PathElem, TAG_V4ADDRESS, ref strTmp))
                        {
                            objLogInfo.strV4Address = strTmp;
                        }
                    }

                    // V6アドレス取得
                    if (GetElementByTag(XmlFilePathElem, TAG_V6PATH, ref XmlV6PathElem))
                    {
                        if (GetValueByTag(XmlV6PathElem, TAG_GLOBALADDRESS, ref strTmp))
                        {
                            objLogInfo.strV6GlobalAddress = strTmp;
                        }
                        if (GetValueByTag(XmlV6PathElem, TAG_LOCALADDRESS, ref strTmp))
                        {
                            objLogInfo.strV6LocalAddress = strTmp;
                        }
                    }

                    // 上書状態取得
                    if (!GetValueByTag(XmlLogFileInfElem, TAG_OVERWRITE, ref strTmp))
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    // OverWrite and FileState are returned as plain numbers, and this method does
                    // not interpret them.
                    objLogInfo.nOverWrite = Convert.ToInt32(strTmp);

                    // ファイル状態取得
                    if (!GetValueByTag(XmlLogFileInfElem, TAG_FILESTATE, ref strTmp))
                    {
                        // 無効なXMLファイル形式エラー設定
                        m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                        return false;
                    }
                    objLogInfo.nFileState = Convert.ToInt32(strTmp);
                }
            }
            catch (Exception)
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 戻り値に成功を設定する  
            return true;
        }

        /// <summary>
        /// Uses the job-management function version, like the other job-log requests, and the same
        /// Result/ResultInfo rule.
        /// </summary>
        public bool AppReqExtNotifyGetLogFile(string strAuthKey, string strAppId, int nAppNo)
        {
            XmlDocument XmlReqMsg = CreateAppReqExtNotifyGetLogFileData(strAuthKey, strAppId, nAppNo);
            XmlDocument XmlResMsg = new XmlDocument();
            string strResultInf = "";

            // 通信処理
            if (!MessageIO(m_objJobMngFuncVer, MSG_APPREQEXTNOTIFYGETLOGFILE, XmlReqMsg, ref XmlResMsg))
            {
                return false;
            }

            // レスポンスデータのチェック
            if (!IsValidResponse(MSG_APPRESEXTNOTIFYGETLOGFILE, XmlResMsg))
            {
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // レスポンス解析
            try
            {
                // 処理結果格納用XmlElement取得
                XmlElement XmlRootElem = XmlResMsg.DocumentElement;
                XmlElement XmlResultElem = null;

                if (!GetElementByTag(XmlRootElem, TAG_RESULT, ref XmlResultElem))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }

                // 結果情報取得
                if (!GetValueByTag(XmlResultElem, TAG_RESULTINF, ref strResultInf))
                {
                    // 無効なXMLファイル形式エラー設定
                    m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                    return false;
                }
                if (strResultInf != ACK_NUM)
                {
                    m_eErrorCode = OpenAPIErrorCode.NoError;
                    return false;
                }
            }
            catch (Exception)
            {
                // 無効なXMLファイル形式エラー設定
                m_eErrorCode = OpenAPIErrorCode.InvalidXmlFormat;
                return false;
            }

            // 戻り値に成功を設定する  
            return true;
        }

        #endregion

        #region download log file

        /// <summary>
        /// Downloads strSrcLogFilePath with Digest credentials into strDstLogFilePath, creating or
        /// truncating that file. Returns true both on completion and on cancel; bCanceled tells the
        /// two apart. A cancelled download leaves the partial file on disk. Returns false on any
        /// exception, with bConnectError set only for ConnectFailure and ProtocolError.
        /// </summary>
        public bool DownloadLogFile(string strUserName, string strPassword, string strSrcLogFilePath, string strDstLogFilePath,
            delegateDownloadLogFile dlgtDownLogFile, ref bool bConnectError, ref bool bCanceled)
        {
            WebClient webClient = null;
            Stream stream = null;
            BinaryReader reader = null;
            BinaryWriter writer = null;

            bConnectError = false;
            bCanceled = false;
            try
            {
                webClient = new WebClient();
                webClient.Credentials = new NetworkCredential(strUserName, strPassword, "Digest");
                long totalReceivedSize = 0;
                long totalSize = 0;
                // OpenRead sends the request and returns the response stream. An HTTP error status
                // or a refused connection throws WebException here, before the local file is
                // opened.
                stream = webClient.OpenRead(strSrcLogFilePath);
                reader = new BinaryReader(stream);
                // File.Open fails when the target directory is missing or the file is locked, and
                // the general catch below turns that into false.
                writer = new BinaryWriter(File.Open(strDstLogFilePath, FileMode.Create));
                // ResponseHeaders holds the headers of the response opened by OpenRead.
                WebHeaderCollection headers = webClient.ResponseHeaders;
                // The header name is compared exactly. If no Content-Length is found, totalSize
                // stays 0 and every progress report is 0.
                for (int i = 0; i < headers.Count; i++)
                {
                    if (headers.GetKey(i) == "Content-Length")
                    {
                        // Example: a Content-Length of 102400 sets totalSize to 102400. A
                        // non-numeric value throws, and the general catch returns false.
                        totalSize = Convert.ToInt64(headers.Get(i));
                        break;
                    }
                }

                bool bEndReceive = false;
                int emptyReceiveCount = 0;
                while (bEndReceive == false)
                {
                    // Progress is reported before each read, so the first report is always 0 and a
                    // cancel takes effect before the next chunk is fetched. A false return stops
                    // the loop with bCanceled set.
                    if (dlgtDownLogFile != null)
                    {
                        int RatePercentage = 0;
                        if (totalSize > 0)
                        {
                            // The multiplication is done in long before dividing. Example: 25600
                            // bytes received of 102400 gives 25.
                            RatePercentage = (int)((totalReceivedSize * 100) / totalSize);
                        }
                        if (dlgtDownLogFile(RatePercentage) == false)
                        {
                            bCanceled = true;
                            break;
                        }
                    }

                    // ReadBytes returns an empty array at end of stream, and writing an empty
                    // array adds nothing to the file.
                    byte[] buffer = reader.ReadBytes(10240);
                    writer.Write(buffer);
                    totalReceivedSize += buffer.Length;
                    // The loop ends only after 21 empty reads in a row with 250 ms sleeps between
                    // them. Every completed download therefore waits about 5.25 seconds after the
                    // last byte. A non-empty read resets the count.
                    if (buffer.Length == 0)
                    {
                        emptyReceiveCount++;
                        if (emptyReceiveCount > 20)
                        {
                            bEndReceive = true;
                        }
                        Thread.Sleep(250);
                    }
                    else
                    {
                        emptyReceiveCount = 0;
                    }
                }

                // 100%のイベント通知
                if ((bCanceled == false) && (dlgtDownLogFile != null))
                {
                    // The final report uses the total actually received. Example: 102400 of 102400
                    // gives 100, and without Content-Length it gives 0.
                    int RatePercentage = 0;
                    if (totalSize > 0)
                    {
                        RatePercentage = (int)((totalReceivedSize * 100) / totalSize);
                    }
                    if (dlgtDownLogFile(RatePercentage) == false)
                    {
                        // A cancel at this final report still sets bCanceled, although the whole
                        // file has already been written.
                        bCanceled = true;
                    }
                }
            }
            catch (WebException ex)
            {
                switch (ex.Status)
                {
                    // ProtocolError covers an HTTP error status from the device, such as a
                    // rejected login. It is reported as a connection error together with
                    // ConnectFailure. Timeout and all other statuses leave bConnectError false.
                    case WebExceptionStatus.ConnectFailure:
                    case WebExceptionStatus.ProtocolError:
                        bConnectError = true;
                        break;
                    case WebExceptionStatus.Timeout:
                        break;
                }
                // The message goes only to the trace output. The caller learns of the failure only
                // from the false return and bConnectError.
                Trace.WriteLine(ex.Message);
                return false;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                return false;
            }
            finally
            {
                // BinaryReader.Close also closes the response stream, so the later stream.Close is
                // a second close, which Stream allows.
                if (reader != null)
                {
                    reader.Close();
                    reader = null;
                }
                if (writer != null)
                {
                    writer.Close();
                    writer = null;
                }
                if (stream != null)
                {
                    stream.Close();
                    stream = null;
                }

                webClient.Dispose();
                webClient = null;
            }
            return true;
        }
        #endregion
    }
}
