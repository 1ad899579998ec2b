namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// Shown when the receive-log folder cannot be written; OK saves another folder.
    /// </summary>
    public class LogSaveDirAccessDeny : FolderSelectForm
    {
        public LogSaveDirAccessDeny()
        {
            ApplyOwnResources(typeof(LogSaveDirAccessDeny));
        }

        public bool IsLogSaveDirAccessible()
        {
            return LMUPlugin.IsDirectoryAccessible(GetCurrentDir());
        }
    }
}
