/*
 * Runs each JobLogManager job against a Device.exe process that a test starts on the loopback
 * address 127.0.0.11. The using blocks quit the process when each test ends. Connect repeats what
 * a caller does before any job. It reads the OpenAPI configuration with GetOpenApiConfig, hands
 * address, port and SSL flag to SetMfpInfo, then calls Initialize. Arguments to Device.exe select
 * the ports, admin password, log version and number of job logs each test expects back.
 */
using System;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using DRADEVIO.bt.psda.Plugin.LMU.OpenAPI;
using Tests;
using Xunit;

namespace OpenAPI.Tests
{
	/// <summary>
	/// Each JobLogManager job through OpenAPICom and the SDK replacement, against the device
	/// stand-in started for the test.
	/// </summary>
	public class JobLogManagerTests
	{
		/// <summary>The tests' loopback address, where the device stand-in listens.</summary>
		private const string ADDRESS = "127.0.0.11";
		private const string USER = "openapi";
		private const string PASSWORD = "openapi00";
		private const string ADMIN = "admin00";
		/// <summary>
		/// The timeout in milliseconds for each request to Device.exe.
		/// </summary>
		private const int TIMEOUT_MS = 5000;

		/// <summary>Reads the OpenAPI configuration and negotiates the versions, as a caller does.</summary>
		private static JobLogManager Connect()
		{
			JobLogManager manager = new JobLogManager();
			// SSL and the ports start with values the device does not report, so the asserts below
			// show GetOpenApiConfig wrote them.
			bool bSsl = true;
			int nPort = 0;
			int nSslPort = 0;
			Assert.True(manager.GetOpenApiConfig(ADDRESS, TIMEOUT_MS, ref bSsl, ref nPort, ref nSslPort));
			Assert.True(manager.SetMfpInfo(ADDRESS, nPort, bSsl, TIMEOUT_MS));
			Assert.Equal(LogManageErrorCode.Success, manager.Initialize());
			return manager;
		}

		[Fact]
		public void GetOpenApiConfig_And_Initialize_ReadTheCapabilityDocument()
		{
			// Device.exe listens on 9190 and 9191, and these ports must come back from the
			// configuration read.
			using (new DeviceProcess(ADDRESS, "--openapiport 9190 --openapisslport 9191"))
			{
				JobLogManager manager = new JobLogManager();
				bool bSsl = true;
				int nPort = 0;
				int nSslPort = 0;
				Assert.True(manager.GetOpenApiConfig(ADDRESS, TIMEOUT_MS, ref bSsl, ref nPort, ref nSslPort));
				Assert.False(bSsl);
				Assert.Equal(9190, nPort);
				Assert.Equal(9191, nSslPort);
				manager.SetMfpInfo(ADDRESS, nPort, bSsl, TIMEOUT_MS);
				Assert.Equal(LogManageErrorCode.Success, manager.Initialize());
			}
		}

		[Fact]
		public void TestAuthentication_SucceedsAndMapsWrongPasswords()
		{
			// Markup characters in the admin password go into the Login request escaped.
			const string MARKUP_ADMIN = "a<&>b";
			// The quotes keep the password one argument; its markup characters must survive into
			// the Login request.
			using (new DeviceProcess(ADDRESS, "--adminpass \"" + MARKUP_ADMIN + "\""))
			{
				JobLogManager manager = Connect();
				X509Certificate cert = null;
				// Over plain HTTP no certificate is recorded, so cert stays null.
				Assert.Equal(LogManageErrorCode.Success, manager.TestAuthentication(USER, PASSWORD, MARKUP_ADMIN, ref cert));
				Assert.Null(cert);
				// A wrong admin password maps to AdminAuthFailure; a wrong OpenAPI password maps
				// to OpenAPIAuthFailure.
				Assert.Equal(LogManageErrorCode.AdminAuthFailure, manager.TestAuthentication(USER, PASSWORD, "wrong", ref cert));
				Assert.Equal(LogManageErrorCode.OpenAPIAuthFailure, manager.TestAuthentication(USER, "wrong", MARKUP_ADMIN, ref cert));
			}
		}

		[Fact]
		public void SetApplication_SearchJobApp_DeleteApplications_Register()
		{
			using (new DeviceProcess(ADDRESS, ""))
			{
				JobLogManager manager = Connect();
				// Both flags start true, so the false after the first search shows it was written.
				bool bExist = true;
				bool bOwner = true;
				Assert.Equal(LogManageErrorCode.Success, manager.SearchJobApp(USER, PASSWORD, ref bExist, ref bOwner));
				Assert.False(bExist);

				Assert.Equal(LogManageErrorCode.Success, manager.SetApplication(USER, PASSWORD, ADMIN));
				Assert.Equal(LogManageErrorCode.Success, manager.SearchJobApp(USER, PASSWORD, ref bExist, ref bOwner));
				Assert.True(bExist);
				Assert.True(bOwner);
				// A second call finds its own registration and keeps it.
				Assert.Equal(LogManageErrorCode.Success, manager.SetApplication(USER, PASSWORD, ADMIN));

				Assert.Equal(LogManageErrorCode.Success, manager.DeleteApplications(USER, PASSWORD, ADMIN));
				Assert.Equal(LogManageErrorCode.Success, manager.SearchJobApp(USER, PASSWORD, ref bExist, ref bOwner));
				Assert.False(bExist);
				Assert.False(bOwner);
			}
		}

