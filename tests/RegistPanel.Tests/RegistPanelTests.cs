using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Resources;
using System.Windows.Forms;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Plugin.LMU;
using Tests;
using Xunit;

// The device registration panel (GetRegistDevicePanel("LMURegPanel")) against the device
// stand-in: the OpenAPI path and the socket path, each read at Load and written at OK, read back
// by opening the panel again.
public class RegistPanelTests : IClassFixture<RegistPanelTests.PluginFixture>, IDisposable
{
	/// <summary>The one plug-in instance a process may hold, with its document folder.</summary>
	public class PluginFixture : IDisposable
	{
		/// <summary>
		/// A new GUID folder under the temp path keeps runs apart; Dispose deletes it and ignores
		/// an IOException.
		/// </summary>
		public readonly string m_sDocs = Path.Combine(Path.GetTempPath(), "RegistPanelTests-" + Guid.NewGuid().ToString("N"));
		public readonly LMUPlugin m_plugin = new LMUPlugin();

		public PluginFixture()
		{
			Bean context = new Bean();
			context.SetValue("Language", "en-US");
			context.SetValue("DocumentFolder", m_sDocs);
			m_plugin.Init(context);
		}

		public void Dispose()
		{
			m_plugin.Dispose();
			try { Directory.Delete(m_sDocs, true); } catch (IOException) { }
		}
	}

	/// <summary>
	/// The address and socket port the device process listens on, which every test bean points at.
	/// </summary>
	private const string ADDRESS = "127.0.0.15";
	private const int SOCKET_PORT = 10015;

	private readonly string m_sDocs;
	private readonly LMUPlugin m_plugin;
	private DeviceProcess m_device;
	private Form m_form;
	// Answers for the password dialogs by dialog type, each used once ("user:pass" for the OpenAPI
	// login; no answer cancels); the type names of every dialog that appeared.
	private readonly Dictionary<string, string> m_answers = new Dictionary<string, string>();
	private readonly List<string> m_seen = new List<string>();
	/// <summary>
	/// Forms already dealt with, so a dialog that is still open on a later tick is not answered
	/// twice.
	/// </summary>
	private readonly HashSet<Form> m_handled = new HashSet<Form>();
	/// <summary>
	/// A Windows Forms timer, so its ticks run on the UI thread during DoEvents and during modal
	/// loops the panel enters.
	/// </summary>
	private readonly Timer m_timer = new Timer { Interval = 200 };

	public RegistPanelTests(PluginFixture fixture)
	{
		m_sDocs = fixture.m_sDocs;
		m_plugin = fixture.m_plugin;
		// xUnit builds a new instance for each test, so each test has its own timer, answers and
		// seen list.
		m_timer.Tick += (s, e) => AnswerDialogs();
		m_timer.Start();
	}

	public void Dispose()
	{
		m_timer.Stop();
		ClosePanel();
		StopDevice();
	}

	private void StopDevice()
	{
		if (m_device != null)
		{
			m_device.Dispose();
			m_device = null;
		}
	}

	[Fact]
	public void SocketPath_AsksAgainForARefusedPassword_ShowsAndWritesTheOperation()
	{
		// Started with --hddfull 1, the panel loads with Stop selected. The wrong saved password
		// brings one AdminPasswordDialog, which is answered with admin00.
		StartDevice("--hddfull", "1");
		Bean bean = SocketDevice("wrong", true);
		m_answers["AdminPasswordDialog"] = "admin00";

		Control panel = ShowPanel(bean);
		Assert.Equal(new[] { "AdminPasswordDialog" }, m_seen);
		Assert.True(Radio(panel, "radioButtonStop").Checked);

		Radio(panel, "radioButtonOverwrite").Checked = true;
		// UpdateTargetData stores the accepted password in the bean. The second ShowPanel reads
		// Overwrite back without any new dialog.
		Assert.True(Panel(panel).UpdateTargetData(bean, true));
		Assert.Equal("admin00", bean.GetValueAsString("AdministratorPassword"));

		panel = ShowPanel(bean);
		Assert.True(Radio(panel, "radioButtonOverwrite").Checked);
		Assert.Single(m_seen);
	}

