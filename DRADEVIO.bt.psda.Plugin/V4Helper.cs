/*
 * Builds, sends and checks command messages for a named-pipe protocol between processes of the
 * same user. V4CommandHelper stamps each outgoing XMLCommandParser with the protocol name, the
 * version and a per-instance sequence number. It writes the parser to a stream for a PipeClient or
 * PipeServer and reads any reply back into the same parser, which IsRightCommand can then check.
 * The enums supply the integer codes placed in the Action and NotificationID arguments. The static
 * helpers derive per-user pipe and mutex names, and the mutex name is used to probe whether an
 * action is running.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Security.Cryptography;

namespace DRADEVIO.bt.psda.Plugin
{
	/// <summary>
	/// V4プロトコル実行時の定数。
	/// </summary>
	public enum V4Action
	{
		LMUViewer,
		LMURecv,
		LMUFileOpen,
		LMUExport,
		LMUSelectedRecv,
		LMUPeriodicalRecv,
		LMUOption,		//2016-01-08 add #20518対応
		/// <summary>
		/// The explicit 7 fixes this value, while the members above take 0 to 6 in order; these
		/// integers are what travel in the Action argument. V4ActionToString and StringToV4Action
		/// have no case for this member, so both throw ArgumentException for it.
		/// </summary>
		LMUStoreFld = 7
	}

	public enum NotificationID
	{
		Executed,
		ExecuteFunction,
		UpdateAppContext,
		ActivateWindow,
		UpdateDeviceInfo,
		DoQuit,
		Exit,
		/// <summary>
		/// The aliases reuse the values of the members they name, so ExecuteApp is 1 like
		/// ExecuteFunction and ForceExit is 5 like DoQuit. Either spelling sends the same integer.
		/// </summary>
		ExecuteApp = ExecuteFunction,
		AppContext = UpdateAppContext,
		Activate = ActivateWindow,
		UpdateInfo = UpdateDeviceInfo,
		ForceExit = DoQuit
	}

	/// <summary>
	/// The NotificationID the runtime sends in OnNotifyMessage when it closes.
	/// </summary>
	public enum V4NotifyMessage
	{
		/// <summary>
		/// Takes the value 6 of NotificationID.Exit, so it compares equal to that notification once
		/// both are cast to int.
		/// </summary>
		NOTIFYSYSTEMCLOSE = NotificationID.Exit
	}

	public enum ExecuteError
	{
		#region 正常処理
		/// <summary>
		/// Codes are fixed integers grouped by range: 0 for success, 20 to 39 for common errors and
		/// 60 to 68 for protocol errors.
		/// </summary>
		Success							= 0,
		#endregion
		#region 共通エラー(20-59)
		InvalidArgumentCount			= 20,
		InvalidArgument					= 21,
		OwnGenNotMatch					= 22,
		RequiredDllNotExist				= 23,
		FailedLoadErrInfo				= 24,
		FailedMemoryAlloc				= 25,
		FailedInitAppData				= 26,
		FailedLoadAppDataSettings		= 27,
		InvalidUserPrivilege			= 28,
		OverlapExecution				= 29,
		FailedInitDocTemplate			= 30,
		FailedProcessShellCommand		= 31,
		FailedInitTargetManager			= 32,
		FailedInitOpeLock				= 33,
		FailedCreatePipeB				= 34,
		FailedStartServer				= 35,
		FailedOpenPipeA					= 36,
		FailedGetProcessId				= 37,
		FailedGetProcess				= 38,
		FailedNotifyExecute				= 39,
		#endregion
		#region G2プロトコル(60-79)
		TimeoutOnNotifyMessage			= 60,
		FailedCreateMutex				= 61,
		FailedGetDeviceCount			= 62,
		DeviceCountZero					= 63,
		FailedGetDeviceInfo				= 64,
		FailedSetTargetInfo				= 65,
		FailedExecuteExport				= 66,
		FailedExecuteRecv				= 67,
		FailedExecutePeriodicalRecv		= 68
		#endregion
	}

	public enum ActionState
	{
		NotExecuted,
		Idle,
		Busy,
		/// <summary>
		/// The aliases share values with the states above: NotExecute is 0, Viewing is 1 and
		/// Execute is 2, matching what GetActionState returns.
		/// </summary>
		NotExecute = NotExecuted,
		Viewing = Idle,
		Execute = Busy
	}

	public class V4CommandHelper
	{
		/// <summary>
		/// Next sequence number to stamp. Each InitXmlCommandParser call takes it and then
		/// increments it, so one helper instance numbers its messages 1, 2, 3 and so on.
		/// </summary>
		private int m_nSequenceID;

		public V4CommandHelper()
		{
			m_nSequenceID = 1;
		}

		/// <summary>
		/// Sends an OnNotifyMessage command carrying the action and the notification code, and
		/// returns false only when the pipe exchange fails. On success the reply overwrites the
		/// parser and its Result argument is unboxed into nResult. A reply without an Int32 Result
		/// makes that cast throw instead of returning false.
		/// </summary>
		public bool SendNotifyCommand(PipeClient pipeClient, V4Action v4Action, NotificationID notificationID, ref int nResult)
		{
			MemoryStream sendStream = new MemoryStream();
			MemoryStream receiveStream = new MemoryStream();

			XMLCommandParser xmlCommandParser = new XMLCommandParser();

			if (pipeClient == null)
			{
				throw new ArgumentNullException();
			}

			InitXmlCommandParser(xmlCommandParser, v4Action);
			xmlCommandParser.CommandName = "OnNotifyMessage";
			xmlCommandParser.Arguments.Add("NotificationID", (int)notificationID);
			xmlCommandParser.WriteToXML(sendStream);
			if (!pipeClient.ExecuteCommand(sendStream, receiveStream))
			{
				return false;
			}
			xmlCommandParser.ReadFromXML(receiveStream);
			nResult = (int)xmlCommandParser.Arguments["Result"];

			return true;
		}

		/// <summary>
		/// Sends an already prepared parser and, when the pipe call succeeds, parses the reply back
		/// into the same object. The caller's protocol name, sequence number and arguments are then
		/// replaced by the reply's. Call InitXmlCommandParser first to get a fresh sequence number.
		/// </summary>
		public bool ExecuteCommand(PipeClient pipeClient, XMLCommandParser xmlCommandParser)
		{
			MemoryStream sendStream = new MemoryStream();
			MemoryStream receiveStream = new MemoryStream();

			if(pipeClient == null ||
				xmlCommandParser == null)
			{
				throw new ArgumentNullException();
			}

			xmlCommandParser.WriteToXML(sendStream);
			if(!pipeClient.ExecuteCommand(sendStream, receiveStream))
			{
				return false;
			}
			xmlCommandParser.ReadFromXML(receiveStream);

			return true;
		}

		/// <summary>
		/// Serialises the parser, which appends a zero byte after the XML, and hands the stream to
		/// the server; the bool result comes from PipeServer.
		/// </summary>
		public bool SendResponse(PipeServer pipeServer, XMLCommandParser xmlCommandParser)
		{
			MemoryStream xmlStream = new MemoryStream();

			if(pipeServer == null ||
				xmlCommandParser == null)
			{
				throw new ArgumentNullException();
			}

			xmlCommandParser.WriteToXML(xmlStream);

			return pipeServer.SendResponse(xmlStream);
		}

		/// <summary>
		/// Adds Result before sending. HybridDictionary.Add throws ArgumentException if the parser
		/// already holds a Result entry, so pass a parser whose arguments were cleared or lack that
		/// key.
		/// </summary>
		public bool SendResponse(PipeServer pipeServer, XMLCommandParser xmlCommandParser, int nResult)
		{
			xmlCommandParser.Arguments.Add("Result", nResult);

			return SendResponse(pipeServer, xmlCommandParser);
		}

		/// <summary>
		/// Same as the int overload, but the bool is written with type Boolean instead of Int32.
		/// </summary>
		public bool SendResponse(PipeServer pipeServer, XMLCommandParser xmlCommandParser, bool bResult)
		{
			xmlCommandParser.Arguments.Add("Result", bResult);

			return SendResponse(pipeServer, xmlCommandParser);
		}

		/// <summary>
		/// Resets a parser for a new message. The arguments are cleared, but CommandName keeps its
		/// old value, so set it after this call.
		/// </summary>
		public void InitXmlCommandParser(XMLCommandParser xmlCommandParser)
		{
			if(xmlCommandParser == null)
			{
				throw new ArgumentNullException();
			}

			xmlCommandParser.ProtocolName = "PSDAv4";
			xmlCommandParser.Version = "1.0";
			xmlCommandParser.SequenceID = m_nSequenceID++;
			xmlCommandParser.Arguments.Clear();
		}

		public void InitXmlCommandParser(XMLCommandParser xmlCommandParser, V4Action v4Action)
		{
			if(xmlCommandParser == null)
			{
				throw new ArgumentNullException();
			}

			InitXmlCommandParser(xmlCommandParser);
			// The action is stored as an int because WriteToXML matches values by exact runtime
			// type and would leave a boxed enum out.
			xmlCommandParser.Arguments.Add("Action", (int)v4Action);
		}

		public bool IsRightCommand(XMLCommandParser xmlCommandParser)
		{
			if(xmlCommandParser == null)
			{
				throw new ArgumentNullException();
			}

			// Checks only the header that InitXmlCommandParser writes, comparing case-sensitively;
			// the command name and arguments are not examined.
			if(xmlCommandParser.ProtocolName != "PSDAv4")
			{
				return false;
			}
			if(xmlCommandParser.Version != "1.0")
			{
				return false;
			}

			return true;
		}

		public bool IsRightCommand(XMLCommandParser xmlCommandParser, V4Action v4Action)
		{
			if(xmlCommandParser == null)
			{
				throw new ArgumentNullException();
			}

			if(!IsRightCommand(xmlCommandParser))
			{
				return false;
			}
			// A missing Action argument unboxes null and throws NullReferenceException, and a
			// non-Int32 value throws InvalidCastException, instead of returning false.
			if((int)xmlCommandParser.Arguments["Action"] != (int)v4Action)
			{
				return false;
			}

			return true;
		}

		public bool IsRightCommand(XMLCommandParser xmlCommandParser, V4Action v4Action, int nSequenceID)
		{
			if(xmlCommandParser == null)
			{
				throw new ArgumentNullException();
			}

			if(!IsRightCommand(xmlCommandParser, v4Action))
			{
				return false;
			}
			// Pairs a reply with its request. Pass the SequenceID the request carried, because
			// ExecuteCommand overwrites the parser's own value with the reply's.
			if(xmlCommandParser.SequenceID != nSequenceID)
			{
				return false;
			}

			return true;
		}

		/// <summary>
		/// Returns the 16-byte MD5 digest of the string's UTF-8 bytes; a null string throws from
		/// GetBytes.
		/// </summary>
		public static byte[] GetHashByte(string strDest)
		{
			MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
			Encoding encoding = Encoding.UTF8;

			return md5.ComputeHash(encoding.GetBytes(strDest));
		}

		/// <summary>
		/// For the listed cases the text equals the enum's own ToString.
		/// </summary>
		public static string V4ActionToString(V4Action v4Action)
		{
			switch(v4Action)
			{
				case V4Action.LMUExport:
					return "LMUExport";
				case V4Action.LMUFileOpen:
					return "LMUFileOpen";
				case V4Action.LMUPeriodicalRecv:
					return "LMUPeriodicalRecv";
				case V4Action.LMURecv:
					return "LMURecv";
				case V4Action.LMUSelectedRecv:
					return "LMUSelectedRecv";
				case V4Action.LMUViewer:
					return "LMUViewer";
				case V4Action.LMUOption:				//2016-01-08 add
					return "LMUOption";
			}

			throw new ArgumentException();
		}

		/// <summary>
		/// Matching is exact and case-sensitive; null or any other text falls through to
		/// ArgumentException.
		/// </summary>
		public static V4Action StringToV4Action(string sActionID)
		{
			switch(sActionID)
			{
				case "LMUExport":
					return V4Action.LMUExport;
				case "LMUFileOpen":
					return V4Action.LMUFileOpen;
				case "LMUPeriodicalRecv":
					return V4Action.LMUPeriodicalRecv;
				case "LMURecv":
					return V4Action.LMURecv;
				case "LMUSelectedRecv":
					return V4Action.LMUSelectedRecv;
				case "LMUViewer":
					return V4Action.LMUViewer;
				case "LMUOption":						//2016-01-08 add
					return V4Action.LMUOption;
			}

			throw new ArgumentException();
		}

		public static string GetPipeNameA()
		{
			// Domain and user name keep each user's pipes apart. For domain D and user U the
			// result is \\.\pipe\weltarel-psda-v4-D-U-lmuA.
			return string.Format("{0}-{1}-{2}-{3}",
				@"\\.\pipe\weltarel-psda-v4", 
				Environment.UserDomainName, 
				Environment.UserName, 
				"lmuA");
		}

		/// <summary>
		/// Same form as GetPipeNameA but with the lmuB suffix, so one user's two pipe names differ
		/// only in their last segment.
		/// </summary>
		public static string GetPipeNameB()
		{
			return string.Format("{0}-{1}-{2}-{3}",
				@"\\.\pipe\weltarel-psda-v4", 
				Environment.UserDomainName, 
				Environment.UserName, 
				"lmuB");
		}

		public static string GetMutexName(V4Action v4Action)
		{
			// There is no Global\ prefix, so the name lives in the session namespace. With domain
			// D and user U, LMURecv gives weltarel-psda-v4-D-U-LMURecv.
			return string.Format("{0}-{1}-{2}-{3}",
				"weltarel-psda-v4", 
				Environment.UserDomainName, 
				Environment.UserName, 
				v4Action.ToString());
		}

		/// <summary>
		/// Reports whether the mutex for an action exists and is held. If no such mutex exists the
		/// result is NotExecuted. If another owner keeps it past the 10 millisecond wait the result
		/// is Busy. Otherwise the mutex is taken and released at once and the result is Idle. A
		/// thread that already owns the mutex re-enters it and so sees Idle.
		/// </summary>
		public static ActionState GetActionState(V4Action v4Action)
		{
			const int MUTEX_WAIT_TIMEOUT = 10;

			Mutex mutex = null;
			string sMutexName = GetMutexName(v4Action);

			try
			{
				// The using block disposes the handle on every path, including the early Busy
				// return.
				using (mutex = Mutex.OpenExisting(sMutexName))
				{
					if(!mutex.WaitOne(MUTEX_WAIT_TIMEOUT, false))
					{
						return ActionState.Busy;
					}
					mutex.ReleaseMutex();
				}
			}
			catch(WaitHandleCannotBeOpenedException)
			{
				return ActionState.NotExecuted;
			}

			return ActionState.Idle;
		}
	}
}
