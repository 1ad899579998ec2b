namespace DRADEVIO.bt.psda.Plugin.LMU.JobLog
{
    /// <summary>
    /// Error code
    /// </summary>
    public enum ErrGroup
    {
        /// <summary> Input parameter is invalid.</summary>
        ErrParameter = 1,
        /// <summary> Disk space is insufficient </summary>
        ErrDiskSpace = 2,
        /// <summary> When input a directory, binary file dose not exist.</summary>
        ErrBinExist = 3,
        /// <summary> An Exception occurred when opening the file.</summary>
        ErrBinOpen = 4,
        /// <summary> An Exception occurred while writing to a file.</summary>
        ErrBinWrite = 5,
        /// <summary> An Exception occurred when closing the file.</summary>
        ErrBinClose = 6,
        /// <summary> The file could not be deleted.</summary>
        ErrBinFileDelete = 7,
        /// <summary> An Exception occurred while processing the xml file.</summary>
        ErrXmlFile = 8,
        /// <summary> The JobLog format is invalid.</summary>
        ErrJobLogFormat = 9,
        /// <summary> The JobLog version is invalid.</summary>
        ErrJobLogVersion = 10,
        /// <summary> Cancel button was pressed.</summary>        
        ErrUserCancel = 11,
        /// <summary> A conversion error occurred.</summary>
        ErrConvertJobLog = 12,
        /// <summary> An internal process occurs.</summary>
        ErrInternal = 13
    }
}
