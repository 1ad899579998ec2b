// Replacement for the device maker's native socket library that the registration panel calls
// through the static class KMComFulWrapper (the call sites name no namespace). It reads and sets
// a device's HDD-full operation (0 overwrite, 1 stop) over plain TCP to the device's
// TcpSocketPort with a one-line protocol that the device stand-in (stubs/Device/SocketServer.cs)
// answers:
//   request  "GET <password>"            reply "OK <operation>" or "ERR <code>"
//   request  "SET <operation> <password>" reply "OK <operation>" or "ERR <code>"
// The password is sent URI-escaped. Codes: 2 admin password refused, 3 device has no HDD.
using System;
using System.IO;
using System.Net.Sockets;
using System.Text;

public static class KMComFulWrapper
{
	// Error codes kept for KMCF_GetErrCode.
	private const uint ERR_NONE = 0;
	private const uint ERR_CONNECT = 1;
	private const uint ERR_AUTH = 2;
	private const uint ERR_NOHDD = 3;
	private const uint ERR_PROTOCOL = 4;
	private const uint ERR_NOTINITIALIZED = 5;

	private const int CONNECT_TIMEOUT_MS = 5000;
	private const int IO_TIMEOUT_MS = 10000;

	private static bool s_bInitialized;
	private static uint s_uErrCode;

	public static int KMCF_Initialize(string sAppName, string sIniPath, string sFullLanguage, string sBasicLanguage)
	{
		s_bInitialized = true;
		s_uErrCode = ERR_NONE;
		return 1;
	}

	public static void KMCF_Uninitialize()
	{
		s_bInitialized = false;
	}

	public static uint KMCF_GetErrCode()
	{
		return s_uErrCode;
	}

	public static int KMCF_GetOperationofHDDFull(IntPtr hWnd, string sHostAddr, string sMac, string sRegName,
		string sSysName, string sModelName, StringBuilder builPass, int nPassLen, ref int iAdminPassFlag,
		int nTcpPort, int nTcpSslPort, ref int iOperation, ref int iError)
	{
		return Request(hWnd, sHostAddr, sRegName, builPass, nPassLen, ref iAdminPassFlag, nTcpPort, "GET", ref iOperation, ref iError);
	}

	public static int KMCF_SetOperationofHDDFull(IntPtr hWnd, string sHostAddr, string sMac, string sRegName,
		string sSysName, string sModelName, StringBuilder builPass, int nPassLen, ref int iAdminPassFlag,
		int nTcpPort, int nTcpSslPort, int iNewOperation, ref int iOperation, ref int iError)
	{
		return Request(hWnd, sHostAddr, sRegName, builPass, nPassLen, ref iAdminPassFlag, nTcpPort, "SET " + iNewOperation, ref iOperation, ref iError);
	}

	/// <summary>
	/// Sends one request; a refused password is asked for again (owner hWnd) until it is
	/// accepted or the dialog is cancelled. Returns 1 on success, 0 on failure with iError
	/// 1 for a device without HDD, 2 for a cancelled password dialog, else 0 and the error code.
	/// </summary>
	private static int Request(IntPtr hWnd, string sHostAddr, string sRegName, StringBuilder builPass, int nPassLen,
		ref int iAdminPassFlag, int nTcpPort, string sCommand, ref int iOperation, ref int iError)
	{
		iError = 0;
		if (!s_bInitialized)
		{
			s_uErrCode = ERR_NOTINITIALIZED;
			return 0;
		}
		while (true)
		{
			string sReply;
			try
			{
				sReply = SendLine(sHostAddr, nTcpPort, sCommand + " " + Uri.EscapeDataString(builPass.ToString()));
			}
			catch (Exception)
			{
				s_uErrCode = ERR_CONNECT;
				return 0;
			}
			string[] asPart = (sReply ?? "").Split(' ');
			int nValue;
			if (asPart.Length == 2 && int.TryParse(asPart[1], out nValue))
			{
				if (asPart[0] == "OK")
				{
					iOperation = nValue;
					s_uErrCode = ERR_NONE;
					return 1;
				}
				if (asPart[0] == "ERR")
				{
					s_uErrCode = (uint)nValue;
					if (s_uErrCode == ERR_NOHDD)
					{
						iError = 1;
						return 0;
					}
					if (s_uErrCode == ERR_AUTH && hWnd != IntPtr.Zero)
					{
						bool bSave = (iAdminPassFlag != 0);
						string sNewPass = AdminPasswordDialog.Ask(hWnd, sRegName, ref bSave);
						if (sNewPass == null)
						{
							iError = 2;
							return 0;
						}
						if (sNewPass.Length >= nPassLen)
						{
							sNewPass = sNewPass.Substring(0, nPassLen - 1);
						}
						builPass.Length = 0;
						builPass.Append(sNewPass);
						iAdminPassFlag = bSave ? 1 : 0;
						continue;
					}
					return 0;
				}
			}
			s_uErrCode = ERR_PROTOCOL;
			return 0;
		}
	}

	private static string SendLine(string sHostAddr, int nPort, string sLine)
	{
		using (TcpClient client = new TcpClient())
		{
			IAsyncResult ar = client.BeginConnect(sHostAddr, nPort, null, null);
			if (!ar.AsyncWaitHandle.WaitOne(CONNECT_TIMEOUT_MS))
			{
				throw new IOException("connect timed out");
			}
			client.EndConnect(ar);
			client.ReceiveTimeout = IO_TIMEOUT_MS;
			client.SendTimeout = IO_TIMEOUT_MS;
			NetworkStream stream = client.GetStream();
			StreamWriter writer = new StreamWriter(stream, new UTF8Encoding(false));
			writer.NewLine = "\n";
			writer.WriteLine(sLine);
			writer.Flush();
			return new StreamReader(stream, Encoding.UTF8).ReadLine();
		}
	}
}
