/*
 * Drives a plug-in instance shared through a class fixture: its initialisation, the three-panel
 * options dialog run by a WinForms timer, the device target, delete and import hooks, and the
 * ProfIO INI reader and writer. Most checks read back LogUser.ini under the document folder's
 * Settings subfolder through ProfIO. Tests that change folders restore them in finally blocks
 * through LogFoldersReset. Because the plug-in and its settings file live on between tests, each
 * test gives its devices their own keys and MAC addresses so that their receive-log folders do not
 * collide.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;
using DRADEVIO.bt.psda.Plugin.LMU;
using Microsoft.Win32;
using Xunit;

namespace Plugin.Tests
{
    public class PluginTests : IClassFixture<PluginFixture>
    {
        /// <summary>
        /// Shared by every test in the class, so whatever the plug-in keeps (settings file,
        /// receive-log root, device folders) carries from one test to the next.
        /// </summary>
        private readonly PluginFixture m_fixture;
        private LMUPlugin Plugin { get { return m_fixture.Plugin; } }

        public PluginTests(PluginFixture fixture)
        {
            m_fixture = fixture;
        }

        /// <summary>
        /// The settings file the plug-in writes; tests read it back to see what the options dialog
        /// saved.
        /// </summary>
        private string IniFile { get { return Path.Combine(Plugin.DocumentFolder, "Settings", "LogUser.ini"); } }

        /// <summary>
        /// ProfIO keeps the chosen file as state, so the file is named again on every read. A
        /// failed read gives null, so an assertion against an expected string fails rather than
        /// passing on an unset value.
        /// </summary>
        private static string ReadIni(string sFile, string sSection, string sKey)
        {
            ProfIO.SetFileName(sFile);
            string sValue = null;
            return ProfIO.Read(sSection, sKey, ref sValue) ? sValue : null;
        }

        /// <summary>
        /// Builds a device bean with only a Key and a MacAddress. Each test uses values of its own
        /// so its device folders stay apart from other tests' folders.
        /// </summary>
        private static Bean Device(string sKey, string sMac)
        {
            Bean bean = new Bean();
            bean.SetValue("Key", sKey);
            bean.SetValue("MacAddress", sMac);
            return bean;
        }

        /// <summary>
        /// Creates the device's receive-log folder at the path the plug-in computes, puts one small
        /// file in it and returns the folder so the caller can check or delete it.
        /// </summary>
        private string MakeRecvLog(Bean device, string sFile)
        {
            string sDir = Plugin.GetInternalLogSaveDirSub(device);
            Directory.CreateDirectory(sDir);
            File.WriteAllText(Path.Combine(sDir, sFile), "log");
            return sDir;
        }

        [Fact]
        public void Init_CreatesFolders_MovesOldSettings_TakesBackupLogDir()
        {
            // InitResult is what the fixture's first Init returned. The asserts below check the
            // four subfolders it created, that LogUser.ini is gone from the old folder, and that
            // the settings file now reads PeriodTime 3.
            Assert.True(m_fixture.InitResult);
            string sDoc = Path.Combine(m_fixture.Root, "doc", "LMU");
            Assert.Equal(sDoc, Plugin.DocumentFolder);
            foreach (string sSub in new[] { "Settings", "ExportedLog", "ReceivedLog", "JobLog" })
            {
                Assert.True(Directory.Exists(Path.Combine(sDoc, sSub)), sSub);
            }
            Assert.False(File.Exists(Path.Combine(m_fixture.OldFolder, "LogUser.ini")));
            Assert.Equal("3", ReadIni(IniFile, "Setup", "Setup.PeriodTime"));
            // The receive-log root is the fixture's backup log directory plus a RecvLog subfolder.
            Assert.Equal(Path.Combine(m_fixture.BackupLogDir, "RecvLog"), Plugin.GetInternalLogSaveDirRoot());
            // A second Init does not read the context again.
            Assert.True(Plugin.Init(null));
        }

        /// <summary>
        /// Runs the options dialog through the action, as the host does; onShown gets the open
        /// dialog and its three panels.
        /// </summary>
        private void RunOptionDialog(Action<Form, Control[]> onShown, Action<FolderSelectForm> onFolderDialog = null)
        {
            // The action is looked up by plug-in name and action name; Single throws unless
            // exactly one action comes back.
            List<IAction> actions = Plugin.GetAction("LMU", "LMUOption", new List<Bean>(), new StringCollection());
            IAction action = actions.Single();
            action.Init(m_fixture.AppContext, new Bean());
            Exception error = null;
            // Execute runs the dialog on this thread, so the test acts from a WinForms timer whose
            // Tick handler runs in that thread's message loop every 200 ms.
            using (System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 200 })
            {
                timer.Tick += (sender, e) =>
                {
                    // A visible folder-selection dialog goes to onFolderDialog first and the timer
                    // keeps running. The options dialog is then found on a later tick, once the
                    // folder dialog has closed.
                    FolderSelectForm folderDialog = Application.OpenForms.OfType<FolderSelectForm>().FirstOrDefault(form => form.Visible);
                    if (folderDialog != null && onFolderDialog != null)
                    {
                        onFolderDialog(folderDialog);
                        return;
                    }
                    Form dialog = Application.OpenForms.OfType<LMUOption>().FirstOrDefault(form => form.Visible);
                    // Nothing visible yet: wait for the next tick.
                    if (dialog == null)
                    {
                        return;
                    }
                    // Stopped before onShown runs, so a slow callback or a nested message box does
                    // not let another tick act on the same dialog.
                    timer.Stop();
                    try
                    {
                        // The three option panels are the children of panelSetting in control
                        // order. Tests index them as 0 for received logs, 1 for export and 2 for
                        // the span and startup options.
                        Control panelSetting = dialog.Controls.Find("panelSetting", true).Single();
                        onShown(dialog, panelSetting.Controls.Cast<Control>().ToArray());
                    }
                    catch (Exception ex)
                    {
                        // The failure is kept so the dialog still closes and Execute can return;
                        // it is raised after the timer is disposed.
                        error = ex;
                    }
                    // Closed here only when onShown did not already close it, for example by
                    // clicking OK.
                    if (dialog.Visible)
                    {
                        dialog.Close();
                    }
                };
                timer.Start();
                Assert.True(action.Execute(null));
            }
            if (error != null)
            {
                // Raises the callback's failure on the test thread once the dialog is gone.
                throw error;
            }
        }

        /// <summary>
        /// Searches all descendants. Single throws unless exactly one control has that name, so a
        /// renamed or duplicated control fails the test instead of being acted on by mistake.
        /// </summary>
        private static T Find<T>(Control parent, string sName) where T : Control
        {
            return (T)parent.Controls.Find(sName, true).Single();
        }

        [Fact]
        public void OptionDialog_OkSavesEveryPanel()
        {
            // Both folders are fresh paths under the fixture root and are not created here.
            string sRecvDir = Path.Combine(m_fixture.Root, "option-recv");
            string sExportDir = Path.Combine(m_fixture.Root, "option-export");
            try
            {
                RunOptionDialog((dialog, panels) =>
                {
                    Assert.IsType<OptionRecvLogPanel>(panels[0]);
                    // Before any change, the receive panel shows the backup log directory that the
                    // fixture set up.
                    Assert.Equal(m_fixture.BackupLogDir, Find<TextBox>(panels[0], "textBoxDir").Text);
                    Find<TextBox>(panels[0], "textBoxDir").Text = sRecvDir;
                    Find<CheckBox>(panels[1], "checkBoxEnable").Checked = true;
                    Find<TextBox>(panels[1], "textBoxDir").Text = sExportDir;
                    // The span combo starts at index 3 and is moved to 4. The settings file stores
                    // the index, so Setup.PeriodTime changes from "3" to "4" below.
                    Assert.Equal(3, Find<ComboBox>(panels[2], "comboBoxSpan").SelectedIndex);
                    Find<ComboBox>(panels[2], "comboBoxSpan").SelectedIndex = 4;
                    Find<CheckBox>(panels[2], "checkBoxExecute").Checked = true;
                    Find<CheckBox>(panels[2], "checkBoxMinimize").Checked = true;
                    // Received logs of other tests may lie in the old folder: confirm the move.
                    using (new MessageBoxAnswer(DialogResult.OK))
                    {
                        Find<Button>(dialog, "buttonOK").PerformClick();
                    }
                    Assert.False(dialog.Visible);
                });

                // Each panel's change is read back: the receive folder, export enabled "1" with
                // its folder, PeriodTime "4" and the startup flags. OnlyTasktray also reads "1"
                // once Minimize is checked.
                Assert.Equal(sRecvDir, ReadIni(IniFile, "Setup", "Setup.LogSaveDir"));
                Assert.Equal("1", ReadIni(IniFile, "AutoExport", "AutoExport.Enable"));
                Assert.Equal(sExportDir, ReadIni(IniFile, "AutoExport", "AutoExport.Dir"));
                Assert.Equal("4", ReadIni(IniFile, "Setup", "Setup.PeriodTime"));
                Assert.Equal("1", ReadIni(IniFile, "Setup", "Setup.AutoExec"));
                Assert.Equal("1", ReadIni(IniFile, "Setup", "Setup.Minimize"));
                Assert.Equal("1", ReadIni(IniFile, "Setup", "Setup.OnlyTasktray"));
                // Autostart is written as a value under the current user's Run key. Its command
                // carries the tray and auto switches with the plug-in's autoexec file.
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Run"))
                {
                    string sCommand = (string)key.GetValue("LMU プラグイン");
                    Assert.Contains(@"-ws Tray -auto plugins\LMU\autoexec.xml", sCommand);
                }

                // Turning autostart off again removes the Run value.
                RunOptionDialog((dialog, panels) =>
                {
                    Assert.True(Find<CheckBox>(panels[2], "checkBoxExecute").Checked);
                    Find<CheckBox>(panels[2], "checkBoxExecute").Checked = false;
                    Find<Button>(dialog, "buttonOK").PerformClick();
                });
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Run"))
                {
                    Assert.Null(key.GetValue("LMU プラグイン"));
                }
            }
            finally
            {
                // Puts the receive folder back and disables export so later tests see the starting
                // settings, even after a failed assertion.
                LogFoldersReset();
            }
        }

        /// <summary>
        /// Writes straight to the settings file without the dialog. PeriodTime and the startup
        /// flags keep whatever the last test left.
        /// </summary>
        private void LogFoldersReset()
        {
            ProfIO.SetFileName(IniFile);
            ProfIO.Write("Setup", "Setup.LogSaveDir", m_fixture.BackupLogDir);
            ProfIO.Write("AutoExport", "AutoExport.Enable", 0);
        }

        [Fact]
        public void OptionPanels_CheckSettings_RefuseBadFolders()
        {
            // A regular file used as a parent makes sUnwritable a folder path that cannot be
            // created.
            string sFile = Path.Combine(m_fixture.Root, "a-file");
            File.WriteAllText(sFile, "");
            string sUnwritable = Path.Combine(sFile, "sub");
            Bean device = Device("chk", "00:00:00:00:00:01");
            // A log in this device's folder leaves files in the current receive folder, which is
            // what brings the move question checked below.
            string sLogDir = MakeRecvLog(device, "RecvLog_1.vbi");
            try
            {
                RunOptionDialog((dialog, panels) =>
                {
                    ILMUOptionPannel recv = (ILMUOptionPannel)panels[0];
                    ILMUOptionPannel export = (ILMUOptionPannel)panels[1];
                    TextBox recvDir = Find<TextBox>(panels[0], "textBoxDir");

                    // Each refusal shows one message box. Count is 2 after the empty and the
                    // unwritable folder, and is still 2 after the valid folder passes.
                    using (MessageBoxAnswer answer = new MessageBoxAnswer(DialogResult.OK))
                    {
                        recvDir.Text = "";
                        Assert.False(recv.CheckSettings());
                        recvDir.Text = sUnwritable;
                        Assert.False(recv.CheckSettings());
                        Assert.Equal(2, answer.Count);
                        recvDir.Text = m_fixture.BackupLogDir;
                        Assert.True(recv.CheckSettings());
                        Assert.Equal(2, answer.Count);
                    }
                    // Moving away from a folder that holds received logs asks first.
                    recvDir.Text = Path.Combine(m_fixture.Root, "elsewhere");
                    // Cancel on the move question keeps the panel refusing; the same change passes
                    // once the answer is OK.
                    using (MessageBoxAnswer answer = new MessageBoxAnswer(DialogResult.Cancel))
                    {
                        Assert.False(recv.CheckSettings());
                        Assert.Equal(1, answer.Count);
                    }
                    using (MessageBoxAnswer answer = new MessageBoxAnswer(DialogResult.OK))
                    {
                        Assert.True(recv.CheckSettings());
                    }

                    CheckBox enable = Find<CheckBox>(panels[1], "checkBoxEnable");
                    TextBox exportDir = Find<TextBox>(panels[1], "textBoxDir");
                    // With export disabled, an empty folder passes with no message. Once enabled,
                    // the empty and the unwritable folder are each refused with one message, 2 in
                    // all.
                    using (MessageBoxAnswer answer = new MessageBoxAnswer(DialogResult.OK))
                    {
                        enable.Checked = false;
                        exportDir.Text = "";
                        Assert.True(export.CheckSettings());
                        enable.Checked = true;
                        Assert.False(export.CheckSettings());
                        exportDir.Text = sUnwritable;
                        Assert.False(export.CheckSettings());
                        Assert.Equal(2, answer.Count);
                    }
                });
            }
            finally
            {
                // Removes the device folder made above so the receive root holds no extra logs
                // afterwards.
                Directory.Delete(sLogDir, true);
            }
        }

        [Fact]
        public void OptionDialog_UnwritableExportFolder_AsksForAnotherFirst()
        {
            // The stored export folder lies under a regular file, so it cannot be written when the
            // dialog opens.
            string sFile = Path.Combine(m_fixture.Root, "export-file");
            File.WriteAllText(sFile, "");
            string sNewDir = Path.Combine(m_fixture.Root, "export-new");
            ProfIO.SetFileName(IniFile);
            ProfIO.Write("AutoExport", "AutoExport.Enable", 1);
            ProfIO.Write("AutoExport", "AutoExport.Dir", Path.Combine(sFile, "sub"));
            // Records the order in which dialogs appear. The test expects the access-denied folder
            // dialog first, then the options dialog showing the folder chosen in it.
            List<string> shown = new List<string>();
            try
            {
                RunOptionDialog((dialog, panels) =>
                {
                    shown.Add("options " + Find<TextBox>(panels[1], "textBoxDir").Text);
                }, folderDialog =>
                {
                    // Records the folder dialog's type name, then enters and confirms the new
                    // folder so the options dialog can open.
                    shown.Add(folderDialog.GetType().Name);
                    Find<TextBox>(folderDialog, "textBoxDir").Text = sNewDir;
                    Find<Button>(folderDialog, "buttonOK").PerformClick();
                });
                // The chosen folder is stored even though OK is never pressed in the options
                // dialog; RunOptionDialog just closes it.
                Assert.Equal(new[] { "AutoExportDirAccessDeny", "options " + sNewDir }, shown);
                Assert.Equal(sNewDir, ReadIni(IniFile, "AutoExport", "AutoExport.Dir"));
            }
            finally
            {
                LogFoldersReset();
            }
        }

        [Fact]
        public void TargetHook_NeedsRecvLogFilesOfEveryDevice()
        {
            // Three devices: one with a log directly in its folder, one with a log only in a
            // subfolder, and one with no folder at all.
            Bean withLog = Device("t1", "00:11:22:33:44:01");
            Bean nestedOnly = Device("t2", "00:11:22:33:44:02");
            Bean noFolder = Device("t3", "00:11:22:33:44:03");
            MakeRecvLog(withLog, "RecvLog_20260101.vbi");
            string sNested = Path.Combine(Plugin.GetInternalLogSaveDirSub(nestedOnly), "sub");
            Directory.CreateDirectory(sNested);
            File.WriteAllText(Path.Combine(sNested, "RecvLog_1.vbi"), "log");

            IIsTargetDeviceHook hook = Plugin.GetTargetDeviceHook("LMU", "LMUIsTargetDeviceHook");
            // A list counts as a target only when each device has a receive-log file directly in
            // its own folder. A file in a subfolder does not count, and an empty list is a target.
            Assert.True(hook.IsTarget(new List<Bean> { withLog }));
            Assert.False(hook.IsTarget(new List<Bean> { withLog, nestedOnly }));
            Assert.False(hook.IsTarget(new List<Bean> { noFolder }));
            Assert.True(hook.IsTarget(new List<Bean>()));
            // An unknown hook name gives null.
            Assert.Null(Plugin.GetTargetDeviceHook("LMU", "Other"));
        }

        [Fact]
        public void DeleteHook_AsksOnlyForLogs_AndDeletesTheDevicesData()
        {
            Bean withLog = Device("d1", "00:22:33:44:55:01");
            Bean noLog = Device("d2", "00:22:33:44:55:02");
            // Both devices get a settings file, but only d1 gets a receive log.
            string sLogDir = MakeRecvLog(withLog, "RecvLog_1.vbi");
            string sSetting = Plugin.GetInternalDeviceSettingFileName(withLog);
            File.WriteAllText(sSetting, "setting");
            string sOtherSetting = Plugin.GetInternalDeviceSettingFileName(noLog);
            File.WriteAllText(sOtherSetting, "setting");

            IDeviceDeleteHook hook = Plugin.GetDeviceDeleteHook("LMU", "LMUDeviceListDeleteHook");
            hook.Init(m_fixture.AppContext, new List<Bean> { withLog, noLog });

            // With No as the answer, deleting only d2 asks nothing and goes ahead. Adding d1,
            // which has logs, asks once, and No refuses the delete.
            using (MessageBoxAnswer answer = new MessageBoxAnswer(DialogResult.No))
            {
                Assert.True(hook.ConfirmDelete(new StringCollection { "d2" }));
                Assert.Equal(0, answer.Count);
                Assert.False(hook.ConfirmDelete(new StringCollection { "d2", "d1" }));
                Assert.Equal(1, answer.Count);
            }
            using (MessageBoxAnswer answer = new MessageBoxAnswer(DialogResult.Yes))
            {
                Assert.True(hook.ConfirmDelete(new StringCollection { "d1" }));
            }

            // Deleted removes d1's log folder and settings file and leaves d2's settings file
            // alone.
            Assert.True(hook.Deleted(new StringCollection { "d1" }));
            Assert.False(Directory.Exists(sLogDir));
            Assert.False(File.Exists(sSetting));
            Assert.True(File.Exists(sOtherSetting));

            // A settings file that cannot be deleted brings the failure message and false.
            File.Delete(sOtherSetting);
            Directory.CreateDirectory(sOtherSetting);
            using (MessageBoxAnswer answer = new MessageBoxAnswer(DialogResult.OK))
            {
                Assert.False(hook.Deleted(new StringCollection { "d2" }));
                Assert.Equal(1, answer.Count);
            }
            // Frees the path again for other tests.
            Directory.Delete(sOtherSetting);
        }

        [Fact]
        public void ImportHook_ReadsConfigFiles_V3First()
        {
            string sFolder = Path.Combine(m_fixture.Root, "import");
            Directory.CreateDirectory(sFolder);
            // Two files share one MAC address, and the _v3 form is read in place of the plain one.
            // A second MAC address has only the plain form, and a malformed file is left out.
            File.WriteAllText(Path.Combine(sFolder, "config_001A2B3C4D5E.xml"),
                "<MfpConfig><RegistrationName>old form</RegistrationName><TcpSocketPort>1</TcpSocketPort></MfpConfig>");
            File.WriteAllText(Path.Combine(sFolder, "config_001A2B3C4D5E_v3.xml"),
                "<MfpConfig><RegistrationName>Office</RegistrationName><HostAddress>127.0.0.9</HostAddress>" +
                "<AdministratorPasswordSaved>1</AdministratorPasswordSaved><AdministratorPassword>pw</AdministratorPassword>" +
                "<TcpSocketPort>9100</TcpSocketPort><TcpSocketSslPort>9101</TcpSocketSslPort></MfpConfig>");
            File.WriteAllText(Path.Combine(sFolder, "config_0000AABBCCDD.xml"),
                "<MfpConfig><RegistrationName>Second</RegistrationName><AdministratorPasswordSaved>0</AdministratorPasswordSaved>" +
                "<AdministratorPassword>hidden</AdministratorPassword></MfpConfig>");
            File.WriteAllText(Path.Combine(sFolder, "config_broken.xml"), "<MfpConfig>");
            // The fixture's old folder is switched to this directory before the hook reads it.
            m_fixture.SetOldFolder(sFolder);

            Bean seed = new Bean();
            // IsLMUTargetDevice set on the seed bean appears on the imported devices, as the
            // office check below shows.
            seed.SetValue("IsLMUTargetDevice", true);
            IDeviceImportHook hook = Plugin.GetDeviceImportHook("LMU", "LMUImportHook");
            Assert.True(hook.Init(m_fixture.AppContext, seed));
            List<Bean> devices = hook.GetOldVersionDeviceList();

            // The 0000AABBCCDD device comes first, then 001A2B3C4D5E. "old form" is absent because
            // the v3 file was read for that address.
            Assert.Equal(new[] { "Second", "Office" }, devices.Select(d => d.GetValueAsString("RegistrationName")).ToArray());
            Bean office = devices[1];
            Assert.Equal("127.0.0.9", office.GetValueAsString("HostAddress"));
            Assert.True(office.GetValueAsBoolean("IsAdminPasswordSaved"));
            Assert.Equal("pw", office.GetValueAsString("AdministratorPassword"));
            Assert.Equal(9100, office.GetValueAsInteger("TcpSocketPort"));
            Assert.Equal(9101, office.GetValueAsInteger("TcpSocketSslPort"));
            Assert.True(office.GetValueAsBoolean("IsLMUTargetDevice"));
            // With AdministratorPasswordSaved 0, the password in the file is not kept and reads as
            // an empty string.
            Assert.Equal("", devices[0].GetValueAsString("AdministratorPassword"));

            // The branded key names no folder: nothing to import.
            Bean branded = new Bean();
            branded.SetValue("IsGeneric", false);
            IDeviceImportHook brandedHook = Plugin.GetDeviceImportHook("LMU", "LMUImportHook");
            // Checked only when the machine holds no old-version setup path in the registry,
            // because otherwise the result would depend on that machine.
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\DRADEVIO\Log Management Utility"))
            {
                if (key == null || key.GetValue("OldVersionSetupFilePath") == null)
                {
                    brandedHook.Init(branded, seed);
                    Assert.Empty(brandedHook.GetOldVersionDeviceList());
                }
            }
        }

        [Fact]
        public void ProfIO_ReadsAndWritesSectionsAndKeys()
        {
            // Neither the file nor its prof folder exists before the first write.
            string sFile = Path.Combine(m_fixture.Root, "prof", "test.ini");
            string sValue = "unchanged";
            int nValue = -1;

            // Naming a missing file succeeds, and reading from it fails with the ref value left
            // unchanged. The refused empty name leaves sFile current, as the writes below land
            // there.
            Assert.True(ProfIO.SetFileName(sFile));
            Assert.False(ProfIO.Read("Setup", "Setup.LogSaveDir", ref sValue));
            Assert.Equal("unchanged", sValue);
            Assert.False(ProfIO.SetFileName(""));

            Assert.True(ProfIO.Write("Setup", "Setup.LogSaveDir", @"C:\Logs"));
            Assert.True(ProfIO.Write("Other", "Other.Count", 7));
            Assert.True(ProfIO.Write("Setup", "Setup.PeriodTime", 2));
            Assert.True(ProfIO.Write("Setup", "Setup.LogSaveDir", @"D:\Logs"));
            // Sections keep the order in which they first appeared, new keys go under their
            // section, and an existing key is replaced in place: LogSaveDir stays the first line,
            // now D:\Logs.
            Assert.Equal(new[] { "[Setup]", @"Setup.LogSaveDir=D:\Logs", "Setup.PeriodTime=2", "[Other]", "Other.Count=7" }, File.ReadAllLines(sFile));

            // Section and key names match regardless of case.
            Assert.True(ProfIO.Read("setup", "SETUP.logsavedir", ref sValue));
            Assert.Equal(@"D:\Logs", sValue);
            Assert.True(ProfIO.Read("Other", "Other.Count", ref nValue));
            Assert.Equal(7, nValue);
            // A text value read into an int fails, and so does a key looked up in the wrong
            // section.
            Assert.False(ProfIO.Read("Setup", "Setup.LogSaveDir", ref nValue));
            Assert.False(ProfIO.Read("Other", "Setup.PeriodTime", ref nValue));

            // Each thread reads and writes the file it named.
            string sOther = Path.Combine(m_fixture.Root, "prof", "other.ini");
            // The thread names its own file and writes it 50 times while this thread reads from
            // sFile. Every read succeeds, and the last write leaves T.Value=49.
            Thread thread = new Thread(() =>
            {
                ProfIO.SetFileName(sOther);
                for (int i = 0; i < 50; i++)
                {
                    ProfIO.Write("T", "T.Value", i);
                }
            });
            thread.Start();
            for (int i = 0; i < 50; i++)
            {
                Assert.True(ProfIO.Read("Other", "Other.Count", ref nValue));
            }
            thread.Join();
            Assert.Equal(new[] { "[T]", "T.Value=49" }, File.ReadAllLines(sOther));
            // None of the other thread's writes reached sFile.
            Assert.DoesNotContain("[T]", File.ReadAllLines(sFile));
        }
    }
}
