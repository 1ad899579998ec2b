/*
 * An option panel for the receive-log folder. SetParent loads the saved folder into the box and
 * keeps it in m_sSavedDir. CheckSettings validates the typed folder through LogFolders and asks
 * for confirmation when leaving a folder that holds received logs. DoSaveSettingsToFile stores the
 * folder and makes it the new value to compare with.
 */
using System;
using System.IO;
using System.Windows.Forms;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// Option panel of the receive-log folder (Setup.LogSaveDir in LogUser.ini).
    /// </summary>
    public partial class OptionRecvLogPanel : UserControl, ILMUOptionPannel
    {
        LMUOption m_lmuOption;
        private string m_sDocFolder;
        /// <summary>
        /// Folder last loaded or saved; updating it on save means a second save in the same session
        /// compares against the new folder.
        /// </summary>
        private string m_sSavedDir;

        public OptionRecvLogPanel()
        {
            InitializeComponent();
            ResourceLayout.Apply(this);
        }

        public void SetParent(LMUOption lmuOption)
        {
            m_lmuOption = lmuOption;
            m_sDocFolder = lmuOption.DocumentFolder;
            m_sSavedDir = LogFolders.GetLogSaveDir(m_sDocFolder);
            textBoxDir.Text = m_sSavedDir;
        }

        /// <summary>
        /// The folder must be given, on a fixed NTFS drive and writable. When it changes while
        /// received logs lie in the old folder, the user confirms that they stay there.
        /// </summary>
        public bool CheckSettings()
        {
            // The trimmed text is what gets checked, and DoSaveSettingsToFile trims the same way.
            string sDir = textBoxDir.Text.Trim();
            if (!LogFolders.CheckLogSaveDir(this, sDir))
            {
                textBoxDir.Focus();
                return false;
            }

            string sOldRecvLog = Path.Combine(m_sSavedDir, "RecvLog");
            // Paths are compared as full paths, without a trailing separator and ignoring case, so
            // "C:\Logs\" and "c:\logs" count as one folder. The question comes only when the
            // folder changed and some file named RecvLog* lies anywhere under the old RecvLog
            // folder.
            if (!string.Equals(Path.GetFullPath(sDir).TrimEnd(Path.DirectorySeparatorChar), Path.GetFullPath(m_sSavedDir).TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
                && Directory.Exists(sOldRecvLog)
                && Directory.GetFiles(sOldRecvLog, "RecvLog*", SearchOption.AllDirectories).Length > 0)
            {
                // Any answer but OK returns false like a failed check; this code moves no files.
                if (MessageBox.Show(this, Message.Option_RecvLog_LogExist, Application.ProductName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question) != DialogResult.OK)
                {
                    return false;
                }
            }
            return true;
        }

        public void DoSaveSettingsToFile()
        {
            string sDir = textBoxDir.Text.Trim();
            LogFolders.SetLogSaveDir(m_sDocFolder, sDir);
            m_sSavedDir = sDir;
        }

        private void buttonBrowse_Click(object sender, EventArgs e)
        {
            LogFolders.BrowseFolder(this, textBoxDir, Message.Option_RecvLog_FolderSelect);
        }
    }
}
