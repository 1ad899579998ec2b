namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// Shown when the receive-log folder is not on an NTFS drive; OK saves another folder.
    /// </summary>
    public class LogSaveDirChange : FolderSelectForm
    {
        public LogSaveDirChange()
        {
            ApplyOwnResources(typeof(LogSaveDirChange));
        }

        public bool IsLogSaveDirNTFS()
        {
            return LogFolders.IsNtfsDrive(GetCurrentDir());
        }
    }
}
