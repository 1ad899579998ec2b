// Runs every public call of the job-log library (JobLogManager) against one device, printing
// each result. Usage:
//   JobLog.exe <device address> <path to save the log file> [OpenAPI user] [OpenAPI password] [admin password]
// The defaults of the last three are those of the device stand-in (stubs/Device).
using System;
using System.Security.Cryptography.X509Certificates;
using DRADEVIO.bt.psda.Plugin.LMU.OpenAPI;

namespace Examples.JobLog
{
	public static class Program
	{
		/// <summary>
		/// Timeout in milliseconds, passed to GetOpenApiConfig and SetMfpInfo.
		/// </summary>
		private const int TIMEOUT_MS = 5000;

		public static int Main(string[] args)
		{
			if (args.Length < 2)
			{
				Console.WriteLine("usage: JobLog.exe <device address> <log file save path> [OpenAPI user] [OpenAPI password] [admin password]");
				return 2;
			}
			string sAddress = args[0];
			string sSavePath = args[1];
			string sUser = (args.Length > 2) ? args[2] : "openapi";
			string sPassword = (args.Length > 3) ? args[3] : "openapi00";
			string sAdminPassword = (args.Length > 4) ? args[4] : "admin00";
			int nFailures = 0;

			JobLogManager manager = new JobLogManager();

			bool bSsl = false;
			int nNonSslPort = 0;
			int nSslPort = 0;
			// The ssl flag and the two ports are filled here. SetMfpInfo below uses the SSL port
			// when the flag is set, and the non-SSL port otherwise.
			bool bOk = manager.GetOpenApiConfig(sAddress, TIMEOUT_MS, ref bSsl, ref nNonSslPort, ref nSslPort);
			Console.WriteLine("GetOpenApiConfig: {0} (ssl {1}, port {2}, ssl port {3})", bOk, bSsl, nNonSslPort, nSslPort);
			// Each failed call adds one to nFailures. The run goes on after a failure, so every
			// call is still made.
			nFailures += bOk ? 0 : 1;

			bOk = manager.SetMfpInfo(sAddress, bSsl ? nSslPort : nNonSslPort, bSsl, TIMEOUT_MS);
			Console.WriteLine("SetMfpInfo: {0}", bOk);
			nFailures += bOk ? 0 : 1;

			nFailures += Show("Initialize", manager.Initialize(), "");

			// TestAuthentication fills cert by ref, and the same variable is passed again to
			// IsLogFileCreating.
			X509Certificate cert = null;
			nFailures += Show("TestAuthentication", manager.TestAuthentication(sUser, sPassword, sAdminPassword, ref cert),
				"certificate " + ((cert == null) ? "none (http)" : cert.Subject));

			bool bExist = false;
			bool bOwner = false;
			// SearchJobApp is called both before and after SetApplication, so the output shows the
			// change that SetApplication makes.
			nFailures += Show("SearchJobApp", manager.SearchJobApp(sUser, sPassword, ref bExist, ref bOwner),
				"exist " + bExist + ", owner " + bOwner);

			nFailures += Show("SetApplication", manager.SetApplication(sUser, sPassword, sAdminPassword), "");

			nFailures += Show("SearchJobApp", manager.SearchJobApp(sUser, sPassword, ref bExist, ref bOwner),
				"exist " + bExist + ", owner " + bOwner);

			nFailures += Show("SetDeviceSetting", manager.SetDeviceSetting(sUser, sPassword, sAdminPassword, true, 2, true, false, true),
				"log on, operation 2, total on, account off, audit on");

			bool bEnableLog = false;
			int nOperation = 0;
			bool bTotal = false;
			bool bAccount = false;
			bool bAudit = false;
			nFailures += Show("GetDeviceSetting", manager.GetDeviceSetting(sUser, sPassword, sAdminPassword,
				ref bEnableLog, ref nOperation, ref bTotal, ref bAccount, ref bAudit),
				string.Format("log {0}, operation {1}, total {2}, account {3}, audit {4}", bEnableLog, nOperation, bTotal, bAccount, bAudit));

			int nMajor = 0;
			int nMinor = 0;
			nFailures += Show("GetJobLogVersion", manager.GetJobLogVersion(sUser, sPassword, ref nMajor, ref nMinor), nMajor + "." + nMinor);

			bool bCreating = false;
			// Starts at -1 so the first download report is printed, even one of 0%.
			int nLastProgress = -1;
			nFailures += Show("IsLogFileCreating", manager.IsLogFileCreating(sUser, sPassword, ref bCreating, ref cert), "creating " + bCreating);

			nFailures += Show("GetLogFile", manager.GetLogFile(sUser, sPassword, sAdminPassword, sSavePath, 500,
				delegate (int nProgress) { Console.WriteLine("  creating {0}%", nProgress); return true; },
				delegate (int nProgress)
				{
					// The download reports after every read, also while it waits at the end.
					if (nProgress != nLastProgress)
					{
						Console.WriteLine("  downloading {0}%", nProgress);
						nLastProgress = nProgress;
					}
					return true;
				}),
				"saved to " + sSavePath);

			nFailures += Show("NotifyGotLogFile", manager.NotifyGotLogFile(sUser, sPassword, sAdminPassword), "");

			nFailures += Show("DeleteApplications", manager.DeleteApplications(sUser, sPassword, sAdminPassword), "");

			Console.WriteLine((nFailures == 0) ? "all calls succeeded" : nFailures + " call(s) failed");
			// Exit code 0 only when no call failed, and 1 otherwise. Too few arguments gives 2
			// above.
			return (nFailures == 0) ? 0 : 1;
		}

		private static int Show(string sCall, LogManageErrorCode eResult, string sDetail)
		{
			// Prints the result's enum name, its value as an unsigned number, and the detail after
			// a comma when the detail is not empty.
			Console.WriteLine("{0}: {1} ({2}){3}", sCall, eResult, (uint)eResult, (sDetail.Length > 0) ? ", " + sDetail : "");
			// Any result other than Success counts as one failure.
			return (eResult == LogManageErrorCode.Success) ? 0 : 1;
		}
	}
}
