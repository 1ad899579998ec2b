/*
 * Drives the LMU actions of the plug-in end to end under xUnit. One class fixture creates and
 * initialises the single LMUPlugin with a document folder of its own and copies LogMng.exe and the
 * plug-in DLL into plugins/LMU/runtime under the startup folder. Each test then builds device
 * beans, asks the shared plug-in for an action and checks its result and the events it raises.
 * HostRecorder turns lock, access, change and exit events into strings that tests poll for.
 * HeldMutex takes an action's named mutex on its own thread, so the plug-in treats that action as
 * running.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginEvent;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;
using DRADEVIO.bt.psda.Plugin.LMU;
using DRADEVIO.Pipe;
using Xunit;

namespace DRADEVIO.bt.psda.Plugin.LMU.Tests
{
	/// <summary>
	/// One plug-in per process (its constructor allows no second one), initialised once with a
	/// document folder of its own, and the runtime stand-in laid where ExecuteLMU starts it.
	/// </summary>
	public class PluginFixture : IDisposable
	{
		public LMUPlugin Plugin;
		public string DocumentFolder;
		/// <summary>
		/// Set only when the plugins folder did not exist before the fixture ran, so Dispose
		/// deletes only a folder it created and leaves an existing one in place.
		/// </summary>
		private string m_sLaidFolder;

		public PluginFixture()
		{
			// A GUID in the name keeps concurrent runs from sharing settings or received logs.
			DocumentFolder = Path.Combine(Path.GetTempPath(), "lmu-actions-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(DocumentFolder);

			string sPlugins = Path.Combine(Application.StartupPath, "plugins");
			string sRuntime = Path.Combine(sPlugins, "LMU", "runtime");
			// Checked before CreateDirectory below, which would otherwise make the folder look
			// pre-existing.
			if (!Directory.Exists(sPlugins))
			{
				m_sLaidFolder = sPlugins;
			}
			Directory.CreateDirectory(sRuntime);
			string sHere = AppDomain.CurrentDomain.BaseDirectory;
			// Overwrite is true, so copies left by an earlier run are replaced instead of making
			// File.Copy throw.
			File.Copy(Path.Combine(sHere, "LogMng.exe"), Path.Combine(sRuntime, "LogMng.exe"), true);
			File.Copy(Path.Combine(sHere, "DRADEVIO.bt.psda.Plugin.dll"), Path.Combine(sRuntime, "DRADEVIO.bt.psda.Plugin.dll"), true);

			// The constructor allows only one instance per process, which is why the plug-in lives
			// in a class fixture and all tests share it.
			Plugin = new LMUPlugin();
			Bean appContext = new Bean();
			appContext.SetValue("Language", "en");
			appContext.SetValue("DocumentFolder", DocumentFolder);
			// Another test run may hold pipe A for a moment.
			for (int i = 0; !Plugin.Init(appContext); i++)
			{
				// Init is tried up to 21 times with 20 pauses of 500 ms, about 10 s in all. At i
				// == 20 the 21st failure throws instead of sleeping again.
				if (i == 20)
				{
					throw new InvalidOperationException("pipe A cannot be created");
				}
				Thread.Sleep(500);
			}
			// The receive-log folder is set, so no action asks for it.
			File.WriteAllText(Path.Combine(Plugin.DocumentFolder, "Settings", "LogUser.ini"),
				"[Setup]\r\nSetup.LogSaveDir=" + Path.Combine(Plugin.DocumentFolder, "ReceivedLog") + "\r\n");
		}

		public void Dispose()
		{
			Plugin.Dispose();
			// Deletion failures from files still in use are swallowed, so cleanup cannot fail the
			// run; the folders are then left behind.
			try
			{
				Directory.Delete(DocumentFolder, true);
				if (m_sLaidFolder != null)
				{
					Directory.Delete(m_sLaidFolder, true);
				}
			}
			catch (IOException)
			{
			}
		}
	}

	/// <summary>
	/// What the host sees of one action: its lock requests, accesses, credential changes and exit.
	/// </summary>
	public class HostRecorder
	{
		/// <summary>
		/// Events may arrive on threads other than the test's, so every read and write of the list
		/// takes its lock.
		/// </summary>
		public readonly List<string> Events = new List<string>();
		public readonly ManualResetEvent Exited = new ManualResetEvent(false);

		public HostRecorder(IAction action)
		{
			// Every lock or release is granted (Result = true) and recorded as "lock A" or
			// "release A".
			action.OnDeviceInfoEditLock += (s, e) => { Add((e.IsRelease ? "release " : "lock ") + e.Key); e.Result = true; };
			// A start is recorded as "start <Key> <actionid>"; an end also adds Description2, e.g.
			// "end A LMUPeriodicalRecv mfp-a".
			action.OnAccess += (s, e) => Add((e.IsEnd ? "end " : "start ") + e.AccessInfo.GetValueAsString("Key") + " " +
				e.AccessInfo.GetValueAsString("actionid") + (e.IsEnd ? " " + e.AccessInfo.GetValueAsString("Description2") : ""));
			action.OnDeviceInfoChanged += (s, e) => { Add("changed " + string.Join(",", e.ModifyItemsName.Cast<string>())); e.Result = true; };
			action.OnExit += (s, e) => { Add("exit"); Exited.Set(); };
		}

		public void Add(string sEvent)
		{
			lock (Events)
			{
				Events.Add(sEvent);
			}
		}

		public bool Has(string sEvent)
		{
			lock (Events)
			{
				return Events.Contains(sEvent);
			}
		}

		public int Count(string sEvent)
		{
			lock (Events)
			{
				return Events.Count(e => e == sEvent);
			}
		}

		/// <summary>
		/// Polls every 100 ms, up to 300 times (about 30 s), until sEvent has been seen nTimes. The
		/// final assert holds the lock so the failure message lists a stable snapshot; Count
		/// re-enters the same lock on this thread.
		/// </summary>
		public void WaitFor(string sEvent, int nTimes = 1)
		{
			for (int i = 0; i < 300 && Count(sEvent) < nTimes; i++)
			{
				Thread.Sleep(100);
			}
			lock (Events)
			{
				Assert.True(Count(sEvent) >= nTimes, sEvent + " not in: " + string.Join(" | ", Events));
			}
		}
	}

	public class ActionTests : IClassFixture<PluginFixture>
	{
		private readonly LMUPlugin m_Plugin;

		public ActionTests(PluginFixture fixture)
		{
			m_Plugin = fixture.Plugin;
		}

		/// <summary>
		/// The MAC address ends in the lower-cased key followed by 0; key "A" gives
		/// 00:1a:2b:3c:4d:a0. bTarget sets IsLMUTargetDevice, which decides whether receive actions
		/// take the device as a target.
		/// </summary>
		private static Bean Device(string sKey, string sHost, bool bTarget)
		{
			Bean bean = new Bean();
			bean.SetValue("Key", sKey);
			bean.SetValue("RegistrationName", "MFP " + sKey);
			bean.SetValue("HostAddress", sHost);
			bean.SetValue("MacAddress", "00:1a:2b:3c:4d:" + sKey.ToLower() + "0");
			bean.SetValue("AdministratorPassword", "admin");
			bean.SetValue("IsLMUTargetDevice", bTarget);
			bean.GetValueAsBean("OpenAPI").SetValue("OpenApiLoginName", "user");
			return bean;
		}

		private IAction GetAction(string sActionId, List<Bean> devices, params string[] sSelected)
		{
			StringCollection selected = new StringCollection();
			selected.AddRange(sSelected);
			// Only the first action returned for the id is used; Init gets empty beans before any
			// test calls it.
			IAction action = m_Plugin.GetAction("LMU", sActionId, devices, selected)[0];
			action.Init(new Bean(), new Bean());
			return action;
		}

		private static string Text(string sName)
		{
			// Message is looked up by name and its static property read through reflection, with
			// NonPublic included, so expected texts match whatever the plug-in shows.
			Type message = typeof(LMUPlugin).Assembly.GetType("DRADEVIO.bt.psda.Plugin.LMU.Message");
			return (string)message.GetProperty(sName, BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public).GetValue(null);
		}

		/// <summary>
		/// Holds an action's named mutex on a thread of its own, as a running runtime would.
		/// </summary>
		private sealed class HeldMutex : IDisposable
		{
			private readonly ManualResetEvent m_Release = new ManualResetEvent(false);
			private readonly Thread m_Thread;

			/// <summary>
			/// The constructor returns only once the thread owns the mutex, so the test's next step
			/// already sees the action as running.
			/// </summary>
			public HeldMutex(V4Action v4Action)
			{
				ManualResetEvent held = new ManualResetEvent(false);
				m_Thread = new Thread(() =>
				{
					// A mutex is owned by the thread that took it, so it is taken and released on
					// this one thread.
					using (Mutex mutex = new Mutex(true, V4CommandHelper.GetMutexName(v4Action)))
					{
						held.Set();
						m_Release.WaitOne();
						mutex.ReleaseMutex();
					}
				});
				m_Thread.Start();
				held.WaitOne();
			}

			public void Dispose()
			{
				// Joining makes sure the mutex is free again before the test goes on.
				m_Release.Set();
				m_Thread.Join();
			}
		}

		[Fact]
		public void PeriodicalReceiveRunsThroughTheRuntimeAndFollowsSetDeviceInfo()
		{
			// Only A is a target, so the action's target list starts as just A.
			List<Bean> devices = new List<Bean> { Device("A", "mfp-a", true), Device("B", "mfp-b", false), Device("C", "mfp-c", false) };
			IAction action = GetAction("LMUPeriodicalRecv", devices);
			Assert.Equal(new[] { "A" }, action.TargetDeviceList.Cast<string>());
			HostRecorder host = new HostRecorder(action);
			// Each time the runtime reads the list, the count it is given.
			OnCommandRecvEventHandler onRead = (s, e) =>
			{
				if (e.XMLCommandParser.CommandName == "GetDeviceCount")
				{
					host.Add("read " + action.TargetDeviceList.Count);
				}
			};
			m_Plugin.OnCommandRecv += onRead;

			// Bounded: a runtime that never announces itself would keep Execute waiting.
			bool bExecuted = false;
			// Execute runs on a background thread joined for at most 60 s, so a hang fails the
			// test and cannot keep the process alive.
			Thread execute = new Thread(() => bExecuted = action.Execute(null));
			execute.IsBackground = true;
			execute.Start();
			Assert.True(execute.Join(60000), "Execute did not return");
			Assert.True(bExecuted, action.GetLastErrorMessage());
			Assert.True(host.Has("lock A"));
			// The runtime read the device over GetDeviceInfo: its host address comes back.
			host.WaitFor("start A LMUPeriodicalRecv");
			host.WaitFor("end A LMUPeriodicalRecv mfp-a");

			// Device B becomes a target while the receive runs: locked, and the runtime, told
			// UpdateInfo, reads the list again and accesses it.
			Bean changed = devices[1].Copy();
			changed.SetValue("IsLMUTargetDevice", true);
			m_Plugin.SetDeviceInfo(changed);
			Assert.Equal(new[] { "A", "B" }, action.TargetDeviceList.Cast<string>());
			Assert.True(host.Has("lock B"));
			host.WaitFor("end B LMUPeriodicalRecv mfp-b");

			// Device A is dropped: released at once, and the runtime reads the list again.
			changed = devices[0].Copy();
			changed.SetValue("IsLMUTargetDevice", false);
			m_Plugin.SetDeviceInfo(changed);
			Assert.Equal(new[] { "B" }, action.TargetDeviceList.Cast<string>());
			Assert.True(host.Has("release A"));
			// "read 1" is expected twice: the first read with only A, then the re-read after A is
			// dropped and only B remains. The read after B joined gives "read 2" in between.
			host.WaitFor("read 1", 2);

			// Device C is neither listed nor a target: no lock is asked for it.
			m_Plugin.SetDeviceInfo(devices[2].Copy());
			Assert.Equal(new[] { "B" }, action.TargetDeviceList.Cast<string>());

			action.DoQuit();
			Assert.True(host.Exited.WaitOne(20000));
			// The plug-in is shared by all tests, so the handler is removed before the next test
			// runs.
			m_Plugin.OnCommandRecv -= onRead;
			host.WaitFor("release B");
			// Every lock asked for is released exactly once.
			Assert.False(host.Has("lock C"));
			// Each target is expected to be locked once and released once: A when it was dropped,
			// B when the action quit.
			foreach (string sKey in new[] { "A", "B" })
			{
				Assert.Equal(1, host.Count("lock " + sKey));
				Assert.Equal(1, host.Count("release " + sKey));
			}
			// The runtime has gone: a second quit sends nothing.
			action.DoQuit();
		}

		[Fact]
		public void CanExecuteFunctionRefusesBusyAndTargetlessActions()
		{
			List<Bean> devices = new List<Bean> { Device("A", "mfp-a", false), Device("B", "mfp-b", false) };

			// While the LMURecv mutex is held, the viewer is refused with an information-level
			// message. Its lock on A is given back before it exits.
			using (new HeldMutex(V4Action.LMURecv))
			{
				IAction viewer = GetAction("LMUViewer", devices, "A");
				HostRecorder host = new HostRecorder(viewer);
				Assert.False(viewer.Execute(null));
				Assert.Equal(Text("ExecuteErr_LMUViewer_Recving"), viewer.GetLastErrorMessage());
				Assert.Equal("I", viewer.GetLastErrorLevel());
				Assert.Equal(new[] { "lock A", "release A", "exit" }, host.Events);
			}

			// No device is a target, so export is refused.
			IAction export = GetAction("LMUExport", devices);
			Assert.False(export.Execute(null));
			Assert.Equal(Text("ExecuteErr_LMUExport_NoTarget"), export.GetLastErrorMessage());

			// Devices are selected, but none has IsLMUTargetDevice set, so each receive action
			// gets an empty target list and is refused.
			foreach (string sActionId in new[] { "LMUSelectedRecv", "LMUPeriodicalRecv" })
			{
				IAction receive = GetAction(sActionId, devices, "A");
				Assert.Empty(receive.TargetDeviceList);
				Assert.False(receive.Execute(null));
				Assert.Equal(Text("V12_ExecuteErr_LMURecv_NoTarget"), receive.GetLastErrorMessage());
				Assert.Equal("I", receive.GetLastErrorLevel());
			}
		}

		[Fact]
		public void CredentialChangesReachTheHostsChangeHandler()
		{
			List<Bean> devices = new List<Bean> { Device("A", "mfp-a", true) };
			IAction action = GetAction("LMUViewer", devices, "A");
			List<DeviceInfoChangedEventArgs> changes = new List<DeviceInfoChangedEventArgs>();
			// The host listens to changes only, not to accesses.
			action.OnDeviceInfoChanged += (s, e) => { changes.Add(e); e.Result = true; };

			// Commands are built as the runtime would send them and passed straight to the
			// action's OnCommandRecv, with no runtime process involved.
			V4CommandHelper helper = new V4CommandHelper();
			foreach (string[] command in new[]
			{
				new[] { "OnDeviceInfoChanged", "AdministratorPassword", "new-admin" },
				new[] { "OnDeviceOpenApiInfoChanged", "OpenApiPassword", "new-api" }
			})
			{
				XMLCommandParser parser = new XMLCommandParser();
				helper.InitXmlCommandParser(parser, V4Action.LMUViewer);
				parser.CommandName = command[0];
				parser.Arguments.Add("Key", "A");
				parser.Arguments.Add(command[1], command[2]);
				((LMUAction)action).OnCommandRecv(m_Plugin, new CommandRecvEventArgs
				{
					XMLCommandParser = parser, PipeServer = new PipeServer(), V4CommandHelper = helper
				});
				// Each command is answered with a Result argument of true once the change handler
				// has accepted it.
				Assert.Equal(true, parser.Arguments["Result"]);
			}

			Assert.Equal(2, changes.Count);
			Assert.Equal("new-admin", changes[0].DeviceInfo.GetValueAsString("AdministratorPassword"));
			Assert.Equal("new-api", changes[1].DeviceInfo.GetValueAsBean("OpenAPI").GetValueAsString("OpenApiPassword"));
			// The OpenAPI change carries the very bean from the test's device list, not a copy.
			Assert.Same(devices[0], changes[1].DeviceInfo);
		}

		[Fact]
		public void ConfirmQuitAndIsAliveFollowARunningPeriodicalReceive()
		{
			List<Bean> devices = new List<Bean> { Device("A", "mfp-a", true) };
			IAction periodical = GetAction("LMUPeriodicalRecv", devices);

			// With no mutex held, the periodical receive neither asks to confirm quitting nor
			// reports itself alive.
			Assert.False(periodical.ConfirmQuit());
			Assert.False(periodical.IsAlive());
			using (new HeldMutex(V4Action.LMUPeriodicalRecv))
			{
				Assert.True(periodical.ConfirmQuit());
				Assert.True(periodical.IsAlive());
				// The viewer asks no confirmation while the periodical receive's mutex is held.
				Assert.False(GetAction("LMUViewer", devices, "A").ConfirmQuit());
				using (new HeldMutex(V4Action.LMUExport))
				{
					// Once the export mutex is also held, the periodical receive no longer asks to
					// confirm quitting.
					Assert.False(periodical.ConfirmQuit());
				}
			}
		}

		[Fact]
		public void ARefusedLockReleasesTheDevicesLockedBeforeIt()
		{
			List<Bean> devices = new List<Bean> { Device("A", "mfp-a", false), Device("B", "mfp-b", false) };
			IAction viewer = GetAction("LMUViewer", devices, "A", "B");
			List<string> events = new List<string>();
			// Only A's lock is granted, so the lock on B is refused.
			viewer.OnDeviceInfoEditLock += (s, e) => { events.Add((e.IsRelease ? "release " : "lock ") + e.Key); e.Result = e.Key == "A"; };

			Assert.Throws<ApplicationException>(() => viewer.Execute(null));
			// B was never granted, so only A is released before Execute throws.
			Assert.Equal(new[] { "lock A", "lock B", "release A" }, events);
		}
	}
}
