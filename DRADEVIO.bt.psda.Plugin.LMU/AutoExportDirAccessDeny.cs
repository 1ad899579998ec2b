namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// Shown when auto-export is on and its folder cannot be written; OK saves another folder.
    /// </summary>
    public class AutoExportDirAccessDeny : FolderSelectForm
    {
        public AutoExportDirAccessDeny()
        {
            ApplyOwnResources(typeof(AutoExportDirAccessDeny));
        }

        /// <summary>
        /// True when auto-export is off or its folder can be written.
        /// </summary>
        public bool IsAutoExportDirAccessible()
        {
            if (!LogFolders.IsAutoExportEnabled(m_sDocFolder))
            {
                return true;
            }
            return LMUPlugin.IsDirectoryAccessible(GetCurrentDir());
        }

        protected override string GetCurrentDir()
        {
            return LogFolders.GetAutoExportDir(m_sDocFolder);
        }

        protected override bool CheckDir(string sDir)
        {
            return LogFolders.CheckAutoExportDir(this, sDir);
        }

        protected override bool SaveDir(string sDir)
        {
            return LogFolders.SetAutoExport(m_sDocFolder, true, sDir);
        }

        protected override string BrowseDescription
        {
            get { return Message.Option_AutoExport_FolderSelect; }
        }
    }
}