	[Fact]
	public void SocketPath_DeviceNotListeningOrWithoutHdd_RefusesTheWrite()
	{
		// No device is running, so loading shows one message box and leaves neither option
		// selected. The write then fails with the HDD-full message, pointing at groupBoxHDDFull.
		Bean bean = SocketDevice("admin00", true);
		Control panel = ShowPanel(bean);
		Assert.Equal(new[] { "MessageBoxForm" }, m_seen);
		Assert.False(Radio(panel, "radioButtonOverwrite").Checked || Radio(panel, "radioButtonStop").Checked);
		Radio(panel, "radioButtonStop").Checked = true;
		Assert.False(Panel(panel).UpdateTargetData(bean, true));
		Assert.Equal(Text("RegistPanel_FailedSetHDDFull"), Panel(panel).GetErrorMessage());
		Assert.Equal("groupBoxHDDFull", Panel(panel).GetErrorControl().Name);

		// With --hdd 0 the device runs, but the write fails with the separate no-HDD message.
		StartDevice("--hdd", "0");
		panel = ShowPanel(bean);
		Radio(panel, "radioButtonStop").Checked = true;
		Assert.False(Panel(panel).UpdateTargetData(bean, true));
		Assert.Equal(Text("RegistPanel_FailedSetHDDFull_NoHDD"), Panel(panel).GetErrorMessage());
	}

	[Fact]
	public void OpenApiPath_ReadsTheDevice_OkRegistersTheJobAppAndWritesTheSetting()
	{
		// Started without arguments, the OpenAPI bean loads with Overwrite and Disable selected
		// and shows no dialog.
		StartDevice();
		Bean bean = OpenApiDevice("admin00", true);
		Control panel = ShowPanel(bean);
		Assert.Empty(m_seen);
		Assert.True(Radio(panel, "radioButtonOverwrite").Checked);
		Assert.True(Radio(panel, "radioButtonDisable").Checked);

		Radio(panel, "radioButtonEnable").Checked = true;
		Radio(panel, "radioButtonStop").Checked = true;
		((CheckBox)Find(panel, "checkBoxNonSupport")).Checked = true;
		Assert.True(Panel(panel).UpdateTargetData(bean, true));
		Assert.Empty(m_seen);
		// OK also writes a per-device settings file named from the MAC address without separators:
		// 00:17:c8:00:00:01 becomes 0017C8000001.
		Assert.True(File.Exists(Path.Combine(m_sDocs, "LMU", "Settings", "LMULib-Setting-0017C8000001.xml")));

		panel = ShowPanel(bean);
		Assert.True(Radio(panel, "radioButtonStop").Checked);
		Assert.True(Radio(panel, "radioButtonEnable").Checked);
		Assert.True(((CheckBox)Find(panel, "checkBoxNonSupport")).Checked);

		Radio(panel, "radioButtonDisable").Checked = true;
		Assert.True(Panel(panel).UpdateTargetData(bean, true));
		panel = ShowPanel(bean);
		Assert.True(Radio(panel, "radioButtonDisable").Checked);
	}

	[Fact]
	public void OpenApiPath_RefusedPasswordsAreAskedForAgain_AndStoredWhenSaved()
	{
		StartDevice();
		// Both the admin and the OpenAPI passwords are wrong. AdminPass is answered with admin00
		// and OpenAPIAuth with user openapi and password openapi00, and both passwords end up in
		// the bean.
		Bean bean = OpenApiDevice("wrong", true);
		bean.GetValueAsBean("OpenAPI").SetValue("OpenApiPassword", "wrong");
		m_answers["AdminPass"] = "admin00";
		m_answers["OpenAPIAuth"] = "openapi:openapi00";

		Control panel = ShowPanel(bean);
		Assert.True(Radio(panel, "radioButtonOverwrite").Checked);
		Assert.True(Panel(panel).UpdateTargetData(bean, false));
		Assert.Equal("admin00", bean.GetValueAsString("AdministratorPassword"));
		Assert.Equal("openapi00", bean.GetValueAsBean("OpenAPI").GetValueAsString("OpenApiPassword"));
		Assert.Contains("AdminPass", m_seen);
		Assert.Contains("OpenAPIAuth", m_seen);
	}

	private void StartDevice(params string[] asArgs)
	{
		StopDevice();
		// The previous process is stopped first, so only one device process holds the port at a
		// time.
		m_device = new DeviceProcess(ADDRESS, "--socketport " + SOCKET_PORT + " " + string.Join(" ", asArgs));
	}

	private static Bean SocketDevice(string sPass, bool bSaved)
	{
		Bean bean = Device("1.3.6.1.4.1.99999.2.1", sPass, bSaved);
		bean.SetValue("TcpSocketPort", SOCKET_PORT);
		return bean;
	}

