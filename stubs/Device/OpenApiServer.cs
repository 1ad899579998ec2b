// Stands in for the device's OpenAPI (a plain stand-in, not the device's firmware), the part
// that the OpenAPI SDK replacement (stubs/OpenAPISDK) and the job-log library talk to:
//   http://<address>:<httpport>/OpenAPI/DeviceDescription/  the capability document (GET)
//   http://<address>:<openapiport>/OpenAPI/<request>         every AppReqExt* request (POST), the
//       OpenAPI user and password in a Basic Authorization header; replies AppResExt*, or a
//       Fault (HTTP 500) for wrong OpenAPI credentials, unknown requests and bad documents
//   http://<address>:<openapiport>/log/<name>                 the created job-log file (GET),
//       Digest authentication for the user LogAdmin with the admin password
// State it keeps: logged-in sessions, application registrations and their details, the job-log
// device setting, the job-log records and the log file, which goes from creating to created one
// progress step per Confirm and is removed (with the records it holds) by NotifyGetLogFile.
// Settings: --httpport (80), --openapiport (9090), --openapisslport (9091, only advertised),
// --adminpass (admin00), --openapiuser (openapi), --openapipass (openapi00), --hdd (1; 0 for no
// HDD), --joblogs (job-log records held, 5; 0 for none), --createstep (progress per Confirm, 50),
// --productname, --productid, --deviceid, --serialno, --mac, --logmajor (1), --logminor (0).
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml;

namespace Stubs.Device
{
	public static class OpenApiServer
	{
		private const string REALM = "device";
		private const string LOG_USER = "LogAdmin";
		private const string ADMIN_USER = "Admin";
		private const int STATE_CREATING = 1;
		private const int STATE_CREATED = 2;
		private const int STATE_FILENOTEXIST = 4;

		private class Registration
		{
			public int nNo;
			public string sName = "";
			public string sId = "";
			public string sNode = "";
			public string sAppType = "0";
			public string sMajor = "0";
			public string sMinor = "0";
			public string sSpecial = "";
			public string sNotifyAddress = "";
			public string sNotifyPort = "0";
			public string sSslEnable = "1";
			public string sTimeOut = "0";
			public string sNearFullEnable = "1";
		}

		private static readonly object s_Lock = new object();
		private static DeviceSettings s_Settings;
		private static readonly Dictionary<string, string> s_Sessions = new Dictionary<string, string>();
		private static readonly SortedDictionary<int, Registration> s_Apps = new SortedDictionary<int, Registration>();
		private static readonly List<string> s_JobLogs = new List<string>();
		private static string s_sJobLogEnable = "2";
		private static string s_sJobLogOperation = "1";
		private static string s_sJobLogTotal = "2";
		private static string s_sJobLogAccount = "2";
		private static string s_sJobLogAudit = "1";
		private static int s_nLogState = STATE_FILENOTEXIST;
		private static int s_nProgress;
		private static string s_sLogName;
		private static byte[] s_abyLogFile;
		private static int s_nLogRecords;
		private static readonly Dictionary<string, bool> s_Nonces = new Dictionary<string, bool>();

		public static void Start(DeviceSettings settings)
		{
			s_Settings = settings;
			int nRecords = settings.GetInt("joblogs", 5);
			DateTime dtStart = DateTime.Now;
			for (int i = 1; i <= nRecords; i++)
			{
				s_JobLogs.Add(string.Format("{0},{1:yyyy/MM/dd HH:mm:ss},user{2},{3},{4}",
					i, dtStart.AddMinutes(-10 * (nRecords - i)), (i % 3) + 1, (i % 2 == 0) ? "Print" : "Copy", i * 2));
			}

			HttpListener capability = new HttpListener();
			capability.Prefixes.Add("http://" + settings.Address + ":" + settings.GetInt("httpport", 80) + "/OpenAPI/DeviceDescription/");
			capability.Start();
			HttpListener openApi = new HttpListener();
			openApi.Prefixes.Add("http://" + settings.Address + ":" + settings.GetInt("openapiport", 9090) + "/");
			openApi.Start();
			Serve(capability, ServeCapability);
			Serve(openApi, ServeOpenApi);
		}