		[Fact]
		public void SetDeviceSetting_GetDeviceSetting_RoundTrip()
		{
			using (new DeviceProcess(ADDRESS, ""))
			{
				JobLogManager manager = Connect();
				// The values written are true, 2, false, true, false. The locals below start with
				// other values, so each assert shows a value read back.
				Assert.Equal(LogManageErrorCode.Success, manager.SetDeviceSetting(USER, PASSWORD, ADMIN, true, 2, false, true, false));
				bool bLog = false;
				int nOperation = 0;
				bool bTotal = true;
				bool bAccount = false;
				bool bAudit = true;
				Assert.Equal(LogManageErrorCode.Success,
					manager.GetDeviceSetting(USER, PASSWORD, ADMIN, ref bLog, ref nOperation, ref bTotal, ref bAccount, ref bAudit));
				Assert.True(bLog);
				Assert.Equal(2, nOperation);
				Assert.False(bTotal);
				Assert.True(bAccount);
				Assert.False(bAudit);
			}
		}

		[Fact]
		public void GetJobLogVersion_ReadsTheDeviceInformation()
		{
			using (new DeviceProcess(ADDRESS, "--logmajor 2 --logminor 3"))
			{
				JobLogManager manager = Connect();
				int nMajor = 0;
				int nMinor = 0;
				Assert.Equal(LogManageErrorCode.Success, manager.GetJobLogVersion(USER, PASSWORD, ref nMajor, ref nMinor));
				Assert.Equal(2, nMajor);
				Assert.Equal(3, nMinor);
			}
		}

		[Fact]
		public void GetLogFile_CreatesAndDownloads_ThenNotifyGotLogFile()
		{
			// A folder of its own, deleted in finally even when an assert fails.
			string sDir = Path.Combine(Path.GetTempPath(), "openapi-tests-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(sDir);
			try
			{
				using (new DeviceProcess(ADDRESS, "--joblogs 3"))
				{
					JobLogManager manager = Connect();
					Assert.Equal(LogManageErrorCode.Success, manager.SetApplication(USER, PASSWORD, ADMIN));
					bool bCreating = true;
					X509Certificate cert = null;
					Assert.Equal(LogManageErrorCode.Success, manager.IsLogFileCreating(USER, PASSWORD, ref bCreating, ref cert));
					Assert.False(bCreating);

					string sPath = Path.Combine(sDir, "joblog.csv");
					// Starting at -1 shows that the progress callback received the final value
					// 100.
					int nLastCreate = -1;
					Assert.Equal(LogManageErrorCode.Success, manager.GetLogFile(USER, PASSWORD, ADMIN, sPath, 100,
						nProgress => { nLastCreate = nProgress; return true; }, null));
					Assert.Equal(100, nLastCreate);
					string[] asLines = File.ReadAllLines(sPath);
					// With --joblogs 3 the file has four lines, and the last begins with "3,".
					Assert.Equal(4, asLines.Length);
					Assert.StartsWith("3,", asLines[3]);

					Assert.Equal(LogManageErrorCode.Success, manager.NotifyGotLogFile(USER, PASSWORD, ADMIN));
					// The handed-over records have left the device.
					Assert.Equal(LogManageErrorCode.NoLogRecord,
						manager.GetLogFile(USER, PASSWORD, ADMIN, Path.Combine(sDir, "again.csv"), 100, null, null));
				}
			}
			finally
			{
				Directory.Delete(sDir, true);
			}
		}

		[Fact]
		public void GetLogFile_WithoutJobLog_GivesNoLogRecord()
		{
			// The file must not be created when the device has no records.
			string sDir = Path.GetTempPath();
			using (new DeviceProcess(ADDRESS, "--joblogs 0"))
			{
				JobLogManager manager = Connect();
				Assert.Equal(LogManageErrorCode.Success, manager.SetApplication(USER, PASSWORD, ADMIN));
				string sPath = Path.Combine(sDir, "openapi-tests-" + Guid.NewGuid().ToString("N") + ".csv");
				Assert.Equal(LogManageErrorCode.NoLogRecord, manager.GetLogFile(USER, PASSWORD, ADMIN, sPath, 100, null, null));
				Assert.False(File.Exists(sPath));
			}
		}

		[Fact]
		public void DeviceNotListening_GivesConnectFailure()
		{
			// No process is started, so nothing listens on port 9099 and the search fails to
			// connect.
			JobLogManager manager = new JobLogManager();
			manager.SetMfpInfo(ADDRESS, 9099, false, TIMEOUT_MS);
			bool bExist = false;
			bool bOwner = false;
			Assert.Equal(LogManageErrorCode.ConnectFailure, manager.SearchJobApp(USER, PASSWORD, ref bExist, ref bOwner));
		}
	}
}
