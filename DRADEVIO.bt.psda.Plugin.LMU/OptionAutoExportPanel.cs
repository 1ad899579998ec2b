/*
 * An option panel that loads the auto-export switch and folder from LogFolders in SetParent, lets
 * the user edit them, and writes them back in DoSaveSettingsToFile after CheckSettings has passed.
 * The folder box and Browse button are enabled only while the switch is on.
 */
using System;
using System.Windows.Forms;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// Option panel of the auto-export ([AutoExport] AutoExport.Enable and AutoExport.Dir in
    /// LogUser.ini).
    /// </summary>
    public partial class OptionAutoExportPanel : UserControl, ILMUOptionPannel
    {
        LMUOption m_lmuOption;
        private string m_sDocFolder;

        public OptionAutoExportPanel()
        {
            InitializeComponent();
            ResourceLayout.Apply(this);
        }

        /// <summary>
        /// Must run before DoSaveSettingsToFile, which writes to the document folder taken here.
        /// UpdateEnabled is called directly because setting Checked raises CheckedChanged only when
        /// the value changes.
        /// </summary>
        public void SetParent(LMUOption lmuOption)
        {
            m_lmuOption = lmuOption;
            m_sDocFolder = lmuOption.DocumentFolder;
            checkBoxEnable.Checked = LogFolders.IsAutoExportEnabled(m_sDocFolder);
            textBoxDir.Text = LogFolders.GetAutoExportDir(m_sDocFolder);
            UpdateEnabled();
        }

        /// <summary>
        /// With auto-export on, its folder must be given and writable.
        /// </summary>
        public bool CheckSettings()
        {
            // With auto-export off the folder is not checked, so an empty folder is accepted.
            if (!checkBoxEnable.Checked)
            {
                return true;
            }
            if (!LogFolders.CheckAutoExportDir(this, textBoxDir.Text.Trim()))
            {
                textBoxDir.Focus();
                return false;
            }
            return true;
        }

        public void DoSaveSettingsToFile()
        {
            // The trimmed folder is stored even when auto-export is off, so a folder typed earlier
            // is kept for later.
            LogFolders.SetAutoExport(m_sDocFolder, checkBoxEnable.Checked, textBoxDir.Text.Trim());
        }

        private void UpdateEnabled()
        {
            textBoxDir.Enabled = checkBoxEnable.Checked;
            buttonBrowse.Enabled = checkBoxEnable.Checked;
        }

        private void checkBoxEnable_CheckedChanged(object sender, EventArgs e)
        {
            UpdateEnabled();
        }

        private void buttonBrowse_Click(object sender, EventArgs e)
        {
            LogFolders.BrowseFolder(this, textBoxDir, Message.Option_AutoExport_FolderSelect);
        }
    }
}