	private static Bean OpenApiDevice(string sPass, bool bSaved)
	{
		Bean bean = Device("1.3.6.1.4.1.99999.1.5", sPass, bSaved);
		Bean openApi = bean.GetValueAsBean("OpenAPI");
		openApi.SetValue("OpenApiLoginName", "openapi");
		openApi.SetValue("OpenApiPassword", "openapi00");
		openApi.SetValue("IsOpenApiPasswordSaved", true);
		openApi.SetValue("OpenApiPort", 9090);
		openApi.SetValue("OpenApiSslPort", 9091);
		return bean;
	}

	private static Bean Device(string sSysObjectId, string sPass, bool bSaved)
	{
		Bean bean = new Bean();
		bean.SetValue("Key", "device-1");
		bean.SetValue("RegistrationName", "MFP 1");
		bean.SetValue("ModelName", "Office MFP 4050");
		bean.SetValue("sysName", "MFP-Loopback");
		bean.SetValue("HostAddress", ADDRESS);
		bean.SetValue("MacAddress", "00:17:c8:00:00:01");
		bean.SetValue("sysObjectID", sSysObjectId);
		bean.SetValue("AdministratorPassword", sPass);
		bean.SetValue("IsAdminPasswordSaved", bSaved);
		return bean;
	}

	private Control ShowPanel(Bean bean)
	{
		ClosePanel();
		// A new panel each time. SetTargetData comes before the form is shown, so the load reads
		// this bean.
		Control panel = (Control)m_plugin.GetRegistDevicePanel("LMURegPanel");
		Panel(panel).SetTargetData(bean);
		m_form = new Form();
		m_form.Controls.Add(panel);
		m_form.Show();
		// One DoEvents pass lets the form's Load run before the test inspects the panel.
		Application.DoEvents();
		return panel;
	}

	private void ClosePanel()
	{
		if (m_form != null)
		{
			m_form.Close();
			m_form.Dispose();
			m_form = null;
		}
	}

	/// <summary>Answers each newly shown dialog: message boxes are closed, password dialogs get the next answer.</summary>
	private void AnswerDialogs()
	{
		foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
		{
			string sType = form.GetType().Name;
			// Skips the test's own form, hidden forms, Progress windows and any form already
			// handled; HashSet.Add returns false for a repeat.
			if (form == m_form || !form.Visible || sType == "Progress" || !m_handled.Add(form))
			{
				continue;
			}
			m_seen.Add(sType);
			if (sType == "MessageBoxForm")
			{
				form.Close();
				continue;
			}
			string sAnswer;
			// A dialog with no answer is cancelled.
			if (!m_answers.TryGetValue(sType, out sAnswer))
			{
				((Button)Find(form, "buttonCancel")).PerformClick();
				continue;
			}
			// Each answer is used only once.
			m_answers.Remove(sType);
			// "user:pass" is split at the first colon. Without a colon IndexOf gives -1, so the
			// whole answer is the password: "admin00" gives "admin00".
			string sPass = sAnswer.Substring(sAnswer.IndexOf(':') + 1);
			Control login = Find(form, "textBoxLoginName");
			if (login != null)
			{
				login.Text = sAnswer.Substring(0, sAnswer.IndexOf(':'));
			}
			Find(form, "textBoxPass").Text = sPass;
			// The confirmation box is filled only if the dialog has one. Save is checked so the
			// password is kept, as the bean asserts expect.
			Control check = Find(form, "textBoxPassCheck");
			if (check != null)
			{
				check.Text = sPass;
			}
			((CheckBox)Find(form, "checkBoxSave")).Checked = true;
			((Button)Find(form, "buttonOK")).PerformClick();
		}
	}

	private static Control Find(Control parent, string sName)
	{
		// FirstOrDefault gives null when no control has the name; the optional login and
		// confirmation fields rely on this.
		return parent.Controls.Find(sName, true).FirstOrDefault();
	}

	private static RadioButton Radio(Control panel, string sName)
	{
		return (RadioButton)Find(panel, sName);
	}

	private static DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface.IDeviceRegistPanel Panel(Control panel)
	{
		return (DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface.IDeviceRegistPanel)panel;
	}

	private static string Text(string sName)
	{
		// Reads a message text from the plug-in assembly's Message resources for the current UI
		// culture, to compare with the panel's error text.
		return new ResourceManager("DRADEVIO.bt.psda.Plugin.LMU.Message", typeof(LMUPlugin).Assembly).GetString(sName);
	}
}
