/*
 * Drives an OpenAPICom wrapper to register, inspect and remove a job-management application on a
 * device, to read and write the device's log settings, and to have the device build a log file and
 * then download it. Each public operation first copies the caller's OpenAPI credentials into the
 * shared wrapper. Most then list registered applications through GetJobAppList to find this app's
 * number, and wrap privileged requests between an admin login and a logout. Initialize reads the
 * wrapper's address and timeout, which SetMfpInfo sets, so SetMfpInfo comes first. Initialize
 * then, through AdjustUseVersion, narrows the versions the wrapper sends to ones that both the
 * device and the lists from InitSupportVersionList accept. ErrorCodeToLogManageCode reads the
 * error fields left by the wrapper's last call, so it is called right after each failing request.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Net;
using System.ComponentModel;
using System.IO;
using System.Net.Sockets;
using System.Net.NetworkInformation;
using System.Diagnostics;
using System.Security.Cryptography.X509Certificates;
using DRADEVIO.OpenAPISDK.BaseLayer.DataModels;

namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
	/// <summary>
	/// 操作ログ管理クラスです
	/// </summary>
	public class JobLogManager
	{
		#region メンバー
		/// <summary>
		/// OpenAPIラップ用クラスです。
		/// </summary>
		private OpenAPICom m_objOpenAPICom = null;

		/// <summary>
		/// サポート可能なExVersion情報です。
		/// </summary>
		private List<ExVersion> m_lstSupportExVersions;

		/// <summary>
		/// サポート可能なFunctionVersion情報です。
		/// </summary>
		private List<FunctionVersion> m_lstSupportFuncVersions;

		/// <summary>
		/// アプリケーション登録情報です。
		/// </summary>
		private int		m_nRegType = (int)OpenAPICode.REGTYPE_AUTO;
		/// <summary>
		/// Name, id and node sent when this app registers itself. GetJobAppList treats a listed
		/// entry as this app's own only when the listed name equals m_strAppName and the fetched
		/// details report m_strAppNode.
		/// </summary>
		private string	m_strAppName = APPNAME;
		private string	m_strAppId = APPID;
		private string	m_strAppNode = APPNODE;
		/// <summary>
		/// Set from GetHostAddress in the constructor, so it holds an empty string when the host
		/// lookup fails. SetApplication passes it, with the port, SSL, timeout and enable values
		/// below, into the registered details. None of the methods here change these notify values
		/// after construction.
		/// </summary>
		private string	m_strNotifyAddress;
		private int		m_nNotifyPortNo = 60000;
		private int		m_nNotifyTimeOut = 120;
		private bool	m_bNotifyUseSsl = false;
		private bool	m_bEnableNotify = false;

		/// <summary>
		/// ラップクラスからのオブジェクト
		/// </summary>
		private AutoResetEvent m_evAppRequest = new AutoResetEvent(false);
		
		/// <summary>
		/// OpenAPIのExVersionの使用値設定用そのほかの定義
		/// </summary>
		const int	EXVERSION_MAJOR		= 101;		// サポートMajorVersion
		/// <summary>
		/// Besides being the default, this major/minor pair is the only entry in the supported
		/// ExVersion list, and AdjustUseVersion skips any device ExVersion whose Major is below
		/// EXVERSION_MAJOR.
		/// </summary>
		const int	EXVERSION_MINOR		= 0;		// サポートMinorVersion

		/// <summary>
		/// OpenAPIのExVersionの使用値
		/// </summary>
		private ExVersion m_ExVersion = new ExVersion(EXVERSION_MAJOR, EXVERSION_MINOR, new ImplementVersion());

		/// <summary>
		/// OpenAPIのアカウント名定義
		/// </summary>
		const string	UserName_Admin		= "Admin";		// 管理者アカウント名
		/// <summary>
		/// Admin logs in for registration, deletion and device settings. LogAdmin logs in for log
		/// creation and for the got-log notice, and it is also the account passed to
		/// DownloadLogFile.
		/// </summary>
		const string	UserName_LogAdmin	= "LogAdmin";		// ログ管理者アカウント名

		/// <summary>
		/// 機能バージョン定義
		/// </summary>
		const int	DEF_FUNCVER_SETUP_MAJOR		= 2;
		/// <summary>
		/// AdjustUseVersion restores these defaults before each negotiation, and
		/// InitSupportVersionList uses them for the first supported entry of each application type.
		/// </summary>
		const int	DEF_FUNCVER_SETUP_MINOR		= 0;
		const int	DEF_FUNCVER_JOBMNG_MAJOR	= 1;
		const int	DEF_FUNCVER_JOBMNG_MINOR	= 0;

		/// <summary>
		/// OpenAPIのバージョンの使用値
		/// </summary>
		private FunctionVersion m_FuncVersion_Setup = new FunctionVersion((int)ApplicationTypeEnum.SETUP, DEF_FUNCVER_SETUP_MAJOR, DEF_FUNCVER_SETUP_MINOR, null);
		/// <summary>
		/// Both objects are handed to the wrapper in the constructor. AdjustUseVersion overwrites
		/// their Major, Minor and Special fields instead of assigning new objects.
		/// </summary>
		private FunctionVersion m_FuncVersion_JobMng = new FunctionVersion((int)ApplicationTypeEnum.JOBMANAGE, DEF_FUNCVER_JOBMNG_MAJOR, DEF_FUNCVER_JOBMNG_MINOR, null);

		// ソリューションキー
		private const string	SOLUTION_KEY = "YOUR_SOLUTION_KEY";

		// アプリケーション情報
		private const string	APPNAME = "LMU.JobMngApp";
		/// <summary>
		/// APPID is also the id passed to the detail lookup, log-file creation and got-log notice
		/// requests.
		/// </summary>
		private const string	APPID = "LMU.JobMngApp.ID";
		private const string	APPNODE = "LMU.JobMngApp.MFP";
		#endregion

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		public JobLogManager()
		{
			//IPアドレスの取得(IPv6を試行)
			m_strNotifyAddress = GetHostAddress();

			// OpenAPIのファンクションバージョンの設定値を標準構成にしておく。
			m_objOpenAPICom = new OpenAPICom();

			// The event and versions are set on the wrapper before the support lists exist. Those
			// lists are read only by AdjustUseVersion, so the negotiated versions apply only after
			// Initialize runs.
			m_objOpenAPICom.SetEvent(m_evAppRequest);
			m_objOpenAPICom.ExVersion = m_ExVersion;
			m_objOpenAPICom.SetupFuncVersion = m_FuncVersion_Setup;
			m_objOpenAPICom.JobMngFuncVersion = m_FuncVersion_JobMng;
			m_objOpenAPICom.SolutionKey = SOLUTION_KEY;

			//サポートバージョンリストの初期化
			InitSupportVersionList();
		}

		/// <summary>
		/// ホストアドレスを取得する。通知用ポートを開く際に利用する
		/// </summary>
		/// <returns>取得したホストアドレス。取得できなかったときは空文字を返す</returns>
		private static string GetHostAddress()
		{
			// Stays null only if the DNS lookup throws or returns no addresses. In that case the
			// method returns an empty string.
			IPAddress localaddr = null;
			//IPアドレスの取得(IPv6を試行)
			try
			{
				// Any exception from resolving the local host name is swallowed by the empty catch
				// below.
				IPHostEntry host = Dns.GetHostEntry(Dns.GetHostName());
				for (int count = 0; count < host.AddressList.Length; count++)
				{
					localaddr = host.AddressList[count];
					// Stops at the first address that is not IPv6 link-local, multicast or
					// site-local. These properties are false for IPv4 addresses, so an IPv4 entry
					// also stops the loop. If no entry passes the test, the loop still ends
					// holding the last address in the list, and that address is returned.
					if (!localaddr.IsIPv6LinkLocal && !localaddr.IsIPv6Multicast && !localaddr.IsIPv6SiteLocal)
					{
						break;
					}
				}
			}
			catch (Exception)
			{ }

			if (localaddr == null)
			{ return ""; }

			return localaddr.ToString();
		}

		/// <summary>
		/// アプリケーション登録数やアプリケーション名を開いて、ジョブログマネージャのアプリケーションかをチェックする
		/// </summary>
		/// <param name="lstJobAppList">ユーザーアプリのリスト</param>
		/// <param name="nOwnerAppNo">自分の登録してるアプリケーションなら番号、存在しなければ0(XmlIdはAPPNODEを上書きしても取得できないと判断)</param>
		/// <returns></returns>
		private LogManageErrorCode GetJobAppList(ref List<AppList> lstJobAppList, ref int nOwnerAppNo)
		{
			LogManageErrorCode rtn = LogManageErrorCode.Success;
			List<AppList> objAllAppList = new List<AppList>();
			AppDetails appDetail = default(AppDetails);
			int nCount;

			// A null list throws, whereas a non-empty list is cleared first. The owner number is
			// reset to 0 so that "not found" is reported as 0.
			if (lstJobAppList == null)
			{
				throw new ArgumentNullException();
			}
			lstJobAppList.Clear();
			nOwnerAppNo = 0;

			//アプリ一覧取得
			if (m_objOpenAPICom.AppReqExtGetApplicationList(objAllAppList) == false)
			{
				// When the list itself cannot be fetched, the output list stays empty and the
				// mapped error is returned.
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
				return rtn;
			}

			//ジョブ管理系のアプリアプリケーション数を数えて、自分のアプリかをチェックする
			for (nCount = 0; nCount < objAllAppList.Count; nCount++)
			{
				// Only entries of the JOBMANAGE type are kept. Each kept entry goes into the
				// output whether or not it belongs to this app, so callers can see that another
				// app holds the slot.
				if (objAllAppList[nCount].objFuncVersion.ApplicationType != (int)ApplicationTypeEnum.JOBMANAGE)
					continue;

				lstJobAppList.Add(objAllAppList[nCount]);

				// A matching name alone is not enough. The details are fetched so that the
				// registered node can also be compared.
				if (objAllAppList[nCount].strAppName != m_strAppName)
					continue;

				// One detail request is sent for each job-management entry whose name matches. If
				// several entries match, the last one whose node matches sets nOwnerAppNo.
				if (m_objOpenAPICom.AppReqExtGetApplicationDetails(m_strAppId, objAllAppList[nCount].nAppNo, ref appDetail))
				{
					if (appDetail.objAppRegInfo.strAppNode == m_strAppNode)
					{
						//自分のアプリケーション
						nOwnerAppNo = objAllAppList[nCount].nAppNo;
					}
				}
				else
				{
					// If a detail request fails with RequestTimingError, the scan stops and that
					// error is returned with the list collected so far. Any other failure is
					// treated as "not ours", and the scan continues with Success.
					rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
					if (rtn == LogManageErrorCode.RequestTimingError)
					{
						break;
					}
					else
					{
						rtn = LogManageErrorCode.Success;
					}
				}
			}
			return rtn;
		}

		/// <summary>
		/// ジョブログマネージャのアプリケーションが登録されているかを確認する
		/// </summary>
		/// <param name="bExist">[OUT]ジョブログマネージャのアプリケーションが登録されているか</param>
		/// <param name="bOwner">[OUT]ジョブログマネージャのアプリケーションをこのアプリが登録しているか</param>
		/// <param name="nAppNo">[OUT]このアプリの登録番号（存在しないなら0）</param>
		/// <returns>エラー値</returns>
		private LogManageErrorCode SearchJobApp(ref bool bExist, ref bool bOwner, ref int nAppNo)
		{
			List<AppList>	lstJobAppList = new List<AppList>();

			bExist = false;
			bOwner = false;
			nAppNo = 0;

			//アプリケーション登録情報の取得
			LogManageErrorCode rtn = GetJobAppList(ref lstJobAppList, ref nAppNo);
			// bExist requires both Success and at least one job-management entry, and bOwner
			// further requires a nonzero owner number. On an error, both flags stay false and the
			// error is returned.
			if (rtn == LogManageErrorCode.Success && lstJobAppList.Count > 0)
			{
				bExist = true;
				if (nAppNo > 0)
				{
					bOwner = true;
				}
			}
			return rtn;
		}

		/// <summary>
		/// アプリケーション登録情報の削除（ジョブログマネージャ以外のアプリケーションは非対応）
		/// </summary>
		/// <param name="strAuthKey">認証キー</param>
		/// <param name="lstJobAppList">ジョブログマネージャ情報リスト</param>
		/// <returns>エラー値</returns>
		private LogManageErrorCode DeleteApplications(string strAuthKey, ref List<AppList> lstJobAppList)
		{
			LogManageErrorCode rtn = LogManageErrorCode.Success;

			//リストの個別削除を行う場合、削除可能なのは自分のアプリのみ
			foreach (AppList appInfoElem in lstJobAppList)
			{
				// Entries of other types are skipped. A failed delete does not stop the loop, so
				// the return value is the error from the last failed delete, or Success.
				if (appInfoElem.objFuncVersion.ApplicationType == (int)ApplicationTypeEnum.JOBMANAGE)
				{
					if (m_objOpenAPICom.AppReqExtDeleteApplication(strAuthKey, appInfoElem.nAppNo) == false)
					{
						rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
					}
				}
			}
			return rtn;
		}

		/// <summary>
		/// OpenAPIのユーティリティクラスにて保持するエラーコードをプラグイン用のエラーコードに変換します。
		/// </summary>
		/// <param name="objOpenAPICom">OpenAPIラップのクラス</param>
		/// <returns>プラグイン用のエラーコード</returns>
		private LogManageErrorCode ErrorCodeToLogManageCode(ref OpenAPICom objOpenAPICom)
		{
			LogManageErrorCode rtn = LogManageErrorCode.Success;

			// The transport-level code is checked first. Only when it is NoError is the device's
			// result code consulted. For example, NoError with result 21 and the description
			// "There is no HDD" maps to HddNotInstalled.
			switch (objOpenAPICom.ErrorCode)
			{
				case OpenAPIErrorCode.NoError:
					//OpenAPIからの返答
					switch (objOpenAPICom.ResultErrorCode)
					{
						case 0:
							rtn = LogManageErrorCode.Success;
							break;
						case 9:
							//リクエストタイミングエラー
							rtn = LogManageErrorCode.RequestTimingError;
							break;
						case 21:
							// The description is compared with an exact, case-sensitive string
							// switch. Result 21 with any other text maps to RequestTimingError.
							switch (objOpenAPICom.ResultErrorDesc)
							{
								case "JobLog not Found":								// ログレコードが見つからない
									rtn = LogManageErrorCode.NoLogRecord;
									break;
								case "Application registration Error(SolutionKey)":	// ソリューションキーエラー
									rtn = LogManageErrorCode.SolutionKeyError;
									break;
								case "There is no HDD":								// HDDなし
									rtn = LogManageErrorCode.HddNotInstalled;
									break;
								default:
									rtn = LogManageErrorCode.RequestTimingError;
									break;
							}
							break;
						case 14:
							rtn = LogManageErrorCode.AdminAuthFailure;
							break;
						// Any result code other than 0, 9, 14 and 21 becomes RequestFailure.
						default:
							rtn = LogManageErrorCode.RequestFailure;
							break;
					}
					break;
				case OpenAPIErrorCode.TimeOut:
					rtn = LogManageErrorCode.TimeOut;
					break;
				case OpenAPIErrorCode.ConnectFailure:
					rtn = LogManageErrorCode.ConnectFailure;
					break;
				case OpenAPIErrorCode.GeneralUnknownRequest:
				case OpenAPIErrorCode.GeneralNotSupportedRequest:
					rtn = LogManageErrorCode.RequestFailure;
					break;
				case OpenAPIErrorCode.OpenApiPasswordMismatch:
					rtn = LogManageErrorCode.OpenAPIAuthFailure;
					break;
				case OpenAPIErrorCode.GeneralIllegalValue:
					rtn = LogManageErrorCode.IllegalParam;
					break;
				case OpenAPIErrorCode.InvalidXmlFormat:
					rtn = LogManageErrorCode.InvalidXmlFormat;
					break;
				// Any wrapper error code not listed above becomes CommunicationFailure.
				default:
					rtn = LogManageErrorCode.CommunicationFailure;
					break;
			}
			return rtn;
		}

		/// <summary>
		/// 機能バージョンをアプリケーションのジョブ管理用と設定用ごとに分ける
		/// </summary>
		/// <param name="lstFuncVersions">機能バージョンのリスト</param>
		/// <param name="lstSetupFuncVersions">リストの機能バージョンで設定機能のもの</param>
		/// <param name="lstJobManageFuncVersions">リストの機能バージョンでジョブ管理のもの</param>
		/// <returns>状態</returns>
		private bool GetSupportFunctionVersions(List<FunctionVersion> lstFuncVersions, ref List<FunctionVersion> lstSetupFuncVersions, ref List<FunctionVersion> lstJobManageFuncVersions)
		{
			try
			{
				// Returns false when any list argument is null, when the support lists have not
				// been built, or when an exception is thrown. Results are appended to the caller's
				// lists without clearing them first.
				if (lstFuncVersions == null || lstSetupFuncVersions == null || lstJobManageFuncVersions == null)
				{
					return false;
				}

				if (m_lstSupportExVersions == null || m_lstSupportFuncVersions == null)
				{
					return false;
				}

				//機能バージョン毎に、対象、サポート対象であるかのチェック
				foreach (FunctionVersion funcVersion in lstFuncVersions)
				{
					// Device versions of any type other than SETUP or JOBMANAGE are ignored.
					switch (funcVersion.ApplicationType)
					{
						case (int)ApplicationTypeEnum.SETUP:
							foreach (FunctionVersion supportFunc in m_lstSupportFuncVersions)
							{
								// The match compares only Major and Minor through VersionToInt and
								// ignores Special. The device's own entry is the one added, so its
								// Special value is kept.
								if (supportFunc.ApplicationType == (int)ApplicationTypeEnum.SETUP
									&& VersionToInt(funcVersion) == VersionToInt(supportFunc))
								{
									lstSetupFuncVersions.Add(funcVersion);
									// Stops after the first match, so each device version is added
									// at most once.
									break;
								}
							}
							break;
						case (int)ApplicationTypeEnum.JOBMANAGE:
							foreach (FunctionVersion supportFunc in m_lstSupportFuncVersions)
							{
								if (supportFunc.ApplicationType == (int)ApplicationTypeEnum.JOBMANAGE
									&& VersionToInt(funcVersion) == VersionToInt(supportFunc))
								{
									lstJobManageFuncVersions.Add(funcVersion);
									break;
								}
							}
							break;
						default:
							break;
					}
				}
			}
			catch (Exception)
			{ return false; }

			return true;
		}

		/// <summary>
		/// 実際にリクエストを行うバージョンの調整
		/// </summary>
		/// <param name="ipAddress">複合機のIPアドレス</param>
		/// <param name="timeout">通信タイムアウト</param>
		/// <returns>状態</returns>
		private LogManageErrorCode AdjustUseVersion(string ipAddress, int timeout)
		{
			List<ExVersion> lstExVersions = new List<ExVersion>();
			List<FunctionVersion> lstFuncVersions = new List<FunctionVersion>();

			//次回リクエスト時に使用するデフォルトバージョンを設定ファイルの値に戻しておく
			if (m_objOpenAPICom.GetSupportVersions(ipAddress, timeout, ref lstExVersions, ref lstFuncVersions) == false)
			{
				// Returns before the reset below, so on this failure the previously negotiated
				// versions stay in effect.
				return LogManageErrorCode.DeviceDescriptionError;
			}

			// Every version is reset to its default before searching, so values from an earlier
			// negotiation do not carry over when this device offers fewer versions.
			m_ExVersion.Major = EXVERSION_MAJOR;
			m_ExVersion.Minor = EXVERSION_MINOR;
			m_ExVersion.ImplementVersion.Core = null;
			m_ExVersion.ImplementVersion.DeviceCustomize = null;
			m_FuncVersion_Setup.Major = DEF_FUNCVER_SETUP_MAJOR;
			m_FuncVersion_Setup.Minor = DEF_FUNCVER_SETUP_MINOR;
			m_FuncVersion_Setup.Special = null;
			m_FuncVersion_JobMng.Major = DEF_FUNCVER_JOBMNG_MAJOR;
			m_FuncVersion_JobMng.Minor = DEF_FUNCVER_JOBMNG_MINOR;
			m_FuncVersion_JobMng.Special = null;

			//サポートしている拡張バージョンから使用するバージョンを検索
			ExVersion useVer = null;
			// Picks the first device ExVersion, in the device's order, whose Major is at least
			// EXVERSION_MAJOR and whose major/minor equals a supported entry. With the single
			// supported entry built by InitSupportVersionList, only the default pair qualifies.
			foreach (ExVersion exVer in lstExVersions)
			{
				if (exVer.Major >= EXVERSION_MAJOR)
				{
					foreach (ExVersion supportVer in m_lstSupportExVersions)
					{
						if (VersionToInt(exVer) == VersionToInt(supportVer))
						{
							useVer = exVer;
							break;
						}
					}
					if (useVer != null)
					{
						break;
					}
				}
			}

			//見つかったバージョンを現在使用する拡張バージョンへ反映する。見つからなかった場合はデフォルト値で
			if (useVer != null)
			{
				// The implementation parts are taken from the device entry. When nothing matched,
				// the defaults remain, with both implementation parts null.
				m_ExVersion.Major = useVer.Major;
				m_ExVersion.Minor = useVer.Minor;
				m_ExVersion.ImplementVersion.Core = useVer.ImplementVersion.Core;
				m_ExVersion.ImplementVersion.DeviceCustomize = useVer.ImplementVersion.DeviceCustomize;
			}

			//サポートしている機能バージョンから設定用とジョブ管理用のバージョンを検索
			List<FunctionVersion> lstSetupFuncVersions = new List<FunctionVersion>();
			List<FunctionVersion> lstJobManageFuncVersions = new List<FunctionVersion>();
			// The device must offer at least one supported version of each type. For example, if
			// the device lists setup 2.1 and 3.5 and jobmanage 1.0, both lists are non-empty.
			// Setup then becomes 3.5 (30005 beats 20001) and jobmanage becomes 1.0.
			if (GetSupportFunctionVersions(lstFuncVersions, ref lstSetupFuncVersions, ref lstJobManageFuncVersions) == false)
			{
				return LogManageErrorCode.FunctionVersionError;
			}
			if ((lstSetupFuncVersions.Count == 0) || (lstJobManageFuncVersions.Count == 0))
			{
				return LogManageErrorCode.FunctionVersionError;
			}

			//見つかったファンクションバージョンを現在使用するファンクションバージョンへ反映する。リストの中で最も新しいバージョンを設定する
			FunctionVersion useFuncVer = null;
			useFuncVer = GetLatestFunctionVersion(lstSetupFuncVersions);
			if (useFuncVer != null)
			{
				m_FuncVersion_Setup.Major = useFuncVer.Major;
				m_FuncVersion_Setup.Minor = useFuncVer.Minor;
				m_FuncVersion_Setup.Special = useFuncVer.Special;
			}
			useFuncVer = GetLatestFunctionVersion(lstJobManageFuncVersions);
			if (useFuncVer != null)
			{
				m_FuncVersion_JobMng.Major = useFuncVer.Major;
				m_FuncVersion_JobMng.Minor = useFuncVer.Minor;
				m_FuncVersion_JobMng.Special = useFuncVer.Special;
			}
			return LogManageErrorCode.Success;
		}

		/// <summary>
		/// 機能バージョンのリストの中で最も新しいバージョンを返す
		/// </summary>
		/// <param name="lstFuncVersion">機能バージョンのリスト</param>
		/// <returns>渡されたリストから最も優先度の高い機能バージョン</returns>
		private FunctionVersion GetLatestFunctionVersion(List<FunctionVersion> lstFuncVersion)
		{
			FunctionVersion latestVer = null;

			if (lstFuncVersion == null)
			{
				return null;
			}

			int nFuncVerCnt = lstFuncVersion.Count;
			if (nFuncVerCnt <= 0)
			{
				return null;
			}

			// Starts from the first element and compares it with each following element. Because
			// the comparison uses a strict less-than, ties keep the earlier entry. For example,
			// the sequence 2.0, 2.5, 2.1 gives 20000, 20005, 20001, so 2.5 is returned.
			latestVer = lstFuncVersion[0];
			for (int nCount = 0; nCount < nFuncVerCnt - 1; nCount++)
			{
				if (VersionToInt(latestVer) < VersionToInt(lstFuncVersion[nCount + 1]))
				{
					latestVer = lstFuncVersion[nCount + 1];
				}
			}

			return latestVer;
		}

		/// <summary>
		/// 対応しているバージョンリストの初期化
		/// </summary>
		private void InitSupportVersionList()
		{
			// The ExVersion list holds one entry. The function list holds four SETUP and two
			// JOBMANAGE entries, and GetSupportFunctionVersions accepts device versions only when
			// they appear here.
			m_lstSupportExVersions = new List<ExVersion>();
			m_lstSupportExVersions.Add(new ExVersion(EXVERSION_MAJOR, EXVERSION_MINOR, new ImplementVersion()));

			m_lstSupportFuncVersions = new List<FunctionVersion>();
			//設定
			m_lstSupportFuncVersions.Add(new FunctionVersion((int)ApplicationTypeEnum.SETUP, DEF_FUNCVER_SETUP_MAJOR, DEF_FUNCVER_SETUP_MINOR, null));						// 設計v2.0
			m_lstSupportFuncVersions.Add(new FunctionVersion((int)ApplicationTypeEnum.SETUP, DEF_FUNCVER_SETUP_MAJOR, 1, null));												// 設計v2.1
			m_lstSupportFuncVersions.Add(new FunctionVersion((int)ApplicationTypeEnum.SETUP, DEF_FUNCVER_SETUP_MAJOR, 5, null));		// 設計v2.5
			m_lstSupportFuncVersions.Add(new FunctionVersion((int)ApplicationTypeEnum.SETUP, 3, 5, null));								// 設計v3.5
			//ジョブ
			m_lstSupportFuncVersions.Add(new FunctionVersion((int)ApplicationTypeEnum.JOBMANAGE, DEF_FUNCVER_JOBMNG_MAJOR, DEF_FUNCVER_JOBMNG_MINOR, null));				// 設計v1.0
			m_lstSupportFuncVersions.Add(new FunctionVersion((int)ApplicationTypeEnum.JOBMANAGE, 3, 5, null));		// 設計v3.5
		}

		/// <summary>
		/// 機能バージョンのバージョン項目を判別用の数値に変換する
		/// </summary>
		/// <param name="version">機能バージョン</param>
		/// <returns>機能バージョンを比較用に数値へ直したもの</returns>
		protected int VersionToInt(DRADEVIO.OpenAPISDK.BaseLayer.DataModels.Version version)
		{
			if (version == null)
			{
				return -1;
			}
			// Null maps to -1, which sorts below any non-negative version. For example, 2.5 maps
			// to 20005 and 3.5 to 30005. The ordering follows major and then minor as long as
			// Minor stays below 10000.
			return (10000 * version.Major) + version.Minor;
		}

		/// <summary>
		/// バージョン番号メジャー、マイナーの２つの引数から判別用の数値に変換する
		/// </summary>
		/// <param name="nMajor">バージョンメジャー番号</param>
		/// <param name="nMinor">バージョンマイナー番号</param>
		/// <returns>バージョンを比較用の数値へ直したもの</returns>
		protected int VersionToInt(int nMajor, int nMinor)
		{
			// Uses the same formula as the Version overload, so the results of the two overloads
			// can be compared directly.
			return (10000 * nMajor) + nMinor;
		}

		#region パブリック メソッド
		/// <summary>
		/// OpenAPIラップにイベントを設定します。
		/// </summary>
		/// <param name="iInvoke">invokeを実行するインターフェイス</param>
		/// <param name="dlgtSendRequestMsg">送信メッセージ設定関数</param>
		/// <param name="dlgtRecvResponseMsg">受信メッセージ設定関数</param>
		/// <param name="dlgtRecvNotifyMsg">通知メッセージ設定関数</param>
		/// <returns>
		/// true:正常<br />
		/// false:異常
		/// </returns>
		public bool SetMessageIoDelegate(ISynchronizeInvoke iInvoke,
									  delegateSendRequestMsg dlgtSendRequestMsg,
									  delegateRecvResponseMsg dlgtRecvResponseMsg,
									  delegateRecvNotifyMsg dlgtRecvNotifyMsg)
		{
			// Returns false only when the wrapper is absent. Otherwise the result comes from the
			// wrapper's own registration of the three delegates.
			if (m_objOpenAPICom == null)
			{
				return false;
			}
			return m_objOpenAPICom.SetMessageIoDelegate(iInvoke, dlgtSendRequestMsg, dlgtRecvResponseMsg, dlgtRecvNotifyMsg);
		}

		/// <summary>
		/// OpenAPIラップに通信用パラメータを設定します。
		/// </summary>
		/// <param name="strAddress"> 通信するOpenAPIのアドレスまたはFQDN</param>
		/// <param name="nPortNo">通信ポート番号</param>
		/// <param name="bUseSsl">SSLの使用可否</param>
		/// <param name="nTimeOut">通信タイムアウト時間</param>
		/// <returns>
		/// true:正常完了<br />
		/// false:異常完了
		/// </returns>
		public bool SetMfpInfo(string strAddress, int nPortNo, bool bUseSsl, int nTimeOut)
		{
			if (m_objOpenAPICom == null)
			{
				return false;
			}
			// Only stores the values on the wrapper, without connecting. Initialize and every
			// later request use them.
			m_objOpenAPICom.Address = strAddress;
			m_objOpenAPICom.PortNo = nPortNo;
			m_objOpenAPICom.UseSsl = bUseSsl;
			m_objOpenAPICom.TimeOut = nTimeOut;
			return true;
		}

		/// <summary>
		/// ジョブログクラスを初期化する
		/// </summary>
		/// <returns>状態</returns>
		public LogManageErrorCode Initialize()
		{
			LogManageErrorCode rtn;

			try
			{
				// The wrapper's current address and timeout are used. Any exception during
				// negotiation becomes InitializeFailure, while ordinary failures return the
				// specific code from AdjustUseVersion.
				rtn = AdjustUseVersion(m_objOpenAPICom.Address, m_objOpenAPICom.TimeOut);
			}
			catch (Exception)
			{
				rtn = LogManageErrorCode.InitializeFailure;
			}

			return rtn;
		}

		/// <summary>
		/// ジョブログマネージャのアプリケーションが登録されているかを確認する
		/// </summary>
		/// <param name="strOpenAPIUserName">ユーザー名</param>
		/// <param name="strOpenAPIPassword">パスワード</param>
		/// <param name="bExist">[OUT]ジョブログマネージャのアプリケーションが登録されているか</param>
		/// <param name="bOwner">[OUT]ジョブログマネージャのアプリケーションをこのアプリが登録しているか</param>
		/// <returns></returns>
		public LogManageErrorCode SearchJobApp(string strOpenAPIUserName, string strOpenAPIPassword, ref bool bExist, ref bool bOwner)
		{
			int nAppNo = 0;

			bExist = false;
			bOwner = false;

			//アカウント管理用にチェックするもののみ動作しているか
			m_objOpenAPICom.OpenAPIUserName = strOpenAPIUserName;
			m_objOpenAPICom.OpenAPIPassword = strOpenAPIPassword;

			//アプリケーション登録情報の取得
			return SearchJobApp(ref bExist, ref bOwner, ref nAppNo);
		}

		/// <summary>
		/// 管理者認証のテストを行う
		/// </summary>
		/// <param name="strOpenAPIUserName">ユーザー名</param>
		/// <param name="strOpenAPIPassword">パスワード</param>
		/// <param name="strAdminPassword">管理者パスワード</param>
		/// <param name="certX509">[OUT]接続先機器の証明書（管理者認証に成功した場合、ログアウトを行って返す）</param>
		/// <returns>エラー値</returns>
		public LogManageErrorCode TestAuthentication(string strOpenAPIUserName, string strOpenAPIPassword, string strAdminPassword, ref X509Certificate certX509)
		{
			string strAuthKey = "";																// 認証キー
			LogManageErrorCode rtn = LogManageErrorCode.Success;

			//アカウント管理用にチェックするもののみ動作しているか
			m_objOpenAPICom.OpenAPIUserName = strOpenAPIUserName;
			m_objOpenAPICom.OpenAPIPassword = strOpenAPIPassword;

			//管理者認証のログイン失敗はアプリ認証（管理、DNSサーバーの取得のチェック）
			if (m_objOpenAPICom.AppReqExtLogin(UserName_Admin, strAdminPassword, false, ref strAuthKey) == false)
			{
				return ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			certX509 = m_objOpenAPICom.Certificate;

			// A failed logout replaces the Success result, although the certificate has already
			// been handed back.
			if (m_objOpenAPICom.AppReqExtLogout(strAuthKey) == false)
			{
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			return rtn;
		}

		/// <summary>
		/// 複合機にジョブログを管理するアプリの準備をする。
		/// 複合機にアプリの準備がされていれば、何もせず、
		/// 他のアプリが登録されていれば、エラーで返す。
		/// </summary>
		/// <param name="strOpenAPIUserName">ユーザー名</param>
		/// <param name="strOpenAPIPassword">パスワード</param>
		/// <param name="strAdminPassword">管理者パスワード</param>
		/// <returns>エラー値</returns>
		public LogManageErrorCode SetApplication(string strOpenAPIUserName, string strOpenAPIPassword, string strAdminPassword)
		{
			LogManageErrorCode rtn = LogManageErrorCode.Success;
			List<AppList> lstJobAppList = new List<AppList>();		// ジョブ管理対象アプリケーションのリスト
			DetailSetting appSetting = new DetailSetting();			// アプリケーション登録情報
			string strAuthKey = "";									// 認証キー
			int nAppNo = -1;										// アプリケーション番号

			//アカウント管理用にチェックするもののみ動作しているか
			m_objOpenAPICom.OpenAPIUserName = strOpenAPIUserName;
			m_objOpenAPICom.OpenAPIPassword = strOpenAPIPassword;

			//アプリケーション登録情報の取得
			rtn = GetJobAppList(ref lstJobAppList, ref nAppNo);

			//ジョブログマネージャ用の登録作業に失敗した場合は中断
			if (rtn != LogManageErrorCode.Success)
			{
				return rtn;
			}

			// No job-management entry leads to a new registration. Exactly one entry that is ours
			// skips registration and only rewrites the details. One foreign entry, or two or more
			// entries, returns AnotherJobAppExist before any login.
			if (lstJobAppList.Count >= 1)
			{
				if (nAppNo <= 0)
				{
					//他のアプリケーションがジョブログマネージャの枠を埋めている
					return LogManageErrorCode.AnotherJobAppExist;
				}

				//アプリケーションがプリセットされていたとき、自分のアプリケーションで枠が埋まっていれば登録済みとみなす
				if (lstJobAppList.Count >= 2)
				{
					return LogManageErrorCode.AnotherJobAppExist;
				}
			}

			// This login runs only after the slot checks pass, so a device held by another app is
			// never logged into here.
			if (m_objOpenAPICom.AppReqExtLogin(UserName_Admin, strAdminPassword, true, ref strAuthKey) == false)
			{
				return ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}

			//新たにジョブログマネージャを登録（アプリケーション番号が0以下の時は利用がなかったことを表すのでここまでに合致しないものは登録の必要なし）
			if (nAppNo <= 0)
			{
				// nAppNo starts at -1 but GetJobAppList resets it to 0. It therefore stays at or
				// below 0 only when no owner was found. The registration call fills in the new
				// number, which the details request below uses.
				if (m_objOpenAPICom.AppReqExtSetApplication(strAuthKey, m_nRegType, m_strAppName, m_strAppId, m_strAppNode, ref nAppNo) == false)
				{
					rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
				}
			}

			// Details are written both after a new registration and for an existing own
			// registration, so rerunning this refreshes the notify settings.
			if (rtn == LogManageErrorCode.Success)
			{
				//アプリケーションの詳細情報を登録する（通知も行うようであれば、適宜変更すること）
				appSetting.strNotifyAddress = m_strNotifyAddress;
				appSetting.nNotifyPortNo = m_nNotifyPortNo;
				appSetting.bNotifyUseSsl = m_bNotifyUseSsl;
				appSetting.nNotifyTimeOut = m_nNotifyTimeOut;
				appSetting.bEnableNotify = m_bEnableNotify;
				if (m_objOpenAPICom.AppReqExtSetApplicationDetails(strAuthKey, nAppNo, appSetting) == false)
				{
					rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
				}
			}

			// Logout is attempted even after a failed registration or details request, and a
			// logout error replaces any earlier result.
			if (m_objOpenAPICom.AppReqExtLogout(strAuthKey) == false)
			{
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			return rtn;
		}

		/// <summary>
		/// アプリケーション登録情報の削除（ジョブログマネージャ以外のアプリケーションは非対応）
		/// </summary>
		/// <param name="strOpenAPIUserName">ユーザー名</param>
		/// <param name="strOpenAPIPassword">パスワード</param>
		/// <param name="strAdminPassword">管理者パスワード</param>
		/// <returns>エラー値</returns>
		public LogManageErrorCode DeleteApplications(string strOpenAPIUserName, string strOpenAPIPassword, string strAdminPassword)
		{
			LogManageErrorCode rtn = LogManageErrorCode.Success;
			List<AppList> lstJobAppList = new List<AppList>();		// ジョブ管理対象アプリケーションのリスト
			string strAuthKey = "";									// 認証キー
			int nAppNo = 0;											// アプリケーション番号

			//アカウント管理用にチェックするもののみ動作しているか
			m_objOpenAPICom.OpenAPIUserName = strOpenAPIUserName;
			m_objOpenAPICom.OpenAPIPassword = strOpenAPIPassword;

			//アプリケーション登録情報の取得
			rtn = GetJobAppList(ref lstJobAppList, ref nAppNo);

			//アプリケーション登録情報削除作業に失敗した場合は中断
			if (rtn != LogManageErrorCode.Success)
			{
				return rtn;
			}
			// アプリケーションがなければここまで
			if (lstJobAppList.Count <= 0)
			{
				// When no job-management entry exists, nothing is sent and Success is returned
				// without a login.
				return LogManageErrorCode.Success;
			}

			//機器にログイン
			if (m_objOpenAPICom.AppReqExtLogin(UserName_Admin, strAdminPassword, true, ref strAuthKey) == false)
			{
				return ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}

			// Deletes each listed job-management entry, including entries whose node did not match
			// this app. A failure does not stop the loop, so the last error seen is returned.
			foreach (AppList appInfoElem in lstJobAppList)
			{
				if (m_objOpenAPICom.AppReqExtDeleteApplication(strAuthKey, appInfoElem.nAppNo) == false)
				{
					rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
				}
			}
			if (m_objOpenAPICom.AppReqExtLogout(strAuthKey) == false)
			{
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			return rtn;
		}

		/// <summary>
		/// 機器の設定を行います。
		/// </summary>
		/// <param name="strOpenAPIUserName">ユーザー名</param>
		/// <param name="strOpenAPIPassword">パスワード</param>
		/// <param name="strAdminPassword">管理者パスワード</param>
		/// <param name="bEnableLog">操作ログ取得の可／不可</param>
		/// <param name="nOperation">操作ログ取得タイミング</param>
		/// <param name="bEnableTotalLog">Totalログ取得の可／不可</param>
		/// <param name="bEnableAccountLog">アカウントログ取得の可／不可</param>
		/// <param name="bEnableAuditLog">監査ログ取得の可／不可</param>
		/// <returns>エラー値</returns>
		public LogManageErrorCode SetDeviceSetting(string strOpenAPIUserName, string strOpenAPIPassword, string strAdminPassword, bool bEnableLog, int nOperation, bool bEnableTotalLog, bool bEnableAccountLog, bool bEnableAuditLog)
		{
			LogManageErrorCode rtn = LogManageErrorCode.Success;
			string strAuthKey = "";								// 認証キー

			m_objOpenAPICom.OpenAPIUserName = strOpenAPIUserName;
			m_objOpenAPICom.OpenAPIPassword = strOpenAPIPassword;

			// ログイン
			if (m_objOpenAPICom.AppReqExtLogin(UserName_Admin, strAdminPassword, true, ref strAuthKey) == false)
			{
				// On a login failure the settings request and logout are not sent.
				return ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			// ログ取得設定
			if (m_objOpenAPICom.AppReqExtSetDeviceSetting(strAuthKey, bEnableLog, nOperation, bEnableTotalLog, bEnableAccountLog, bEnableAuditLog) == false)
			{
				// Logout is still attempted after this failure. If the logout also fails, its
				// error is the one returned.
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			// ログアウト
			if (m_objOpenAPICom.AppReqExtLogout(strAuthKey) == false)
			{
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			return rtn;
		}

		/// <summary>
		/// 機器の設定情報を取得します。
		/// </summary>
		/// <param name="strOpenAPIUserName">ユーザー名</param>
		/// <param name="strOpenAPIPassword">パスワード</param>
		/// <param name="strAdminPassword">管理者パスワード</param>
		/// <param name="bEnableLog">[OUT]操作ログ取得の可／不可</param>
		/// <param name="nOperation">[OUT]操作ログ取得タイミング</param>
		/// <param name="bEnableTotalLog">[OUT]Totalログ取得の可／不可</param>
		/// <param name="bEnableAccountLog">[OUT]アカウントログ取得の可／不可</param>
		/// <param name="bEnableAuditLog">[OUT]監査ログ取得の可／不可</param>
		/// <returns>エラー値</returns>
		public LogManageErrorCode GetDeviceSetting(string strOpenAPIUserName, string strOpenAPIPassword, string strAdminPassword,
													ref bool bEnableLog, ref int nOperation, ref bool bEnableTotalLog, ref bool bEnableAccountLog, ref bool bEnableAuditLog)
		{
			LogManageErrorCode rtn = LogManageErrorCode.Success;
			string strAuthKey = "";								// 認証キー

			m_objOpenAPICom.OpenAPIUserName = strOpenAPIUserName;
			m_objOpenAPICom.OpenAPIPassword = strOpenAPIPassword;

			// ログイン
			if (m_objOpenAPICom.AppReqExtLogin(UserName_Admin, strAdminPassword, false, ref strAuthKey) == false)
			{
				// On a login failure the ref outputs keep the values the caller passed in. This
				// login passes false as the third argument, whereas SetDeviceSetting passes true.
				return ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			// ログ取得設定
			if (m_objOpenAPICom.AppReqExtGetDeviceSetting(strAuthKey, ref bEnableLog, ref nOperation, ref bEnableTotalLog, ref bEnableAccountLog, ref bEnableAuditLog) == false)
			{
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			// ログアウト
			if (m_objOpenAPICom.AppReqExtLogout(strAuthKey) == false)
			{
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			return rtn;
		}

		/// <summary>
		/// ジョブログのバージョンを取得する
		/// </summary>
		/// <param name="strOpenAPIUserName">ユーザー名</param>
		/// <param name="strOpenAPIPassword">パスワード</param>
		/// <param name="nMajor">[OUT]メジャーバージョン</param>
		/// <param name="nMinor">[OUT]マイナーバージョン</param>
		/// <returns>エラー値</returns>
		public LogManageErrorCode GetJobLogVersion(string strOpenAPIUserName, string strOpenAPIPassword, ref int nMajor, ref int nMinor)
		{
			LogManageErrorCode rtn = LogManageErrorCode.Success;
			DeviceInfoAll deviceInfo = new DeviceInfoAll();

			// The outputs are zeroed first, so a failed device-info request reports version 0.0
			// along with the error. No login is made for this request.
			nMajor = 0;
			nMinor = 0;

			m_objOpenAPICom.OpenAPIUserName = strOpenAPIUserName;
			m_objOpenAPICom.OpenAPIPassword = strOpenAPIPassword;

			if (m_objOpenAPICom.AppReqExtGetDeviceInfo(ref deviceInfo))
			{
				nMajor = deviceInfo.JobLogInfo.LogVer.nMajor;
				nMinor = deviceInfo.JobLogInfo.LogVer.nMinor;
			}
			else
			{
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			return rtn;
		}

		/// <summary>
		/// ログファイル作成中であるかを調べます。
		/// また、OpenAPI通信用の接続先機器の証明書を返却します。（要求仕様より）
		/// </summary>
		/// <param name="strOpenAPIUserName">ユーザー名</param>
		/// <param name="strOpenAPIPassword">パスワード</param>
		/// <param name="bCreating">[OUT]ログファイルが作成中かどうか</param>
		/// <param name="certX509">[OUT]接続先機器の証明書</param>
		/// <returns>エラー値</returns>
		public LogManageErrorCode IsLogFileCreating(string strOpenAPIUserName, string strOpenAPIPassword, ref bool bCreating, ref X509Certificate certX509)
		{
			List<AppList> lstJobAppList = new List<AppList>();		//ジョブ管理対象アプリケーションのリスト
			LogInfo logInfo = new LogInfo();
			LogManageErrorCode rtn = LogManageErrorCode.Success;
			int nAppNo = 0;

			bCreating = false;

			//アカウント管理用にチェックするもののみ動作しているか
			m_objOpenAPICom.OpenAPIUserName = strOpenAPIUserName;
			m_objOpenAPICom.OpenAPIPassword = strOpenAPIPassword;

			// The certificate is copied right after the listing call, so it is handed back even
			// when the listing fails.
			rtn = GetJobAppList(ref lstJobAppList, ref nAppNo);

			//戻り値で、証明書を取得していることが確認できてないのと、そのことはGetApplicationList処理に入っていないので、ここで呼ぶ
			certX509 = m_objOpenAPICom.Certificate;

			//ジョブログマネージャを使用する以外の処理なので、ジョブログマネージャ用の登録作業に失敗した場合は中断
			if (rtn != LogManageErrorCode.Success)
			{
				return rtn;
			}
			if (lstJobAppList.Count <= 0)
			{
				// An empty list means no job-management app is registered at all. A non-empty list
				// without an owner number means the slot belongs to someone else.
				return LogManageErrorCode.NoJobAppExist;
			}
			// プリセットや自分以外のアプリケーションが使用しているなら専用用途として使えない
			if (nAppNo <= 0)
			{
				return LogManageErrorCode.AnotherJobAppExist;
			}

			if (m_objOpenAPICom.AppReqExtConfirm(nAppNo, (int)RequestStep.GetLog, ref logInfo))
			{
				// Only the Creating state sets bCreating. The three other known states return
				// Success with bCreating false, and any other state returns RequestFailure.
				switch (logInfo.nState)
				{
					case (int)LogState.Creating:
						bCreating = true;
						break;
					case (int)LogState.CreateCanceled:		// キャンセル中（理由は問わず権限のないユーザがログをキャンセルした、など）
					case (int)LogState.Created:				// 作成済み
					case (int)LogState.FileNotExist:		// ファイルが存在しない
						break;
					default:
						rtn = LogManageErrorCode.RequestFailure;
						break;
				}
			}
			else
			{
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			return rtn;
		}

		/// <summary>
		/// ログファイルを取得
		/// </summary>
		/// <param name="strOpenAPIUserName">ユーザー名</param>
		/// <param name="strOpenAPIPassword">パスワード</param>
		/// <param name="strAdminPassword">アドミン</param>
		/// <param name="strLogFileSavePath">ファイル保存パス</param>
		/// <param name="nCreateConfirmationInterval">ログファイル作成状況確認間隔</param>
		/// <param name="dlgtCreateLogFile">ログファイル作成状況コールバック</param>
		/// <param name="dlgtDownloadLogFile">ログファイルダウンロード状況コールバック</param>
		/// <returns></returns>
		public LogManageErrorCode GetLogFile(string strOpenAPIUserName, string strOpenAPIPassword, string strAdminPassword,
											string strLogFileSavePath, int nCreateConfirmationInterval,
											delegateCreateLogFile dlgtCreateLogFile, delegateDownloadLogFile dlgtDownloadLogFile)
		{
			LogManageErrorCode rtn = LogManageErrorCode.Success;
			List<AppList> lstJobAppList = new List<AppList>();		// ジョブ管理対象アプリケーションのリスト
			LogInfo logInfo = new LogInfo();
			string strAuthKey = "";									// 認証キー
			int nAppNo = 0;

			//アカウント管理用にチェックするもののみ動作しているか
			m_objOpenAPICom.OpenAPIUserName = strOpenAPIUserName;
			m_objOpenAPICom.OpenAPIPassword = strOpenAPIPassword;

			rtn = GetJobAppList(ref lstJobAppList, ref nAppNo);

			//ジョブログマネージャを使用する以外の処理なので、ジョブログマネージャ用の登録作業に失敗した場合は中断
			if (rtn != LogManageErrorCode.Success)
			{
				return rtn;
			}
			if (lstJobAppList.Count <= 0)
			{
				return LogManageErrorCode.NoJobAppExist;
			}
			// プリセットや自分以外のアプリケーションが使用しているなら専用用途として使えない
			if (nAppNo <= 0)
			{
				return LogManageErrorCode.AnotherJobAppExist;
			}

			// 保存先パスが存在する（ディレクトリかファイル）、保存先のディレクトリが存在しない場合は中断
			if (Directory.Exists(strLogFileSavePath) || File.Exists(strLogFileSavePath))
			{
				// The save path must not exist yet, either as a file or as a directory.
				return LogManageErrorCode.InvalidPath;
			}
			// The parent directory must already exist. For a root path, Path.GetDirectoryName
			// returns null, and Directory.Exists(null) is false, so that case also returns
			// InvalidPath.
			if (Directory.Exists(Path.GetDirectoryName(strLogFileSavePath)) == false)
			{
				return LogManageErrorCode.InvalidPath;
			}

			// ログファイルの作成が実行されているか
			if (m_objOpenAPICom.AppReqExtConfirm(nAppNo, (int)RequestStep.GetLog, ref logInfo))
			{
				// This first check decides whether to ask for a new log. In the Creating state,
				// the request is skipped and the job already running is polled. In the other three
				// known states, the method logs in as LogAdmin and requests creation.
				switch (logInfo.nState)
				{
					// ログ作成中（もしくは作成中に通信エラー）
					case (int)LogState.Creating:
						break;
					// ログ作成わ完了してない、完了してる、ファイルが存在しない（もしくはファイルが作成中に通信エラー）
					case (int)LogState.CreateCanceled:		// キャンセル中（理由は問わず権限のないユーザがログをキャンセルした、など）
					case (int)LogState.Created:				// 作成済み
					case (int)LogState.FileNotExist:		// ファイルが存在しない
						if (m_objOpenAPICom.AppReqExtLogin(UserName_LogAdmin, strAdminPassword, false, ref strAuthKey) == false)
						{
							rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
						}
						else
						{
							if (m_objOpenAPICom.AppReqExtCreateLogFile(strAuthKey, m_strAppId, nAppNo) == false)
							{
								rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
								// Only NoLogRecord and HddNotInstalled stop the method here. Any
								// other creation error is reset to Success, and polling goes
								// ahead.
								if (rtn != LogManageErrorCode.NoLogRecord && rtn != LogManageErrorCode.HddNotInstalled)
								{
									//ファイルが完成してるかはResultErrorDescで返してなさそう？以前の処理を保持しておく方法にしてるようなので中途半端に成功扱いでログファイル取得まで進める。
									rtn = LogManageErrorCode.Success;
								}
							}
							// A logout failure replaces the result, even when creation succeeded
							// or was reset to Success.
							if (m_objOpenAPICom.AppReqExtLogout(strAuthKey) == false)
							{
								rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
							}
						}
						break;
					// その他エラー
					default:
						// Any unknown state in the first check becomes CreateLogFileFailure.
						rtn = LogManageErrorCode.CreateLogFileFailure;
						break;
				}
			}
			else
			{
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}

			// ログファイルの作成に失敗した場合は中断
			if (rtn != LogManageErrorCode.Success)
			{
				return rtn;
			}

			// ログファイルが作成しているかを確認（通信エラーもしくは通信タイムアウトになるまで定期ループ）
			bool bFinished = false;
			// The loop has no count limit or deadline of its own. It ends on Created, on a request
			// error, on an unexpected state, or when the callback returns false. During polling,
			// the CreateCanceled state falls to the default branch and becomes
			// CreateLogFileFailure.
			while (bFinished == false)
			{
				if (m_objOpenAPICom.AppReqExtConfirm(nAppNo, (int)RequestStep.GetLog, ref logInfo))
				{
					switch (logInfo.nState)
					{
						// ログファイル作成中
						case (int)LogState.Creating:
							if (dlgtCreateLogFile != null)
							{
								// The callback receives the progress rate each time the state is
								// polled. Returning false cancels the download, so the method ends
								// with GetLogFileCanceled.
								if (dlgtCreateLogFile(logInfo.nProgressRate) == false)
								{
									rtn = LogManageErrorCode.GetLogFileCanceled;
								}
							}
							if (rtn != LogManageErrorCode.Success)
							{
								break;
							}
							// Waits the given number of milliseconds between polls, but only while
							// the log is still being created and the job was not cancelled.
							Thread.Sleep(nCreateConfirmationInterval);
							break;
						// ログファイル作成済
						case (int)LogState.Created:
							// Completion still calls the callback once more. A false return there
							// turns the result into GetLogFileCanceled, so the download below is
							// skipped.
							bFinished = true;
							if (dlgtCreateLogFile != null)
							{
								if (dlgtCreateLogFile(logInfo.nProgressRate) == false)
								{
									rtn = LogManageErrorCode.GetLogFileCanceled;
								}
							}
							break;
						//「ログレクコードが見つからない」の場合（タイミングは怪しいが）
						case (int)LogState.FileNotExist:
							// FileNotExist during polling ends the loop with NoLogRecord.
							rtn = LogManageErrorCode.NoLogRecord;
							break;
						// その他エラー
						default:
							rtn = LogManageErrorCode.CreateLogFileFailure;
							break;
					}
				}
				else
				{
					rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
				}

				// ログファイル作成状況取得に失敗した場合（キャンセルなど）は中断
				if (rtn != LogManageErrorCode.Success)
				{
					break;
				}
			}

			// OSのバージョン情報をチェックし、XP(5.1)とWindows Server 2003(5.2)のみIPv6リンクローカルアドレスの不正URL化を免れるためスコープを追加する
			string[] strDownloadUrls = null;
			int nCount = 0;
			bool bIsXP = false;
			// Scoped link-local URLs are built only when the OS major version is 5 and the minor
			// version is 1 or 2.
			if (System.Environment.OSVersion.Version.Major == 5)
			{
				switch (System.Environment.OSVersion.Version.Minor)
				{
					case 1:
					case 2:
						bIsXP = true;
						break;
					default:
						break;
				}
			}
			List<int> lstIPv6ScopeId = new List<int>();
			if (bIsXP)
			{
				// IPv6用のスコープIDを取得
				foreach (NetworkInterface netIf in NetworkInterface.GetAllNetworkInterfaces())
				{
					try
					{
						// Interfaces without IPv6 properties throw here and are skipped, so the
						// list holds one index for each IPv6-capable interface.
						int iIPv6Index = netIf.GetIPProperties().GetIPv6Properties().Index;
						lstIPv6ScopeId.Add(iIPv6Index);
					}
					catch
					{
					}
				}
			}
			// The array has room for the v4 URL, one fallback URL, and one scoped URL for each
			// interface index. For example, two indexes give 5 slots, while at most 3 are filled.
			strDownloadUrls = new string[3 + lstIPv6ScopeId.Count]; //IPv4を先に配置するため変換URLは多くの可能性がある
			for (int curCount = 0; curCount < strDownloadUrls.Length; curCount++)
			{
				strDownloadUrls[curCount] = null;
			}
			if (rtn == LogManageErrorCode.Success)
			{
				try
				{
					// An IP literal takes the branch that matches its address family. A host name
					// makes IPAddress.Parse throw FormatException, and the catch below then offers
					// both the v4 URL and a v6 URL.
					IPAddress objConnectAddr = IPAddress.Parse(m_objOpenAPICom.Address);
					if (objConnectAddr.AddressFamily == AddressFamily.InterNetwork)
					{
						// An IPv4 connection offers only the device's v4 URL.
						strDownloadUrls[nCount] = logInfo.strV4Address;
						++nCount;
					}
					else if (objConnectAddr.AddressFamily == AddressFamily.InterNetworkV6)
					{
						//IPv6は（この段階では）通信に使っているIPアドレスを使わない（Linuxではグローバル通信が当たり前だが、IPv4-IPv6変換機を噛ませたテストにしては通信できないため。）
						//またリンクローカルかグローバルかを判定しSDKに任せず、URLを整形して使う。
						if (logInfo.strV6GlobalAddress != null && logInfo.strV6GlobalAddress.Length > 0)
						{
							//グローバルはそのまま使う
							strDownloadUrls[nCount] = logInfo.strV6GlobalAddress;
							++nCount;
						}
						else if (logInfo.strV6LocalAddress != null && logInfo.strV6LocalAddress.Length > 0)
						{
							//リンクローカル。[]に落合インデックスを入れることが前提
							if (bIsXP)
							{
								//Windows XP(5.1)とWindows Server 2003(5.2)
								foreach (int iIPv6Index in lstIPv6ScopeId)
								{
									string strAddrTmp = logInfo.strV6LocalAddress;
									try
									{
										// For each interface index, "%" plus that index is
										// inserted just before the first "]/". For example, index
										// 4 yields a URL ending in "%4]/" followed by the rest of
										// the path. Text without "]/" adds nothing for that index.
										int iInsertIdx = strAddrTmp.IndexOf("]/");
										if (iInsertIdx >= 0)
										{
											strDownloadUrls[nCount] = strAddrTmp.Insert(iInsertIdx, "%" + iIPv6Index.ToString());
											++nCount;
										}
									}
									catch
									{
									}
								}
								// If no scoped URL was produced, either because there are no
								// indexes or because the text has no "]/", the unscoped local URL
								// is used instead.
								if (nCount <= 0)
								{
									strDownloadUrls[nCount] = logInfo.strV6LocalAddress;
									++nCount;
								}
							}
							else
							{
								//それ以外(Windows 7(6.1)も含む)
								strDownloadUrls[nCount] = logInfo.strV6LocalAddress;
								nCount++;
							}
						}
					}
				}
				catch (FormatException)
				{
					// In the host-name case, the v4 URL is placed first and tried first, followed
					// by the global v6 URL or the local v6 URL.
					strDownloadUrls[nCount] = logInfo.strV4Address;
					++nCount;

					if (logInfo.strV6GlobalAddress != null && logInfo.strV6GlobalAddress.Length > 0)
					{
						//グローバルはそのまま使う
						strDownloadUrls[nCount] = logInfo.strV6GlobalAddress;
						++nCount;
					}
					else if (logInfo.strV6LocalAddress != null && logInfo.strV6LocalAddress.Length > 0)
					{
						//リンクローカル。[]に落合インデックスを入れることが前提
						if (bIsXP)
						{
							//Windows XP(5.1)とWindows Server 2003(5.2)
							foreach (int iIPv6Index in lstIPv6ScopeId)
							{
								string strAddrTmp = logInfo.strV6LocalAddress;
								try
								{
									int iInsertIdx = strAddrTmp.IndexOf("]/");
									if (iInsertIdx >= 0)
									{
										strDownloadUrls[nCount] = strAddrTmp.Insert(iInsertIdx, "%" + iIPv6Index.ToString());
										++nCount;
									}
								}
								catch
								{
								}
							}
							// nCount is already 1 from the v4 entry, so a value of at most 1 means
							// no scoped v6 URL was added and the plain local URL is appended.
							if (nCount <= 1)
							{
								strDownloadUrls[nCount] = logInfo.strV6LocalAddress;
								++nCount;
							}
						}
						else
						{
							//それ以外
							strDownloadUrls[nCount] = logInfo.strV6LocalAddress;
							nCount++;
						}
					}
				}

				//予期しないIPアドレスで接続してきた場合の防止
				if (nCount <= 0)
				{
					// This case arises only for an IP-literal connection. An example is an IPv6
					// connection in which the device reported neither a global nor a local v6
					// address.
					rtn = LogManageErrorCode.DownloadAddressNotDecided;
				}
			}

			//ログファイルのダウンロードを行う
			if (rtn == LogManageErrorCode.Success)
			{
				// Candidate URLs are tried in order, and rtn is reset before each attempt. The
				// first download that returns true ends the loop. Otherwise the error from the
				// last attempt is kept.
				for (int i = 0; i < nCount; i++)
				{
					rtn = LogManageErrorCode.Success;
					try
					{
						bool bFailedConnectToWebDAVServer = false;
						bool bCanceled = false;
						//構築するURL：http://<IpAddress or FQDN>/log/<LogFileName(UTF-8%エンコードを行うこと)>
						if (m_objOpenAPICom.DownloadLogFile(UserName_LogAdmin, strAdminPassword, strDownloadUrls[i], strLogFileSavePath, dlgtDownloadLogFile, ref bFailedConnectToWebDAVServer, ref bCanceled))
						{
							// A cancelled download returned true, so it is not retried, but it is
							// reported as GetLogFileCanceled. As a result, the saved file is
							// deleted below.
							if (bCanceled)
							{
								rtn = LogManageErrorCode.GetLogFileCanceled;
							}
							break;
						}
						// A failure to reach the server is reported separately from other download
						// failures, but only for the last URL tried.
						if (bFailedConnectToWebDAVServer)
						{
							rtn = LogManageErrorCode.FailedConnectToWebDAVServer;
						}
						else
						{
							rtn = LogManageErrorCode.DownloadLogFileFailure;
						}
					}
					catch (Exception objException)
					{
						// A thrown exception is traced and treated like a failed attempt, so the
						// next URL is still tried.
						Trace.WriteLine(objException.Message);
						rtn = LogManageErrorCode.DownloadLogFileFailure;
					}
				}
				if(rtn != LogManageErrorCode.Success)
				{
					try
					{
						// Any non-success result, including a cancellation, deletes whatever was
						// written to the save path. Errors from the delete are only traced. The
						// file is not touched when downloading was never attempted.
						File.Delete(strLogFileSavePath);
					}
					catch(Exception objException)
					{
						Trace.WriteLine(objException.Message);
					}
				}
			}
			return rtn;
		}

		/// <summary>
		/// ログファイル取得済みを通知する
		/// </summary>
		/// <param name="strOpenAPIUserName">ユーザー名</param>
		/// <param name="strOpenAPIPassword">パスワード</param>
		/// <param name="strAdminPassword">管理者パスワード</param>
		/// <returns>エラー値</returns>
		public LogManageErrorCode NotifyGotLogFile(string strOpenAPIUserName, string strOpenAPIPassword, string strAdminPassword)
		{
			LogManageErrorCode rtn = LogManageErrorCode.Success;
			List<AppList> lstJobAppList = new List<AppList>();		// ジョブ管理対象アプリケーションのリスト
			string strAuthKey = "";									// 認証キー
			int nAppNo = 0;

			//アカウント管理用にチェックするもののみ動作しているか
			m_objOpenAPICom.OpenAPIUserName = strOpenAPIUserName;
			m_objOpenAPICom.OpenAPIPassword = strOpenAPIPassword;

			rtn = GetJobAppList(ref lstJobAppList, ref nAppNo);

			//ジョブログマネージャを使用する以外の処理なので、ジョブログマネージャ用の登録作業に失敗した場合は中断
			if (rtn != LogManageErrorCode.Success)
			{
				return rtn;
			}
			if (lstJobAppList.Count <= 0)
			{
				return LogManageErrorCode.NoJobAppExist;
			}
			// プリセットや自分以外のアプリケーションが使用しているなら専用用途として使えない
			if (nAppNo <= 0)
			{
				return LogManageErrorCode.AnotherJobAppExist;
			}

			// The notice is sent under a LogAdmin session. If the logout fails, its error replaces
			// the result of the notice.
			if (m_objOpenAPICom.AppReqExtLogin(UserName_LogAdmin, strAdminPassword, false, ref strAuthKey))
			{
				if (m_objOpenAPICom.AppReqExtNotifyGetLogFile(strAuthKey, m_strAppId, nAppNo) == false)
				{
					rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
				}
				if (m_objOpenAPICom.AppReqExtLogout(strAuthKey) == false)
				{
					rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
				}
			}
			else
			{
				// A login failure returns its mapped error, and no notice or logout is sent.
				rtn = ErrorCodeToLogManageCode(ref m_objOpenAPICom);
			}
			return rtn;
		}

		/// <summary>
		/// 機器にこちら側から接続する際に、http/httpsを使用し、接続が失敗した時に使用ポートを変更する
		/// </summary>
		/// <param name="strIpAddress">機器のIPアドレスもしくは、FQDN</param>
		/// <param name="nTimeOut">通信タイムアウト間隔(ミリ秒)</param>
		/// <param name="bSsl">[OUT]sslかどうか</param>
		/// <param name="nNonSslPortNo">[OUT]非データ暗号化通信ポート番号</param>
		/// <param name="nSslPortNo">[OUT]データ暗号化通信ポート番号</param>
		/// <returns>SSL接続が出来た場合はtrue</returns>
		public bool GetOpenApiConfig(string strIpAddress, int nTimeOut, ref bool bSsl, ref int nNonSslPortNo, ref int nSslPortNo)
		{
			// Delegates entirely to the wrapper. The address and timeout are passed in directly
			// instead of being read from SetMfpInfo's stored values.
			return m_objOpenAPICom.GetOpenApiConfig(strIpAddress, nTimeOut, ref bSsl, ref nNonSslPortNo, ref nSslPortNo);
		}
		#endregion
	}
}