		private static void Serve(HttpListener listener, Action<HttpListenerContext> serve)
		{
			Thread thread = new Thread(() =>
			{
				while (true)
				{
					HttpListenerContext context = listener.GetContext();
					ThreadPool.QueueUserWorkItem(_ =>
					{
						try
						{
							serve(context);
						}
						catch (Exception ex)
						{
							Console.WriteLine("openapi: " + ex.Message);
						}
						finally
						{
							try { context.Response.Close(); } catch (Exception) { }
						}
					});
				}
			});
			thread.IsBackground = true;
			thread.Start();
		}

		private static string Tag(string sName, object objValue)
		{
			return "<" + sName + ">" + SecurityEscape(Convert.ToString(objValue)) + "</" + sName + ">";
		}

		private static string SecurityEscape(string sText)
		{
			return System.Security.SecurityElement.Escape(sText ?? "");
		}

		private static void Send(HttpListenerContext context, int nStatus, string sContentType, byte[] abyBody)
		{
			context.Response.StatusCode = nStatus;
			context.Response.ContentType = sContentType;
			context.Response.ContentLength64 = abyBody.Length;
			context.Response.OutputStream.Write(abyBody, 0, abyBody.Length);
		}

		private static void SendXml(HttpListenerContext context, int nStatus, string sBody)
		{
			Send(context, nStatus, "text/xml; charset=utf-8",
				Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?>" + sBody));
		}

		private static void ServeCapability(HttpListenerContext context)
		{
			DeviceSettings s = s_Settings;
			Console.WriteLine("openapi: GET " + context.Request.Url.AbsolutePath);
			SendXml(context, 200,
				"<DeviceCapability>" +
				"<OpenApiConfiguration>" + Tag("Type", "1") + Tag("Ssl", "false") + Tag("OpenApiSsl", "false") +
				Tag("NonSslPortNo", s.GetInt("openapiport", 9090)) + Tag("SslPortNo", s.GetInt("openapisslport", 9091)) +
				"</OpenApiConfiguration>" +
				"<Configuration><SupportVersionList><SupportVersion><OpenApiVersion>" +
				"<ProtocolVersion>" + Tag("Major", 101) + Tag("Minor", 0) + "</ProtocolVersion>" +
				"<ImplementVersion>" + Tag("Core", "1.0") + Tag("DeviceCustomize", "0") + "</ImplementVersion>" +
				"</OpenApiVersion></SupportVersion></SupportVersionList></Configuration>" +
				"<External><FunctionInfoList>" +
				"<FunctionInfo>" + Tag("Type", 6) + "<FunctionVersion>" + Tag("Major", 2) + Tag("Minor", 0) + "</FunctionVersion></FunctionInfo>" +
				"<FunctionInfo>" + Tag("Type", 4) + "<FunctionVersion>" + Tag("Major", 1) + Tag("Minor", 0) + "</FunctionVersion></FunctionInfo>" +
				"</FunctionInfoList></External>" +
				"</DeviceCapability>");
		}

		private static void ServeOpenApi(HttpListenerContext context)
		{
			string sPath = context.Request.Url.AbsolutePath;
			if (context.Request.HttpMethod == "GET" && sPath.StartsWith("/log/"))
			{
				ServeLogFile(context, Uri.UnescapeDataString(sPath.Substring(5)));
				return;
			}
			if (context.Request.HttpMethod != "POST" || !sPath.StartsWith("/OpenAPI/"))
			{
				Send(context, 404, "text/plain", Encoding.UTF8.GetBytes("not found"));
				return;
			}

			XmlDocument xmlReq = new XmlDocument();
			xmlReq.XmlResolver = null;
			try
			{
				xmlReq.Load(context.Request.InputStream);
			}
			catch (XmlException)
			{
				SendFault(context, "GeneralParserError");
				return;
			}
			string sName = xmlReq.DocumentElement.LocalName;
			if (!CheckOpenApiUser(context.Request.Headers["Authorization"]))
			{
				Console.WriteLine("openapi: " + sName + " -> Fault OpenApiPasswordMismatch");
				SendFault(context, "OpenApiPasswordMismatch");
				return;
			}
			if (!sName.StartsWith("AppReqExt"))
			{
				SendFault(context, "GeneralUnknownRequest");
				return;
			}
			string sReply = "AppResExt" + sName.Substring("AppReqExt".Length);
			string sBody;
			lock (s_Lock)
			{
				sBody = Answer(sName, xmlReq.DocumentElement);
			}
			if (sBody == null)
			{
				Console.WriteLine("openapi: " + sName + " -> Fault");
				SendFault(context, s_sFault);
				return;
			}
			Console.WriteLine("openapi: " + sName + " -> " + sReply + (sBody.StartsWith(OK) ? "" : " (error)"));
			SendXml(context, 200, "<" + sReply + ">" + sBody + "</" + sReply + ">");
		}

		private const string OK = "<Result><ResultInfo>1</ResultInfo></Result>";
		[ThreadStatic]
		private static string s_sFault;

		private static string Error(int nCode, string sDescription)
		{
			return "<Result><ResultInfo>2</ResultInfo><ErrorInfo>" + Tag("Code", nCode) + Tag("Description", sDescription) +
				"</ErrorInfo></Result>";
		}

		private static string Fault(string sDetails)
		{
			s_sFault = sDetails;
			return null;
		}

		private static void SendFault(HttpListenerContext context, string sDetails)
		{
			SendXml(context, 500, "<Fault>" + Tag("faultcode", "Client") + Tag("faultstring", sDetails) +
				"<detail><Result>" + Tag("ResultInfo", "Nack") + Tag("ErrorDetails", sDetails) + "</Result></detail></Fault>");
		}

		/// <summary>The text of the element at the '/'-separated path of local names, or null.</summary>
		private static string Text(XmlElement xmlElem, string sPath)
		{
			XmlElement xmlFound = Element(xmlElem, sPath);
			return (xmlFound == null) ? null : xmlFound.InnerText;
		}

		private static XmlElement Element(XmlElement xmlElem, string sPath)
		{
			foreach (string sStep in sPath.Split('/'))
			{
				XmlElement xmlNext = null;
				foreach (XmlNode node in xmlElem.ChildNodes)
				{
					if (node is XmlElement && node.LocalName == sStep)
					{
						xmlNext = (XmlElement)node;
						break;
					}
				}
				if (xmlNext == null)
				{
					return null;
				}
				xmlElem = xmlNext;
			}
			return xmlElem;
		}

		private static bool CheckOpenApiUser(string sAuthorization)
		{
			if (sAuthorization == null || !sAuthorization.StartsWith("Basic "))
			{
				return false;
			}
			string sPair;
			try
			{
				sPair = Encoding.UTF8.GetString(Convert.FromBase64String(sAuthorization.Substring(6).Trim()));
			}
			catch (FormatException)
			{
				return false;
			}
			return sPair == s_Settings.Get("openapiuser", "openapi") + ":" + s_Settings.Get("openapipass", "openapi00");
		}

		/// <summary>The user logged in with the request's AuthKey, or null.</summary>
		private static string Session(XmlElement xmlReq)
		{
			string sKey = Text(xmlReq, "OperatorInfo/AuthKey");
			string sUser;
			return (sKey != null && s_Sessions.TryGetValue(sKey, out sUser)) ? sUser : null;
		}

		private static Registration App(XmlElement xmlReq)
		{
			int nNo;
			Registration app;
			if (!int.TryParse(Text(xmlReq, "ApplicationRegistration/No"), out nNo) || !s_Apps.TryGetValue(nNo, out app))
			{
				return null;
			}
			string sId = Text(xmlReq, "ApplicationRegistration/ID");
			return (sId == null || sId == app.sId) ? app : null;
		}

		private static string AppRegistration(Registration app)
		{
			return "<ApplicationRegistration>" + Tag("Name", app.sName) + Tag("ID", app.sId) + Tag("Node", app.sNode) + Tag("No", app.nNo) +
				"<FunctionVersion>" + Tag("ApplicationType", app.sAppType) + Tag("Major", app.sMajor) + Tag("Minor", app.sMinor) +
				Tag("Special", app.sSpecial) + "</FunctionVersion></ApplicationRegistration>";
		}

		/// <summary>The reply's content for one request, or null after Fault() for a Fault.</summary>
		private static string Answer(string sName, XmlElement xmlReq)
		{
			DeviceSettings s = s_Settings;
			bool bHdd = s.GetInt("hdd", 1) != 0;
			switch (sName)
			{
				case "AppReqExtGetDeviceInfo":
					return OK +
						"<DeviceInformation>" + Tag("ProductName", s.Get("productname", "Office MFP 4050")) +
						Tag("ProductID", s.Get("productid", "MFP4050")) + Tag("DeviceID", s.Get("deviceid", "DEV-0001")) +
						Tag("SerialNo", s.Get("serialno", "SN0000001")) + "</DeviceInformation>" +
						"<OpenAPIInformation><ProtocolVersion>" + Tag("Major", 101) + Tag("Minor", 0) + "</ProtocolVersion></OpenAPIInformation>" +
						"<NetworkInformation>" + Tag("MacAddress", s.Get("mac", "00:17:C8:00:00:01")) + "</NetworkInformation>" +
						"<HDD>" + Tag("Installed", bHdd ? 2 : 1) + "</HDD>" +
						"<JobLogInformation><LogVersion>" + Tag("Major", s.GetInt("logmajor", 1)) + Tag("Minor", s.GetInt("logminor", 0)) +
						"</LogVersion></JobLogInformation>";

				case "AppReqExtLogin":
				{
					string sUser = Text(xmlReq, "OperatorInfo/UserName");
					string sPassword = Text(xmlReq, "OperatorInfo/UserPassword");
					if ((sUser != ADMIN_USER && sUser != LOG_USER) || sPassword != s.Get("adminpass", "admin00"))
					{
						return Error(14, "Login failed");
					}
					string sKey = Guid.NewGuid().ToString("N");
					s_Sessions[sKey] = sUser;
					return OK + "<OperatorInfo>" + Tag("AuthKey", sKey) + "</OperatorInfo>";
				}

				case "AppReqExtLogout":
				{
					if (Session(xmlReq) == null)
					{
						return Fault("OpenApiNotPermittedRequest");
					}
					s_Sessions.Remove(Text(xmlReq, "OperatorInfo/AuthKey"));
					return OK;
				}

				case "AppReqExtGetApplicationList":
				{
					StringBuilder sb = new StringBuilder();
					foreach (Registration app in s_Apps.Values)
					{
						sb.Append(AppRegistration(app));
					}
					return OK + "<ApplicationRegistrationList>" + Tag("ArraySize", s_Apps.Count) + sb + "</ApplicationRegistrationList>";
				}

				case "AppReqExtGetApplicationDetails":
				{
					Registration app = App(xmlReq);
					if (app == null)
					{
						return Error(2, "Application not registered");
					}
					return OK + AppRegistration(app) +
						"<DetailSetting><JobLog><OpenAPIProtocolSetting><PrimarySetting>" + Tag("Address", app.sNotifyAddress) +
						Tag("PortNo", app.sNotifyPort) + "<SslSetting>" + Tag("Enable", app.sSslEnable) + "</SslSetting>" +
						Tag("TimeOut", app.sTimeOut) + "</PrimarySetting></OpenAPIProtocolSetting>" +
						"<NearFullSetting>" + Tag("Enable", app.sNearFullEnable) + "</NearFullSetting></JobLog></DetailSetting>";
				}

				case "AppReqExtSetApplication":
				{
					if (Session(xmlReq) != ADMIN_USER)
					{
						return Fault("OpenApiNotPermittedRequest");
					}
					string sType = Text(xmlReq, "RegistrationType/Type");
					int nNo = 1;
					if (sType == "1")
					{
						while (s_Apps.ContainsKey(nNo))
						{
							nNo++;
						}
					}
					else if (!int.TryParse(Text(xmlReq, "ApplicationRegistration/No"), out nNo) || nNo <= 0)
					{
						return Fault("GeneralIllegalValue");
					}
					else if (sType == "3" && s_Apps.ContainsKey(nNo))
					{
						return Error(2, "Application number in use");
					}
					XmlElement xmlFunc = Element(xmlReq, "ApplicationRegistration/FunctionVersion");
					if (xmlFunc == null || Text(xmlReq, "ApplicationRegistration/Name") == null)
					{
						return Fault("GeneralTagMissing");
					}
					Registration newApp = new Registration();
					newApp.nNo = nNo;
					newApp.sName = Text(xmlReq, "ApplicationRegistration/Name");
					newApp.sId = Text(xmlReq, "ApplicationRegistration/ID") ?? "";
					newApp.sNode = Text(xmlReq, "ApplicationRegistration/Node") ?? "";
					newApp.sAppType = Text(xmlFunc, "ApplicationType") ?? "0";
					newApp.sMajor = Text(xmlFunc, "Major") ?? "0";
					newApp.sMinor = Text(xmlFunc, "Minor") ?? "0";
					newApp.sSpecial = Text(xmlFunc, "Special") ?? "";
					s_Apps[nNo] = newApp;
					return OK + "<ApplicationRegistration>" + Tag("No", nNo) + "</ApplicationRegistration>";
				}

				case "AppReqExtSetApplicationDetails":
				{
					if (Session(xmlReq) != ADMIN_USER)
					{
						return Fault("OpenApiNotPermittedRequest");
					}
					Registration app = App(xmlReq);
					if (app == null)
					{
						return Error(2, "Application not registered");
					}
					XmlElement xmlPrimary = Element(xmlReq, "DetailSetting/JobLog/OpenAPIProtocolSetting/PrimarySetting");
					string sNearFull = Text(xmlReq, "DetailSetting/JobLog/NearFullSetting/Enable");
					if (xmlPrimary == null || sNearFull == null)
					{
						return Fault("GeneralTagMissing");
					}
					app.sNotifyAddress = Text(xmlPrimary, "Address") ?? "";
					app.sNotifyPort = Text(xmlPrimary, "PortNo") ?? "0";
					app.sSslEnable = Text(xmlPrimary, "SslSetting/Enable") ?? "1";
					app.sTimeOut = Text(xmlPrimary, "TimeOut") ?? "0";
					app.sNearFullEnable = sNearFull;
					return OK;
				}

				case "AppReqExtDeleteApplication":
				{
					if (Session(xmlReq) != ADMIN_USER)
					{
						return Fault("OpenApiNotPermittedRequest");
					}
					Registration app = App(xmlReq);
					if (app == null)
					{
						return Error(2, "Application not registered");
					}
					s_Apps.Remove(app.nNo);
					return OK + "<ApplicationRegistration>" + Tag("No", app.nNo) + "</ApplicationRegistration>";
				}

				case "AppReqExtGetDeviceSetting":
				case "AppReqExtSetDeviceSetting":
				{
					if (Session(xmlReq) != ADMIN_USER)
					{
						return Fault("OpenApiNotPermittedRequest");
					}
					if (Text(xmlReq, "SettingType") != "5")
					{
						return Fault("GeneralIllegalValue");
					}
					if (sName == "AppReqExtSetDeviceSetting")
					{
						XmlElement xmlJobLog = Element(xmlReq, "JobLog");
						if (xmlJobLog == null || Text(xmlJobLog, "Enable") == null || Text(xmlJobLog, "FullSetting/Operation") == null ||
							Text(xmlJobLog, "JobLogFunction/ObtainInfo/Total") == null || Text(xmlJobLog, "JobLogFunction/ObtainInfo/Account") == null ||
							Text(xmlJobLog, "JobLogFunction/ObtainInfo/Audit") == null)
						{
							return Fault("GeneralTagMissing");
						}
						s_sJobLogEnable = Text(xmlJobLog, "Enable");
						s_sJobLogOperation = Text(xmlJobLog, "FullSetting/Operation");
						s_sJobLogTotal = Text(xmlJobLog, "JobLogFunction/ObtainInfo/Total");
						s_sJobLogAccount = Text(xmlJobLog, "JobLogFunction/ObtainInfo/Account");
						s_sJobLogAudit = Text(xmlJobLog, "JobLogFunction/ObtainInfo/Audit");
					}
					return OK + Tag("SettingType", 5) +
						"<JobLog>" + Tag("Enable", s_sJobLogEnable) + "<FullSetting>" + Tag("Operation", s_sJobLogOperation) + "</FullSetting>" +
						"<JobLogFunction><ObtainInfo>" + Tag("Total", s_sJobLogTotal) + Tag("Account", s_sJobLogAccount) +
						Tag("Audit", s_sJobLogAudit) + "</ObtainInfo></JobLogFunction></JobLog>";
				}

				case "AppReqExtCreateLogFile":
				{
					if (Session(xmlReq) == null)
					{
						return Fault("OpenApiNotPermittedRequest");
					}
					if (App(xmlReq) == null)
					{
						return Error(2, "Application not registered");
					}
					if (!bHdd)
					{
						return Error(21, "There is no HDD");
					}
					if (s_JobLogs.Count == 0)
					{
						return Error(21, "JobLog not Found");
					}
					if (s_nLogState == STATE_CREATING)
					{
						return Error(9, "Log file is being created");
					}
					s_nLogState = STATE_CREATING;
					s_nProgress = 0;
					s_sLogName = "joblog_" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".csv";
					s_nLogRecords = s_JobLogs.Count;
					s_abyLogFile = Encoding.UTF8.GetBytes("No,Date,User,Job,Pages\r\n" + string.Join("\r\n", s_JobLogs.ToArray()) + "\r\n");
					return OK;
				}

				case "AppReqExtConfirm":
				{
					Registration app = App(xmlReq);
					if (app == null)
					{
						return Error(2, "Application not registered");
					}
					if (Text(xmlReq, "Item") != "2")
					{
						return Fault("GeneralIllegalValue");
					}
					if (s_nLogState == STATE_CREATING)
					{
						s_nProgress = Math.Min(100, s_nProgress + s.GetInt("createstep", 50));
						if (s_nProgress >= 100)
						{
							s_nLogState = STATE_CREATED;
						}
					}
					string sStatus = "<JobLogStatus>" + Tag("State", s_nLogState) +
						((s_nLogState == STATE_FILENOTEXIST) ? "" : Tag("ProgressRate", s_nProgress)) + "</JobLogStatus>";
					if (s_nLogState != STATE_CREATED)
					{
						return OK + sStatus;
					}
					return OK + sStatus + "<LogFileInfo><FilePath><V4Path>" +
						Tag("V4Address", "http://" + s.Address + ":" + s.GetInt("openapiport", 9090) + "/log/" + Uri.EscapeDataString(s_sLogName)) +
						"</V4Path></FilePath>" + Tag("OverWrite", 1) + Tag("FileState", 1) + "</LogFileInfo>";
				}

				case "AppReqExtNotifyGetLogFile":
				{
					if (Session(xmlReq) == null)
					{
						return Fault("OpenApiNotPermittedRequest");
					}
					if (App(xmlReq) == null)
					{
						return Error(2, "Application not registered");
					}
					if (s_nLogState != STATE_CREATED)
					{
						return Error(9, "No log file created");
					}
					// The records handed over in the file leave the device.
					s_JobLogs.RemoveRange(0, Math.Min(s_nLogRecords, s_JobLogs.Count));
					s_nLogState = STATE_FILENOTEXIST;
					s_sLogName = null;
					s_abyLogFile = null;
					return OK;
				}

				default:
					return Fault("GeneralUnknownRequest");
			}
		}

		private static string Md5(string sText)
		{
			using (MD5 md5 = MD5.Create())
			{
				byte[] abyHash = md5.ComputeHash(Encoding.UTF8.GetBytes(sText));
				StringBuilder sb = new StringBuilder();
				foreach (byte by in abyHash)
				{
					sb.Append(by.ToString("x2"));
				}
				return sb.ToString();
			}
		}

		/// <summary>The name="value" pairs of a Digest Authorization header.</summary>
		private static Dictionary<string, string> DigestFields(string sHeader)
		{
			Dictionary<string, string> fields = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			int i = "Digest ".Length;
			while (i < sHeader.Length)
			{
				int nEq = sHeader.IndexOf('=', i);
				if (nEq < 0)
				{
					break;
				}
				string sKey = sHeader.Substring(i, nEq - i).Trim(' ', ',');
				string sValue;
				i = nEq + 1;
				if (i < sHeader.Length && sHeader[i] == '"')
				{
					int nEnd = sHeader.IndexOf('"', i + 1);
					if (nEnd < 0)
					{
						break;
					}
					sValue = sHeader.Substring(i + 1, nEnd - i - 1);
					i = nEnd + 1;
				}
				else
				{
					int nEnd = sHeader.IndexOf(',', i);
					if (nEnd < 0)
					{
						nEnd = sHeader.Length;
					}
					sValue = sHeader.Substring(i, nEnd - i).Trim();
					i = nEnd;
				}
				fields[sKey] = sValue;
				i++;
			}
			return fields;
		}

		private static bool CheckDigest(string sHeader, string sMethod)
		{
			if (sHeader == null || !sHeader.StartsWith("Digest "))
			{
				return false;
			}
			Dictionary<string, string> f = DigestFields(sHeader);
			string sUser, sNonce, sUri, sResponse;
			if (!f.TryGetValue("username", out sUser) || !f.TryGetValue("nonce", out sNonce) ||
				!f.TryGetValue("uri", out sUri) || !f.TryGetValue("response", out sResponse))
			{
				return false;
			}
			lock (s_Lock)
			{
				if (!s_Nonces.ContainsKey(sNonce))
				{
					return false;
				}
			}
			string sHa1 = Md5(sUser + ":" + REALM + ":" + s_Settings.Get("adminpass", "admin00"));
			string sHa2 = Md5(sMethod + ":" + sUri);
			string sQop, sNc, sCnonce;
			string sExpected;
			if (f.TryGetValue("qop", out sQop) && f.TryGetValue("nc", out sNc) && f.TryGetValue("cnonce", out sCnonce))
			{
				sExpected = Md5(sHa1 + ":" + sNonce + ":" + sNc + ":" + sCnonce + ":" + sQop + ":" + sHa2);
			}
			else
			{
				sExpected = Md5(sHa1 + ":" + sNonce + ":" + sHa2);
			}
			return sUser == LOG_USER && string.Equals(sExpected, sResponse, StringComparison.OrdinalIgnoreCase);
		}

		private static void ServeLogFile(HttpListenerContext context, string sName)
		{
			if (!CheckDigest(context.Request.Headers["Authorization"], context.Request.HttpMethod))
			{
				string sNonce = Guid.NewGuid().ToString("N");
				lock (s_Lock)
				{
					s_Nonces[sNonce] = true;
				}
				Console.WriteLine("openapi: GET /log/" + sName + " -> 401 (Digest challenge)");
				context.Response.AddHeader("WWW-Authenticate",
					"Digest realm=\"" + REALM + "\", qop=\"auth\", nonce=\"" + sNonce + "\", algorithm=MD5");
				Send(context, 401, "text/plain", Encoding.UTF8.GetBytes("unauthorized"));
				return;
			}
			byte[] abyFile;
			lock (s_Lock)
			{
				abyFile = (s_nLogState == STATE_CREATED && sName == s_sLogName) ? s_abyLogFile : null;
			}
			if (abyFile == null)
			{
				Console.WriteLine("openapi: GET /log/" + sName + " -> 404");
				Send(context, 404, "text/plain", Encoding.UTF8.GetBytes("not found"));
				return;
			}
			Console.WriteLine("openapi: GET /log/" + sName + " -> 200, " + abyFile.Length + " bytes");
			Send(context, 200, "text/csv", abyFile);
		}
	}
}
