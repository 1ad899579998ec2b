namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// Asks once for the receive-log folder: shown while Setup.LogSaveDir has never been saved;
    /// OK saves the folder shown or another one.
    /// </summary>
    public class LogSaveDirConfirm : FolderSelectForm
    {
        public LogSaveDirConfirm()
        {
            ApplyOwnResources(typeof(LogSaveDirConfirm));
        }

        public bool IsShowSaveDir()
        {
            bool bSet;
            LogFolders.GetLogSaveDir(m_sDocFolder, out bSet);
            return !bSet;
        }
    }
}
