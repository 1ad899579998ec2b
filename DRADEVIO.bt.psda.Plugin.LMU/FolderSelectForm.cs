using System;
using System.Windows.Forms;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// The dialog the folder checks show: it tells what is wrong with a folder and lets the
    /// user pick another one, which OK checks and saves.
    /// </summary>
    public partial class FolderSelectForm : Form
    {
        protected string m_sDocFolder;
        private string m_sMessage = "";

        public FolderSelectForm()
        {
            InitializeComponent();
            ResourceLayout.Apply(this, typeof(FolderSelectForm));
        }

        /// <summary>
        /// Applies the derived dialog's title and message from its own resources.
        /// </summary>
        protected void ApplyOwnResources(Type type)
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(type);
            resources.ApplyResources(this, "$this");
            m_sMessage = resources.GetString("labelMessage.Text") ?? "";
        }

        public void SetDocumentFolder(string sDocFolder)
        {
            m_sDocFolder = sDocFolder;
        }

        /// <summary>
        /// The folder the dialog starts with.
        /// </summary>
        protected virtual string GetCurrentDir()
        {
            return LogFolders.GetLogSaveDir(m_sDocFolder);
        }

        /// <summary>
        /// Checks the chosen folder, telling the user what is wrong.
        /// </summary>
        protected virtual bool CheckDir(string sDir)
        {
            return LogFolders.CheckLogSaveDir(this, sDir);
        }

        protected virtual bool SaveDir(string sDir)
        {
            return LogFolders.SetLogSaveDir(m_sDocFolder, sDir);
        }

        protected virtual string BrowseDescription
        {
            get { return Message.Option_RecvLog_FolderSelect; }
        }

        private void FolderSelectForm_Load(object sender, EventArgs e)
        {
            string sDir = GetCurrentDir();
            textBoxDir.Text = sDir;
            labelMessage.Text = string.Format(m_sMessage, sDir);
            Utility.InitFormStyle(this);
        }

        private void buttonBrowse_Click(object sender, EventArgs e)
        {
            LogFolders.BrowseFolder(this, textBoxDir, BrowseDescription);
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            string sDir = textBoxDir.Text.Trim();
            if (!CheckDir(sDir))
            {
                textBoxDir.Focus();
                return;
            }
            if (!SaveDir(sDir))
            {
                return;
            }
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}
