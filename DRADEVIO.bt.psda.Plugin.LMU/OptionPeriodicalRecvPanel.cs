/*
 * Options panel for periodic receiving. It loads and saves a span index, a minimize flag and a
 * tray-only flag in Settings\LogUser.ini under the document folder. It reflects start-with-Windows
 * as a value, named by Message.AppNameFull, under the current user's Run key. SetParent sets
 * SelectedIndex against the five items added in the Load handler, so the control must have loaded
 * first. DoSaveSettingsToFile writes the same keys back and adds or removes the Run value to match
 * the check box.
 */
using System;
using System.Windows.Forms;
using Microsoft.Win32;
using System.IO;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    public partial class OptionPeriodicalRecvPanel : UserControl, ILMUOptionPannel
    {                       
        LMUOption m_lmuOption;
        private string m_sDocFolder;

        private const string m_sSectionSetup = "Setup";
        /// <summary>
        /// Key names carry the section as a prefix, e.g. "Setup.PeriodTime", while the section is
        /// also passed to ProfIO on its own.
        /// </summary>
        private const string m_sKeyPeriodTime = m_sSectionSetup + "." + "PeriodTime";
        private const string m_sKeyAutoExec = m_sSectionSetup + "." + "AutoExec";
        private const string m_sKeyMinimize = m_sSectionSetup + "." + "Minimize";
        private const string m_sKeyOnlyTasktray = m_sSectionSetup + "." + "OnlyTasktray";

        private const string m_sSubKey = @"Software\Microsoft\Windows\CurrentVersion\Run";

        public OptionPeriodicalRecvPanel()
        {
            InitializeComponent();
        }

        private void OptionPeriodicalRecvPanel_Load(object sender, EventArgs e)
        {
            // The order fixes the stored index: 0 is 30 s, 1 is 45 s, 2 is 60 s, 3 is 90 s, 4 is
            // 120 s.
            comboBoxSpan.Items.Add(Message.Option_PeriodicalRecv_Timeout_30);
            comboBoxSpan.Items.Add(Message.Option_PeriodicalRecv_Timeout_45);
            comboBoxSpan.Items.Add(Message.Option_PeriodicalRecv_Timeout_60);
            comboBoxSpan.Items.Add(Message.Option_PeriodicalRecv_Timeout_90);
            comboBoxSpan.Items.Add(Message.Option_PeriodicalRecv_Timeout_120);
        }

        public void SetParent(LMUOption lmuOption)
        {
            m_lmuOption = lmuOption;
            m_sDocFolder = lmuOption.DocumentFolder;
            string iniFile = Path.Combine(m_sDocFolder, @"Settings\LogUser.ini");
            ProfIO.SetFileName(iniFile);

            int span = 0;
            // If the value cannot be read, index 1 is used, which selects the 45-second entry.
            if (!ProfIO.Read(m_sSectionSetup, m_sKeyPeriodTime, ref span))
            {
                span = 1;
            }
            comboBoxSpan.SelectedIndex = span;

            bool autoexec = false;
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(m_sSubKey, true))
            {
                if (key != null)
                {
                    // Only the presence of the value counts; its command text is not compared.
                    if (key.GetValue(Message.AppNameFull) != null)
                    {
                        autoexec = true;
                    }
                }
            }
            checkBoxExecute.Checked = autoexec;

            bool minimize = false;
            int iMin = 0;
            // A missing Minimize value means unchecked; any nonzero stored value means checked.
            if (!ProfIO.Read(m_sSectionSetup, m_sKeyMinimize, ref iMin))
            {
                minimize = false;
            }
            else
            {
                minimize = iMin != 0;
            }
            checkBoxMinimize.Checked = minimize;

            bool onlytasktray = false;
            int iOnlyTask = 0;
            // Unlike Minimize, a missing OnlyTasktray value defaults to checked.
            if (!ProfIO.Read(m_sSectionSetup, m_sKeyOnlyTasktray, ref iOnlyTask))
            {
                onlytasktray = true;
            }
            else
            {
                onlytasktray = iOnlyTask != 0;
            }
            checkBoxOnlyTasktray.Checked = onlytasktray;
        }

        public bool CheckSettings()
        {
            return true;
        }

        public void DoSaveSettingsToFile()
        {
            string iniFile = Path.Combine(m_sDocFolder, @"Settings\LogUser.ini");
            // ProfIO is used through static calls with a current file name, so it is pointed back
            // at LogUser.ini before writing.
            ProfIO.SetFileName(iniFile);
            ProfIO.Write(m_sSectionSetup, m_sKeyPeriodTime, comboBoxSpan.SelectedIndex);

            int iAutoExe = (checkBoxExecute.Checked == false) ? 0 : 1;
            // AutoExec is written to the ini file, but SetParent takes the check box state from
            // the registry instead.
            ProfIO.Write(m_sSectionSetup, m_sKeyAutoExec, iAutoExe);
            // The executable path is quoted so that a path with spaces stays one argument.
            string sCommand = string.Format(@"""{0}"" -ws Tray -auto plugins\LMU\autoexec.xml", Application.ExecutablePath);
            if (checkBoxExecute.Checked)
            {
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(m_sSubKey))
                {
                    // CreateSubKey opens or creates the Run key, and SetValue replaces any earlier
                    // command under the same name.
                    key.SetValue(Message.AppNameFull, sCommand);
                }
            }
            else
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(m_sSubKey, true))
                {
                    if (key != null)
                    {
                        // DeleteValue throws for a value that does not exist, so it is called only
                        // when the value is present.
                        if (key.GetValue(Message.AppNameFull) != null)
                        {
                            key.DeleteValue(Message.AppNameFull);
                        }
                    }
                }
            }

            int iMin = (checkBoxMinimize.Checked == false) ? 0 : 1;
            ProfIO.Write(m_sSectionSetup, m_sKeyMinimize, iMin);

            int iOnlyTask = (checkBoxOnlyTasktray.Checked == false) ? 0 : 1;
            ProfIO.Write(m_sSectionSetup, m_sKeyOnlyTasktray, iOnlyTask);
        }
    }
}
