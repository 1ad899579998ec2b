/*
 * Starts Device.exe from the test assembly's folder under mono, with --address and extra
 * arguments. It waits for a stdout line starting "device ready", for at most 20 s or until the
 * process exits. Dispose sends "quit" on standard input and kills the process if it has not exited
 * within 5 s.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace Tests
{
	/// <summary>The device stand-in (Device.exe under mono) on a test's loopback address.</summary>
	internal sealed class DeviceProcess : IDisposable
	{
		private readonly Process m_Process;

		public DeviceProcess(string sAddress, string sArgs)
		{
			string sExe = Path.Combine(Path.GetDirectoryName(new Uri(typeof(DeviceProcess).Assembly.CodeBase).LocalPath), "Device.exe");
			ProcessStartInfo info = new ProcessStartInfo("mono", "\"" + sExe + "\" --address " + sAddress + " " + sArgs);
			info.UseShellExecute = false;
			info.RedirectStandardInput = true;
			info.RedirectStandardOutput = true;
			info.EnvironmentVariables["MONO_IOMAP"] = "all";
			m_Process = Process.Start(info);

			ManualResetEvent evReady = new ManualResetEvent(false);
			m_Process.OutputDataReceived += (sender, e) =>
			{
				if (e.Data != null && e.Data.StartsWith("device ready"))
				{
					evReady.Set();
				}
			};
			m_Process.BeginOutputReadLine();
			int nWaited = 0;
			while (!evReady.WaitOne(100) && !m_Process.HasExited && nWaited < 20000)
			{
				nWaited += 100;
			}
			// Checked once more because the loop also ends on process exit or timeout. A process
			// that never became ready is stopped before the exception.
			if (!evReady.WaitOne(0))
			{
				Dispose();
				throw new TimeoutException("device stand-in did not start");
			}
		}

		public void Dispose()
		{
			try
			{
				// The process may already have exited and closed its input, which raises the
				// IOException that is swallowed below.
				m_Process.StandardInput.WriteLine("quit");
				m_Process.StandardInput.Flush();
			}
			catch (IOException)
			{
			}
			if (!m_Process.WaitForExit(5000))
			{
				m_Process.Kill();
				m_Process.WaitForExit(5000);
			}
			m_Process.Dispose();
		}
	}
}
