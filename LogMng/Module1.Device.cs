/*
 * Connects device, log-file and dialog operations to native helpers through raw pointers into
 * unmanaged objects, reading and writing their fields by byte offset. The CDevice methods check
 * the ints at offsets 16 and 20 and call KMCom_IsEnabledHandle on the handle at offset 4 before
 * each KMCom call, then turn a failure into a ReportError code chosen from KMCom_GetLastError.
 * DonauDeviceOpenLogFile opens a KMLR reader and a KMBC converter together and records an open
 * flag and log type at offsets 80 and 84, which the read, record-size and close methods depend on.
 * GCHandle slot helpers keep managed strings, certificates, a JobLogManager and a Stopwatch
 * reachable from unmanaged memory. The remaining methods handle MFC data exchange and control
 * state for the password, log-delete and log-detail dialogs.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using DRADEVIO.bt.psda.Plugin.LMU.OpenAPI;

internal partial class Module1
{
	/// <summary>
	/// Returns the int at offset 12 only while the int at offset 20 is 1, and -1 otherwise.
	/// DeviceSetLogType, DeviceDeleteLog and DeviceSetOperationOfHddFull all require that same
	/// offset-12 value to be 2.
	/// </summary>
	internal static unsafe int DeviceGetServerType(CDevice* p)
	{
		int result;
		if (*(int*)((byte*)p + 20) == 1)
		{
			result = *(int*)((byte*)p + 12);
		}
		else
		{
			result = -1;
		}
		return result;
	}

	/// <summary>
	/// Unlike the other CDevice calls here, this one does not check the offset-20 flag. It needs
	/// only offset 16 set to 1 and an enabled handle at offset 4, and returns 1 on success and 0
	/// otherwise.
	/// </summary>
	internal static unsafe int DeviceGetLogSize(CDevice* p, int nTypeIndex, int* nRecordSize)
	{
		int result;
		if (*(int*)((byte*)p + 16) != 1)
		{
			result = 0;
		}
		else if (KMCom_IsEnabledHandle(*(int*)((byte*)p + 4)) != 1)
		{
			result = 0;
		}
		else
		{
			// The size is written to *nRecordSize before the zero test, so the caller sees 0 on a
			// device failure; a failed early check leaves it untouched.
			int recordSize = KMCom_GetLogSize(*(int*)((byte*)p + 4), nTypeIndex);
			*nRecordSize = recordSize;
			// A size of 0 counts as a failure, so the last error is read and passed to ReportError with
			// code 9020.
			if (recordSize == 0)
			{
				uint lastError = KMCom_GetLastError();
				ReportError(9020U, lastError, 0, 0);
				result = 0;
			}
			else
			{
				result = 1;
			}
		}
		return result;
	}

	/// <summary>
	/// Requires offsets 16 and 20 both to be 1, an enabled handle, and the value at offset 12 equal
	/// to 2, checked in that order. A failed check returns 0 with no ReportError and leaves
	/// *nLogCount unchanged.
	/// </summary>
	internal static unsafe int DeviceSetLogType(CDevice* p, int nTypeIndex, int* nLogCount)
	{
		int result;
		if (*(int*)((byte*)p + 16) != 1)
		{
			result = 0;
		}
		else if (*(int*)((byte*)p + 20) != 1)
		{
			result = 0;
		}
		else if (KMCom_IsEnabledHandle(*(int*)((byte*)p + 4)) != 1)
		{
			result = 0;
		}
		else if (*(int*)((byte*)p + 12) != 2)
		{
			result = 0;
		}
		else
		{
			// The count is stored before the -1 test, so on a device failure *nLogCount holds -1
			// alongside the 0 return.
			int logCount = KMCom_SetLogType(*(int*)((byte*)p + 4), nTypeIndex);
			*nLogCount = logCount;
			if (logCount == -1)
			{
				uint lastError = KMCom_GetLastError();
				// Each of these two error values gets its own ReportError code (9023, 9022); every other
				// error goes to 9021.
				if (lastError != 28402U)
				{
					if (lastError != 28404U)
					{
						ReportError(9021U, lastError, 0, 0);
					}
					else
					{
						ReportError(9022U, 28404U, 0, 0);
					}
				}
				else
				{
					ReportError(9023U, 28402U, 0, 0);
				}
				result = 0;
			}
			else
			{
				result = 1;
			}
		}
		return result;
	}

	/// <summary>
	/// nCount is checked first, so a zero or negative count returns 0 without touching the device;
	/// the remaining checks match DeviceSetLogType.
	/// </summary>
	internal static unsafe int DeviceDeleteLog(CDevice* p, int nCount)
	{
		int result;
		if (nCount <= 0)
		{
			result = 0;
		}
		else if (*(int*)((byte*)p + 16) != 1)
		{
			result = 0;
		}
		else if (*(int*)((byte*)p + 20) != 1)
		{
			result = 0;
		}
		else if (KMCom_IsEnabledHandle(*(int*)((byte*)p + 4)) != 1)
		{
			result = 0;
		}
		else if (*(int*)((byte*)p + 12) != 2)
		{
			result = 0;
		}
		else if (KMCom_DeleteLog(*(int*)((byte*)p + 4), nCount) != 1)
		{
			uint lastError = KMCom_GetLastError();
			// Errors map to distinct ReportError codes: 28402 to 9041, 28404 to 9040, 28410 to 9042, and
			// anything else to 9043.
			if (lastError != 28402U)
			{
				if (lastError != 28404U)
				{
					if (lastError != 28410U)
					{
						ReportError(9043U, lastError, 0, 0);
					}
					else
					{
						ReportError(9042U, 28410U, 0, 0);
					}
				}
				else
				{
					ReportError(9040U, 28404U, 0, 0);
				}
			}
			else
			{
				ReportError(9041U, 28402U, 0, 0);
			}
			result = 0;
		}
		else
		{
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// A major version of -1 reports 9029 and returns before the minor version is queried, leaving
	/// *nMinorVersion unchanged. A minor version of -1 reports 9030. Each output receives -1 when
	/// its own query fails.
	/// </summary>
	internal static unsafe int DeviceGetLogVersion(CDevice* p, int* nMajorVersion, int* nMinorVersion)
	{
		int result;
		if (*(int*)((byte*)p + 16) != 1)
		{
			result = 0;
		}
		else if (*(int*)((byte*)p + 20) != 1)
		{
			result = 0;
		}
		else if (KMCom_IsEnabledHandle(*(int*)((byte*)p + 4)) != 1)
		{
			result = 0;
		}
		else
		{
			int majorVersion = KMCom_GetLogMajorVersion(*(int*)((byte*)p + 4));
			*nMajorVersion = majorVersion;
			if (majorVersion == -1)
			{
				uint lastError = KMCom_GetLastError();
				ReportError(9029U, lastError, 0, 0);
				result = 0;
			}
			else
			{
				int minorVersion = KMCom_GetLogMinorVersion(*(int*)((byte*)p + 4));
				*nMinorVersion = minorVersion;
				if (minorVersion == -1)
				{
					uint lastError2 = KMCom_GetLastError();
					ReportError(9030U, lastError2, 0, 0);
					result = 0;
				}
				else
				{
					result = 1;
				}
			}
		}
		return result;
	}

	/// <summary>
	/// Rejects only the case where both output buffers are null, so either one alone may be null
	/// and is passed to KMCom_GetDeviceInfo as it is.
	/// </summary>
	internal static unsafe int DeviceGetDeviceInfo(CDevice* p, byte* pMacAddr, int nMacAddrSize, sbyte* pszDevID, int nDevIDSize)
	{
		int result;
		if (pMacAddr == null & pszDevID == null)
		{
			result = 0;
		}
		else if (*(int*)((byte*)p + 16) != 1)
		{
			result = 0;
		}
		else if (*(int*)((byte*)p + 20) != 1)
		{
			result = 0;
		}
		else if (KMCom_IsEnabledHandle(*(int*)((byte*)p + 4)) != 1)
		{
			result = 0;
		}
		else if (KMCom_GetDeviceInfo(*(int*)((byte*)p + 4), pMacAddr, nMacAddrSize, pszDevID, nDevIDSize) != 1)
		{
			uint lastError = KMCom_GetLastError();
			// Error 28402 reports 9031; every other error reports 9032.
			if (lastError != 28402U)
			{
				ReportError(9032U, lastError, 0, 0);
			}
			else
			{
				ReportError(9031U, 28402U, 0, 0);
			}
			result = 0;
		}
		else
		{
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// The connection checks run first. After they pass, only 0 and 1 are accepted for nOperation;
	/// any other value returns 0 before the device is called, and no error is reported.
	/// </summary>
	internal static unsafe int DeviceSetOperationOfHddFull(CDevice* p, int nOperation)
	{
		int result;
		if (*(int*)((byte*)p + 16) != 1)
		{
			result = 0;
		}
		else if (*(int*)((byte*)p + 20) != 1)
		{
			result = 0;
		}
		else if (KMCom_IsEnabledHandle(*(int*)((byte*)p + 4)) != 1)
		{
			result = 0;
		}
		else if (*(int*)((byte*)p + 12) != 2)
		{
			result = 0;
		}
		else
		{
			int operation;
			if (nOperation != 0)
			{
				if (nOperation != 1)
				{
					result = 0;
					return result;
				}
				operation = 1;
			}
			else
			{
				operation = 0;
			}
			if (KMCom_SetOperationofHDDFull(*(int*)((byte*)p + 4), operation) != 1)
			{
				uint lastError = KMCom_GetLastError();
				// Errors 28402, 28404 and 28412 report 9034, 9033 and 9044; anything else reports
				// 9035.
				if (lastError != 28402U)
				{
					if (lastError != 28404U)
					{
						if (lastError != 28412U)
						{
							ReportError(9035U, lastError, 0, 0);
						}
						else
						{
							ReportError(9044U, 28412U, 0, 0);
						}
					}
					else
					{
						ReportError(9033U, 28404U, 0, 0);
					}
				}
				else
				{
					ReportError(9034U, 28402U, 0, 0);
				}
				result = 0;
			}
			else
			{
				result = 1;
			}
		}
		return result;
	}

	internal static unsafe int cmo(CDevice* p, char* pszLocal)
	{
		return 0;
	}

	internal static unsafe int DeviceGetOpenApiConfig(CDevice* p, sbyte* pszDevAddr, int nTimeoutMS, int* bUseSsl, int* nPortNo, int* nPortNoSsl)
	{
		return 0;
	}

	internal static unsafe CDevice.CODE_OA DeviceConnectOpenApi(CDevice* p, sbyte* pszDevAddr, int nPortNo, int bUseSsl, char* pszAdminPassword, char* pszOpenApiUserName, char* pszOpenApiPassword, int* nJobLogMajorVer, int* nJobLogMinorVer, HWND__* hWndNotify)
	{
		return CDevice.CODE_OA.CODE_JLM_INVALID_USER;
	}

	internal static unsafe int DeviceDisconnectOpenApi(CDevice* p)
	{
		return 0;
	}

	internal static unsafe int cms(CDevice* p)
	{
		return 0;
	}

	internal static unsafe int cmt(CDevice* p, int* nMajorVer, int* nMinorVer)
	{
		return 0;
	}

	internal static unsafe int DeviceIsConnected(CDevice* p)
	{
		return 0;
	}

	internal static unsafe int DeviceOpenLogFile(CDevice* p, char* pszPath, int nLogType)
	{
		return 0;
	}

	internal static unsafe int DeviceCloseLogFile(CDevice* p)
	{
		return 0;
	}

	internal static unsafe int DeviceGetLogFileRecordSize(CDevice* p, int nLogType)
	{
		return 0;
	}

	internal static unsafe int DeviceReadLogFile(CDevice* p, int nCount, byte* pLogData, int nSize)
	{
		return 0;
	}

	internal static unsafe int DeviceGetCertificateInfo(CDevice* p, ATL.CStringT* strIssuer, ATL.CStringT* strSubject, ATL.CStringT* strNotBefore, ATL.CStringT* strNotAfter)
	{
		return 0;
	}

	internal static unsafe int cnd(CDevice* p, int* nMajorVersion, int* nMinorVersion)
	{
		return 0;
	}

	internal static unsafe int DeviceSetTimeout(CDevice* p, int nTimeout)
	{
		return 0;
	}

	internal static unsafe int cnl(CDonauDevice* p, int nComMode)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceConnect(CDonauDevice* p, sbyte* pszDevAddr, sbyte* pszMacAddr, int nPortNo, int nLoginMode, sbyte* pszPassword, int* bCanceled, HWND__* hWndNotify)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceDisconnect(CDonauDevice* p, int bLogout, int* pbSucceeded)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceGetServerType(CDonauDevice* p)
	{
		return -1;
	}

	internal static unsafe int DonauDeviceGetLogSize(CDonauDevice* p, int nTypeIndex, int* nRecordSize)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceSetLogType(CDonauDevice* p, int nTypeIndex, int* nLogCount)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceDeleteLog(CDonauDevice* p, int nCount)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceGetLogVersion(CDonauDevice* p, int* nMajorVersion, int* nMinorVersion)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceGetDeviceInfo(CDonauDevice* p, byte* pMacAddr, int nMacAddrSize, sbyte* pszDevID, int nDevIDSize)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceSetOperationOfHddFull(CDonauDevice* p, int nOperation)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceGetOperationOfHddFull(CDonauDevice* p, int* nOperation)
	{
		return 0;
	}

	internal static unsafe int cnx(CDonauDevice* p, int nType, void* pBuf, int nBufSize, int* nSize)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceSetTimeoutInfo(CDonauDevice* p, tagUTIL_TIMEOUTINFO ti)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceGetTimeoutInfo(CDonauDevice* p, tagUTIL_TIMEOUTINFO* ti)
	{
		return 0;
	}

	internal static unsafe int DonauDeviceGetOpenApiConfig(CDonauDevice* p, sbyte* pszDevAddr, int nTimeoutMS, int* bUseSsl, int* nPortNo, int* nPortNoSsl)
	{
		int result;
		// A null address returns 0 before any output is written.
		if (pszDevAddr == null)
		{
			result = 0;
		}
		else
		{
			*bUseSsl = 0;
			*nPortNo = -1;
			// The defaults written just above stay in place if the lookup fails, leaving *bUseSsl
			// at 0 and *nPortNo at -1, while *nPortNoSsl keeps the caller's value. The address is
			// read as an ANSI string.
			string devAddr = Marshal.PtrToStringAnsi(new IntPtr((void*)pszDevAddr));
			bool useSsl = false;
			int portNo = 0;
			int portNoSsl = 0;
			// The lookup runs on the JobLogManager held in the GCHandle slot at offset 68, and its
			// three out values are copied to the caller only when it returns true.
			if (!JobLogManagerGcRootGetTarget((JobLogManagerGcRoot*)((byte*)p + 68)).GetOpenApiConfig(devAddr, nTimeoutMS, ref useSsl, ref portNo, ref portNoSsl))
			{
				result = 0;
			}
			else
			{
				*bUseSsl = useSsl ? 1 : 0;
				*nPortNo = portNo;
				*nPortNoSsl = portNoSsl;
				result = 1;
			}
		}
		return result;
	}

	/// <summary>
	/// Returns 0 when offset 16 is not 1. It returns 1 without any change when offset 20 is
	/// anything but 1, so a second disconnect also succeeds. Otherwise it resets the connection
	/// state, including offset 36, where DonauDeviceSetTimeout stores milliseconds, which becomes
	/// -1.
	/// </summary>
	internal static unsafe int DonauDeviceDisconnectOpenApi(CDonauDevice* p)
	{
		int result;
		if (*(int*)((byte*)p + 16) != 1)
		{
			result = 0;
		}
		else if (*(int*)((byte*)p + 20) != 1)
		{
			result = 1;
		}
		else
		{
			*(int*)((byte*)p + 20) = 0;
			*(int*)((byte*)p + 36) = -1;
			// The four string slots are set to empty strings rather than freed, so their GCHandles
			// stay valid for later assignments.
			StringGcRootAssign((StringGcRoot*)((byte*)p + 48), "");
			StringGcRootAssign((StringGcRoot*)((byte*)p + 52), "");
			StringGcRootAssign((StringGcRoot*)((byte*)p + 56), "");
			StringGcRootAssign((StringGcRoot*)((byte*)p + 60), "");
			*(sbyte*)((byte*)p + 44) = 0;
			*(int*)((byte*)p + 40) = -1;
			*(int*)((byte*)p + 72) = 0;
			// The certificate is disposed before its slot is nulled, so its resources are released
			// now instead of waiting for collection once nothing refers to it.
			CertificateGcRoot* certificate = (CertificateGcRoot*)((byte*)p + 64);
			IDisposable disposable = CertificateGcRootGet(certificate) as IDisposable;
			if (disposable != null)
			{
				disposable.Dispose();
			}
			CertificateGcRootAssign(certificate, null);
			// These are static fields, shared by every instance rather than kept per device.
			agi = 0;
			agh = -1;
			agg = -1;
			agf = -1;
			*(int*)((byte*)p + 76) = 0;
			result = 1;
		}
		return result;
	}

	internal static unsafe int cof(CDonauDevice* p)
	{
		return 1;
	}

	internal static unsafe int cog(CDonauDevice* p, int* nMajorVer, int* nMinorVer)
	{
		*nMajorVer = 1;
		*nMinorVer = 0;
		return 1;
	}

	/// <summary>
	/// Returns the offset-20 flag directly; this is the same flag that DonauDeviceDisconnectOpenApi
	/// checks and clears.
	/// </summary>
	internal static unsafe int DonauDeviceIsConnected(CDonauDevice* p)
	{
		return *(int*)((byte*)p + 20);
	}

	internal static unsafe int DonauDeviceOpenLogFile(CDonauDevice* p, char* pszPath, int nLogType)
	{
		int result;
		// A null path or a path that dwe does not accept returns 0 before anything is opened.
		if (pszPath == null)
		{
			result = 0;
		}
		else if (dwe(pszPath) != 1)
		{
			result = 0;
		}
		else
		{
			int readerLogType;
			// Log type 0, 1 or 2 maps to reader type 1, 2 or 3. Any other value becomes -1 and is
			// still passed to KMLR_Open.
			if (nLogType != 0)
			{
				if (nLogType != 1)
				{
					if (nLogType != 2)
					{
						readerLogType = -1;
					}
					else
					{
						readerLogType = 3;
					}
				}
				else
				{
					readerLogType = 2;
				}
			}
			else
			{
				readerLogType = 1;
			}
			if (KMLR_Open(pszPath, readerLogType) != 1)
			{
				uint lastError = KMLR_GetLastError();
				ReportError(9089U, lastError, 0, 0);
				result = 0;
			}
			else
			{
				// The converter is initialized with the string at offset 88. If that fails, the
				// reader that was just opened is closed again, so a failed open does not leave
				// KMLR open while offset 80 still reads 0.
				if (KMBC_Initialize(0U, SimpleStringGetString((ATL.CSimpleStringT*)((byte*)p + 88))) != 1)
				{
					uint lastError2 = KMBC_GetLastError();
					ReportError(9089U, lastError2, 0, 0);
					KMLR_Close();
					result = 0;
				}
				else
				{
					*(int*)((byte*)p + 80) = 1;
					*(int*)((byte*)p + 84) = nLogType;
					// Offset 80 set to 1 marks the file as open, and offset 84 keeps the caller's
					// nLogType rather than the mapped value. The read, record-size and close
					// methods check offset 80, and reading uses offset 84.
					result = 1;
				}
			}
		}
		return result;
	}

	/// <summary>
	/// Closes the reader and then uninitializes the converter; a failure in either reports 9090. If
	/// KMLR_Close fails, the converter is still uninitialized, but offsets 80 and 84 are reset to 0
	/// and -1 only when both steps succeed.
	/// </summary>
	internal static unsafe int DonauDeviceCloseLogFile(CDonauDevice* p)
	{
		int result;
		if (*(int*)((byte*)p + 80) != 1)
		{
			result = 0;
		}
		else if (KMLR_Close() != 1)
		{
			uint lastError = KMLR_GetLastError();
			ReportError(9090U, lastError, 0, 0);
			KMBC_Uninitialize();
			result = 0;
		}
		else if (KMBC_Uninitialize() != 1)
		{
			uint lastError2 = KMBC_GetLastError();
			ReportError(9090U, lastError2, 0, 0);
			result = 0;
		}
		else
		{
			*(int*)((byte*)p + 80) = 0;
			*(int*)((byte*)p + 84) = -1;
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// Returns 0 when no file is open, -1 when the reader gives a size of 0 or less, and the
	/// positive size otherwise. nLogType is mapped as in DonauDeviceOpenLogFile and is not compared
	/// with the type the file was opened with.
	/// </summary>
	internal static unsafe int DonauDeviceGetLogFileRecordSize(CDonauDevice* p, int nLogType)
	{
		int result;
		if (*(int*)((byte*)p + 80) != 1)
		{
			result = 0;
		}
		else
		{
			int readerLogType;
			if (nLogType != 0)
			{
				if (nLogType != 1)
				{
					if (nLogType != 2)
					{
						readerLogType = -1;
					}
					else
					{
						readerLogType = 3;
					}
				}
				else
				{
					readerLogType = 2;
				}
			}
			else
			{
				readerLogType = 1;
			}
			int recordSize = KMLR_GetLogRecSize(readerLogType);
			if (recordSize <= 0)
			{
				uint lastError = KMLR_GetLastError();
				ReportError(9091U, lastError, 0, 0);
				result = -1;
			}
			else
			{
				result = recordSize;
			}
		}
		return result;
	}

	/// <summary>
	/// Returns 0 if no file is open or if nCount, pLogData or nSize is invalid, -1 if the read
	/// fails, and otherwise the number of records read, after they are converted in place. For
	/// example, if KMLR_Read returns 7 for an nCount of 10, KMBC_Convert(type, 7, pLogData, nSize)
	/// runs and the result is 7.
	/// </summary>
	internal static unsafe int DonauDeviceReadLogFile(CDonauDevice* p, int nCount, byte* pLogData, int nSize)
	{
		int result;
		if (*(int*)((byte*)p + 80) != 1)
		{
			result = 0;
		}
		else if (nCount > 0 & pLogData != null & nSize > 0)
		{
			int readCount = KMLR_Read(nCount, pLogData, nSize);
			if (readCount < 0)
			{
				uint lastError = KMLR_GetLastError();
				ReportError(9092U, lastError, 0, 0);
				result = -1;
			}
			else
			{
				// The conversion type comes from the nLogType stored at open time, not from a
				// parameter. A stored value outside 0 to 2 returns 0 even though records were
				// already read into pLogData.
				int nLogType = *(int*)((byte*)p + 84);
				int converterLogType;
				if (nLogType != 0)
				{
					if (nLogType != 1)
					{
						if (nLogType != 2)
						{
							result = 0;
							return result;
						}
						converterLogType = 3;
					}
					else
					{
						converterLogType = 2;
					}
				}
				else
				{
					converterLogType = 1;
				}
				if (KMBC_Convert(converterLogType, readCount, pLogData, nSize) != 1)
				{
					uint lastError2 = KMBC_GetLastError();
					ReportError(9092U, lastError2, 0, 0);
					result = 0;
				}
				else
				{
					result = readCount;
				}
			}
		}
		else
		{
			result = 0;
		}
		return result;
	}

	/// <summary>
	/// nTimeout is taken in seconds and stored in milliseconds at offset 36, so 30 becomes 30000.
	/// The multiplication is unchecked, so values above 2147483 wrap. The method always returns 1.
	/// </summary>
	internal static unsafe int DonauDeviceSetTimeout(CDonauDevice* p, int nTimeout)
	{
		*(int*)((byte*)p + 36) = nTimeout * 1000;
		return 1;
	}

	internal static unsafe uint DonauDeviceThreadProc(void* pParam)
	{
		// The thread parameter is cast back to the CDonauDevice it was created with, and
		// DonauDeviceRunThread's result becomes the thread's exit code.
		return DonauDeviceRunThread((CDonauDevice*)pParam);
	}

	internal static unsafe int DeviceManagerSetSearchMIBList(CDeviceManager* p, CSearchMIBList* pSrchMIBList)
	{
		int result;
		// A null list returns 0 and keeps any earlier list. Otherwise the pointer is stored as a
		// 32-bit int at offset 12, where a value of 0 means no list has been set.
		if (pSrchMIBList == null)
		{
			result = 0;
		}
		else
		{
			*(int*)((byte*)p + 12) = (int)pSrchMIBList;
			result = 1;
		}
		return result;
	}

	internal static unsafe int cpc(CDeviceManager* p)
	{
		return 1;
	}

	internal static unsafe int DeviceManagerConnect(CDeviceManager* p, sbyte* pszDevAddr, sbyte* pszMacAddr, int nComMode, int nPortNo, tagUTIL_TIMEOUTINFO* ti, int* bCanceled, CDevice** ppDev, HWND__* hWndNotify)
	{
		// The notify window is kept in a static field before the call to the shorter DeviceManagerConnect overload,
		// so later notifications go to the most recent caller's window.
		g_hWndDeviceManagerNotify = hWndNotify;
		return DeviceManagerConnect(p, pszDevAddr, pszMacAddr, nComMode, nPortNo, ti, bCanceled, ppDev);
	}

	internal static unsafe int DeviceManagerSetTrace(CDeviceManager* p, int bTrace)
	{
		*(int*)((byte*)p + 8) = bTrace;
		return 1;
	}

	internal static unsafe int DeviceManagerFindSysObjectId(CDeviceManager* p, sbyte* pszSysObjectID)
	{
		int result;
		if (pszSysObjectID == null)
		{
			result = 0;
		}
		else
		{
			// Returns 0 for a null OID or when no list has been set; otherwise the result of
			// SearchMIBListFindSysObjectId is returned unchanged.
			uint searchMIBList = (uint)(*(int*)((byte*)p + 12));
			if (searchMIBList == 0U)
			{
				result = 0;
			}
			else
			{
				result = SearchMIBListFindSysObjectId(searchMIBList, pszSysObjectID);
			}
		}
		return result;
	}

	/// <summary>
	/// Each slot holds a GCHandle as a 32-bit int. The GcRoot helpers allocate it with a null target,
	/// set or read the target, and free it and zero the slot. Slots must be allocated before any
	/// get or set call, and freed only once.
	/// </summary>
	[SecuritySafeCritical]
	[DebuggerStepThrough]
	internal static unsafe StringGcRoot* StringGcRootConstruct(StringGcRoot* p)
	{
		IntPtr handlePtr = (IntPtr)GCHandle.Alloc(null);
		*(int*)p = handlePtr.ToInt32();
		return p;
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static unsafe void StringGcRootDestruct(StringGcRoot* p)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		handle.Free();
		*(int*)p = 0;
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static unsafe StringGcRoot* StringGcRootAssign(StringGcRoot* p, string value)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		// Assigning replaces the target of the existing handle without allocating a new one, so
		// the previous string is no longer kept reachable through this slot.
		handle.Target = value;
		return p;
	}

	[SecuritySafeCritical]
	internal static unsafe string StringGcRootGet(StringGcRoot* p)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		// Returns null until a string is assigned, because the handle starts with a null target.
		return (string)handle.Target;
	}

	[SecuritySafeCritical]
	[DebuggerStepThrough]
	internal static unsafe CertificateGcRoot* CertificateGcRootConstruct(CertificateGcRoot* p)
	{
		IntPtr handlePtr = (IntPtr)GCHandle.Alloc(null);
		*(int*)p = handlePtr.ToInt32();
		return p;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe void CertificateGcRootDestruct(CertificateGcRoot* p)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		handle.Free();
		*(int*)p = 0;
	}

	[DebuggerStepThrough]
	[SecurityCritical]
	internal static unsafe CertificateGcRoot* CertificateGcRootAssign(CertificateGcRoot* p, X509Certificate value)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		handle.Target = value;
		return p;
	}

	[SecuritySafeCritical]
	internal static unsafe X509Certificate CertificateGcRootGet(CertificateGcRoot* p)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		return (X509Certificate)handle.Target;
	}

	/// <summary>
	/// Same read as CertificateGcRootGet; both return the current target cast to X509Certificate.
	/// </summary>
	[SecuritySafeCritical]
	internal static unsafe X509Certificate CertificateGcRootGetTarget(CertificateGcRoot* p)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		return (X509Certificate)handle.Target;
	}

	[DebuggerStepThrough]
	[SecuritySafeCritical]
	internal static unsafe JobLogManagerGcRoot* JobLogManagerGcRootConstruct(JobLogManagerGcRoot* p)
	{
		IntPtr handlePtr = (IntPtr)GCHandle.Alloc(null);
		*(int*)p = handlePtr.ToInt32();
		return p;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe void JobLogManagerGcRootDestruct(JobLogManagerGcRoot* p)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		handle.Free();
		*(int*)p = 0;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe JobLogManagerGcRoot* JobLogManagerGcRootAssign(JobLogManagerGcRoot* p, JobLogManager value)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		handle.Target = value;
		return p;
	}

	[SecuritySafeCritical]
	internal static unsafe JobLogManager JobLogManagerGcRootGet(JobLogManagerGcRoot* p)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		return (JobLogManager)handle.Target;
	}

	/// <summary>
	/// Same read as JobLogManagerGcRootGet; both cast the current target to JobLogManager.
	/// </summary>
	[SecuritySafeCritical]
	internal static unsafe JobLogManager JobLogManagerGcRootGetTarget(JobLogManagerGcRoot* p)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		return (JobLogManager)handle.Target;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal static unsafe void StopwatchGcRootDestruct(StopwatchGcRoot* p)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		handle.Free();
		*(int*)p = 0;
	}

	[SecuritySafeCritical]
	internal static unsafe Stopwatch StopwatchGcRootGet(StopwatchGcRoot* p)
	{
		IntPtr handlePtr = new IntPtr(*(int*)p);
		GCHandle handle = (GCHandle)handlePtr;
		// Returns the Stopwatch held by the slot's handle, or null if its target is null.
		return (Stopwatch)handle.Target;
	}

	internal static unsafe void MfpPassDlgDoDataExchange(CMfpPassDlg* p, CDataExchange* pDX)
	{
		// Binds five CString members at offsets 156 to 172, the check state at offset 176, and
		// control wrappers at offsets 184, 300, 420 and 536 to their control IDs. The texts for
		// IDs 1079 and 1060 are limited to 64 characters, and each DDV_MaxChars follows its own
		// DDX_Text, as MFC validation requires.
		DDX_Text(pDX, 1149, (ATL.CStringT*)((byte*)p + 156));
		DDX_Text(pDX, 1065, (ATL.CStringT*)((byte*)p + 160));
		DDX_Text(pDX, 1004, (ATL.CStringT*)((byte*)p + 164));
		ATL.CStringT* firstLimitedText = (ATL.CStringT*)((byte*)p + 168);
		DDX_Text(pDX, 1079, firstLimitedText);
		DDV_MaxChars(pDX, firstLimitedText, 64);
		DDX_Text(pDX, 1003, (ATL.CStringT*)((byte*)p + 172));
		DDX_Check(pDX, 1063, (int*)((byte*)p + 176));
		DDX_Control(pDX, 1063, (CWnd*)((byte*)p + 184));
		DDX_Control(pDX, 1079, (CWnd*)((byte*)p + 300));
		ATL.CStringT* secondLimitedText = (ATL.CStringT*)((byte*)p + 416);
		DDX_Text(pDX, 1060, secondLimitedText);
		DDV_MaxChars(pDX, secondLimitedText, 64);
		DDX_Control(pDX, 1060, (CWnd*)((byte*)p + 420));
		DDX_Control(pDX, 1239, (CWnd*)((byte*)p + 536));
	}

	internal static unsafe AFX_MSGMAP* MfpPassDlgGetMessageMap(CMfpPassDlg* p)
	{
		return MfpPassDlgGetThisMessageMap();
	}

	/// <summary>
	/// Both dependent controls start disabled. MfpPassDlgOnClickedCheck enables them only when the offset-216 window
	/// answers message 240 with 1.
	/// </summary>
	internal static unsafe int MfpPassDlgOnInitDialog(CMfpPassDlg* p)
	{
		DialogOnInitDialog((CDialog*)p);
		WndEnableWindow((CWnd*)((byte*)p + 536), 0);
		WndEnableWindow((CWnd*)((byte*)p + 420), 0);
		return 1;
	}

	internal static unsafe void MfpPassDlgOnClickedCheck(CMfpPassDlg* p)
	{
		// Message 240 goes to the handle at offset 216, which is 32 bytes into the ID-1063 control
		// wrapper at offset 184. A reply of 1 enables the controls at offsets 536 and 420, and any
		// other reply disables them.
		if (SendMessageW(*(int*)((byte*)p + 216), 240U, 0U, 0) != 1)
		{
			WndEnableWindow((CWnd*)((byte*)p + 536), 0);
			WndEnableWindow((CWnd*)((byte*)p + 420), 0);
		}
		else
		{
			WndEnableWindow((CWnd*)((byte*)p + 536), 1);
			WndEnableWindow((CWnd*)((byte*)p + 420), 1);
		}
	}

	internal static unsafe CRuntimeClass* LogDeleteDlgGetBaseClass()
	{
		return BaseDialogGetThisClass();
	}

	internal static unsafe void LogDeleteDlgDoDataExchange(CLogDeleteDlg* p, CDataExchange* pDX)
	{
		DDX_Control(pDX, 1021, (CWnd*)((byte*)p + 204));
		DDX_Control(pDX, 1032, (CWnd*)((byte*)p + 320));
		DDX_Control(pDX, 1024, (CWnd*)((byte*)p + 436));
		DDX_Control(pDX, 1026, (CWnd*)((byte*)p + 552));
		DDX_Control(pDX, 1022, (CWnd*)((byte*)p + 668));
		DDX_Control(pDX, 1025, (CWnd*)((byte*)p + 784));
		DDX_Control(pDX, 1031, (CWnd*)((byte*)p + 900));
	}

	internal static unsafe AFX_MSGMAP* LogDeleteDlgGetMessageMap(CLogDeleteDlg* p)
	{
		return LogDeleteDlgGetThisMessageMap();
	}

	internal static unsafe void cqt(CLogDeleteDlg* p)
	{
		// UpdateControls first recomputes the range and control states, then UpdateData with 0
		// moves member values into the controls. cqu below does the same two steps.
		LogDeleteDlgUpdateControls(p);
		WndUpdateData((CWnd*)p, 0);
	}

	internal static unsafe void cqu(CLogDeleteDlg* p)
	{
		LogDeleteDlgUpdateControls(p);
		WndUpdateData((CWnd*)p, 0);
	}

	internal static unsafe void LogDeleteDlgOnHelp(CLogDeleteDlg* p)
	{
		BaseDialogOnHelp((CBaseDialog*)p);
	}

	internal static unsafe int LogDeleteDlgGetRange(CLogDeleteDlg* p, int* A_0, int* A_1)
	{
		int result;
		// Copies the range stored at offsets 180 and 184 and fails only when an output pointer is
		// null.
		if (A_0 != null & A_1 != null)
		{
			*A_0 = *(int*)((byte*)p + 180);
			*A_1 = *(int*)((byte*)p + 184);
			result = 1;
		}
		else
		{
			result = 0;
		}
		return result;
	}

	internal static unsafe int LogDeleteDlgUpdateControls(CLogDeleteDlg* p)
	{
		int result;
		// Returns 0 until the dialog's window handle at offset 32 is a valid window.
		if (IsWindow(*(int*)((byte*)p + 32)) == 0)
		{
			result = 0;
		}
		else
		{
			// Each state is read from the handle 32 bytes into a control wrapper: offset 352
			// belongs to the control at 320 and offset 236 to the control at 204. The current
			// range at offsets 172 and 176 then starts from the values at 180 and 184.
			int fromChecked = (SendMessageW(*(int*)((byte*)p + 352), 327U, 0U, 0) == 0) ? 0 : 1;
			int toChecked = (SendMessageW(*(int*)((byte*)p + 236), 327U, 0U, 0) == 0) ? 0 : 1;
			cre(p);
			*(int*)((byte*)p + 172) = *(int*)((byte*)p + 180);
			*(int*)((byte*)p + 176) = *(int*)((byte*)p + 184);
			// When fromChecked is 0, the pickers at offsets 668 and 784 are disabled and the start
			// of the range falls back to the lower limit at offset 164. toChecked does the same
			// for offsets 436 and 552 and the upper limit at offset 168. For example, with limits
			// 100 to 200, a stored range of 120 to 150 and toChecked 0, the range becomes 120 to
			// 200.
			if (fromChecked == 0)
			{
				WndEnableWindow((CWnd*)((byte*)p + 668), 0);
				WndEnableWindow((CWnd*)((byte*)p + 784), 0);
				*(int*)((byte*)p + 172) = *(int*)((byte*)p + 164);
			}
			else
			{
				WndEnableWindow((CWnd*)((byte*)p + 668), 1);
				WndEnableWindow((CWnd*)((byte*)p + 784), 1);
			}
			if (toChecked == 0)
			{
				WndEnableWindow((CWnd*)((byte*)p + 436), 0);
				WndEnableWindow((CWnd*)((byte*)p + 552), 0);
				*(int*)((byte*)p + 176) = *(int*)((byte*)p + 168);
			}
			else
			{
				WndEnableWindow((CWnd*)((byte*)p + 436), 1);
				WndEnableWindow((CWnd*)((byte*)p + 552), 1);
			}
			// The recomputed range is pushed into the pickers, and then the dialog is repainted.
			LogDeleteDlgSetDateTimeCtrls(p);
			UpdateWindow(*(int*)((byte*)p + 32));
			result = 1;
		}
		return result;
	}

	internal static unsafe int LogDeleteDlgSetRange(CLogDeleteDlg* p, int A_0, int A_1)
	{
		int result;
		// Accepts a range only when both ends lie within the limits at offsets 164 and 168. With
		// limits 100 to 200, (150, 180) stores 150 and 180 at offsets 172/176 and 196/200 and
		// returns 1. (50, 180) resets 172/176 to 100/200 and returns 0. (150, 250) or (150, 90)
		// returns 0 and changes nothing.
		int toTime = *(int*)((byte*)p + 168);
		if (A_1 <= toTime)
		{
			int fromTime = *(int*)((byte*)p + 164);
			if (A_1 >= fromTime)
			{
				if (A_0 <= toTime && A_0 >= fromTime)
				{
					*(int*)((byte*)p + 172) = A_0;
					*(int*)((byte*)p + 176) = A_1;
					*(int*)((byte*)p + 196) = A_0;
					*(int*)((byte*)p + 200) = A_1;
					result = 1;
				}
				else
				{
					*(int*)((byte*)p + 172) = fromTime;
					*(int*)((byte*)p + 176) = toTime;
					result = 0;
				}
			}
			else
			{
				result = 0;
			}
		}
		else
		{
			result = 0;
		}
		return result;
	}

	/// <summary>
	/// These limits are what SetRange checks against, what UpdateControls falls back to, and what
	/// SetDateTimeCtrls requires the current range to stay within.
	/// </summary>
	internal static unsafe int LogDeleteDlgSetRangeLimit(CLogDeleteDlg* p, int A_0, int A_1)
	{
		*(int*)((byte*)p + 164) = A_0;
		*(int*)((byte*)p + 168) = A_1;
		return 1;
	}

	internal static unsafe int LogDeleteDlgSetPart(CLogDeleteDlg* p, int bSetPart)
	{
		*(int*)((byte*)p + 192) = bSetPart;
		return 1;
	}

	internal static unsafe int LogDeleteDlgSetDateTimeCtrls(CLogDeleteDlg* p)
	{
		int result;
		// Returns 0 unless the start is at or above the lower limit and the end is at or below the
		// upper limit. Only these two bounds are compared.
		if (*(int*)((byte*)p + 172) >= *(int*)((byte*)p + 164) && *(int*)((byte*)p + 176) <= *(int*)((byte*)p + 168))
		{
			// Each int time is sign-extended into the 64-bit value of a heap CTime. If the second
			// allocation fails, the first CTime is deleted before returning.
			ATL.CTime* fromTime = (ATL.CTime*)@new(8U);
			if (fromTime != null)
			{
				*(long*)fromTime = *(int*)((byte*)p + 172);
			}
			else
			{
				result = 0;
				return result;
			}
			ATL.CTime* toTime = (ATL.CTime*)@new(8U);
			if (toTime != null)
			{
				*(long*)toTime = *(int*)((byte*)p + 176);
			}
			else
			{
				delete((void*)fromTime);
				result = 0;
				return result;
			}
			// Both start pickers receive the start time and both end pickers the end time. The two
			// CTimes are deleted afterwards.
			DateTimeCtrlSetTime((CDateTimeCtrl*)((byte*)p + 668), fromTime);
			DateTimeCtrlSetTime((CDateTimeCtrl*)((byte*)p + 784), fromTime);
			DateTimeCtrlSetTime((CDateTimeCtrl*)((byte*)p + 436), toTime);
			DateTimeCtrlSetTime((CDateTimeCtrl*)((byte*)p + 552), toTime);
			delete((void*)fromTime);
			delete((void*)toTime);
			result = 1;
		}
		else
		{
			result = 0;
		}
		return result;
	}

	internal static unsafe CRuntimeClass* LogDetailDlgGetBaseClass()
	{
		return BaseDialogGetThisClass();
	}

	internal static unsafe void LogDetailDlgDoDataExchange(CLogDetailDlg* p, CDataExchange* pDX)
	{
		DDX_Control(pDX, 2, (CWnd*)((byte*)p + 3140));
		DDX_Control(pDX, 1011, (CWnd*)((byte*)p + 3256));
		DDX_Control(pDX, 1012, (CWnd*)((byte*)p + 1212));
		DDX_Control(pDX, 1052, (CWnd*)((byte*)p + 2176));
		DDX_Control(pDX, 1050, (CWnd*)((byte*)p + 248));
		DDX_Control(pDX, 1051, (CWnd*)((byte*)p + 3372));
	}

	internal static unsafe AFX_MSGMAP* LogDetailDlgGetMessageMap(CLogDetailDlg* p)
	{
		return LogDetailDlgGetThisMessageMap();
	}

	internal static unsafe void LogDetailDlgOnGetMinMaxInfo(CLogDetailDlg* p, tagMINMAXINFO* lpMMI)
	{
		*(int*)((byte*)lpMMI + 24) = *(int*)((byte*)p + 212);
		*(int*)((byte*)lpMMI + 28) = *(int*)((byte*)p + 216);
		WndDefault((CWnd*)p);
	}

	internal static unsafe int LogDetailDlgSetItems(CLogDetailDlg* p, CStringArray* aItem, CStringArray* aContent)
	{
		// When csh returns 0, the list control at offset 3372 is rebuilt: message 4105 goes to its
		// handle at offset 3404, and then one row per aItem string is inserted at index i. The
		// content loop runs in either case and writes aContent[j] into column 1 of row j. The
		// method always returns 1.
		if (csh(p, aItem) == 0)
		{
			SendMessageW(*(int*)((byte*)p + 3404), 4105U, 0U, 0);
			int i = 0;
			// A CStringArray keeps its data pointer at offset 4 and its count at offset 8, with
			// 4-byte elements. The count is re-read after every insert, and the index check throws
			// through AfxThrowInvalidArgException, as CArray element access does.
			int itemCount = *(int*)((byte*)aItem + 8);
			while (i < itemCount)
			{
				if (i < 0 || i >= itemCount)
				{
					AfxThrowInvalidArgException();
					break;
				}
				char* itemText = SimpleStringGetString((ATL.CSimpleStringT*)(i * 4 + *(int*)((byte*)aItem + 4)));
				ListCtrlInsertItem((CListCtrl*)((byte*)p + 3372), 1U, i, itemText, 0U, 0U, 0, 0);
				i++;
				itemCount = *(int*)((byte*)aItem + 8);
			}
		}
		int j = 0;
		int contentCount = *(int*)((byte*)aContent + 8);
		while (j < contentCount)
		{
			if (j < 0 || j >= contentCount)
			{
				AfxThrowInvalidArgException();
				break;
			}
			ListCtrlSetItemText((CListCtrl*)((byte*)p + 3372), j, 1, SimpleStringGetString((ATL.CSimpleStringT*)(j * 4 + *(int*)((byte*)aContent + 4))));
			j++;
			contentCount = *(int*)((byte*)aContent + 8);
		}
		int result = 1;
		return result;
	}
}
