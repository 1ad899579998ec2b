using System;
using System.IO;
using System.Windows.Forms;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// The folders the plug-in's settings in Settings\LogUser.ini name: the receive-log folder
    /// (Setup.LogSaveDir, the key LMUPlugin.GetInternalLogSaveDirRoot reads) and the auto-export
    /// settings ([AutoExport] AutoExport.Enable = 0/1, AutoExport.Dir), with the drive checks the
    /// dialogs and option panels make.
    /// </summary>
    internal static class LogFolders
    {
        public const string SectionSetup = "Setup";
        public const string KeyLogSaveDir = SectionSetup + "." + "LogSaveDir";
        public const string SectionAutoExport = "AutoExport";
        public const string KeyAutoExportEnable = SectionAutoExport + "." + "Enable";
        public const string KeyAutoExportDir = SectionAutoExport + "." + "Dir";

        public static string GetIniFile(string sDocFolder)
        {
            return Path.Combine(sDocFolder, @"Settings\LogUser.ini");
        }

        /// <summary>
        /// Setup.LogSaveDir, or DocumentFolder\ReceivedLog when it is not set.
        /// </summary>
        public static string GetLogSaveDir(string sDocFolder, out bool bSet)
        {
            ProfIO.SetFileName(GetIniFile(sDocFolder));
            string sDir = null;
            bSet = ProfIO.Read(SectionSetup, KeyLogSaveDir, ref sDir) && sDir.Length > 0;
            return bSet ? sDir : Path.Combine(sDocFolder, "ReceivedLog");
        }

        public static string GetLogSaveDir(string sDocFolder)
        {
            bool bSet;
            return GetLogSaveDir(sDocFolder, out bSet);
        }

        public static bool SetLogSaveDir(string sDocFolder, string sDir)
        {
            ProfIO.SetFileName(GetIniFile(sDocFolder));
            return ProfIO.Write(SectionSetup, KeyLogSaveDir, sDir);
        }

        public static bool IsAutoExportEnabled(string sDocFolder)
        {
            ProfIO.SetFileName(GetIniFile(sDocFolder));
            int nEnable = 0;
            return ProfIO.Read(SectionAutoExport, KeyAutoExportEnable, ref nEnable) && nEnable != 0;
        }

        /// <summary>
        /// AutoExport.Dir, or DocumentFolder\ExportedLog when it is not set.
        /// </summary>
        public static string GetAutoExportDir(string sDocFolder)
        {
            ProfIO.SetFileName(GetIniFile(sDocFolder));
            string sDir = null;
            if (!ProfIO.Read(SectionAutoExport, KeyAutoExportDir, ref sDir) || sDir.Length == 0)
            {
                sDir = Path.Combine(sDocFolder, "ExportedLog");
            }
            return sDir;
        }

        public static bool SetAutoExport(string sDocFolder, bool bEnable, string sDir)
        {
            ProfIO.SetFileName(GetIniFile(sDocFolder));
            return ProfIO.Write(SectionAutoExport, KeyAutoExportEnable, bEnable ? 1 : 0)
                && ProfIO.Write(SectionAutoExport, KeyAutoExportDir, sDir);
        }

        /// <summary>
        /// The drive holding the folder (the longest matching root), or null.
        /// </summary>
        private static DriveInfo GetDrive(string sDir)
        {
            string sFull;
            try
            {
                sFull = Path.GetFullPath(sDir);
            }
            catch (Exception)
            {
                return null;
            }
            DriveInfo found = null;
            foreach (DriveInfo drive in DriveInfo.GetDrives())
            {
                string sRoot = drive.RootDirectory.FullName;
                if (sFull.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase)
                    && (found == null || sRoot.Length > found.RootDirectory.FullName.Length))
                {
                    found = drive;
                }
            }
            return found;
        }

        public static bool IsFixedDrive(string sDir)
        {
            DriveInfo drive = GetDrive(sDir);
            return drive != null && drive.DriveType == DriveType.Fixed;
        }

        /// <summary>
        /// True for an NTFS drive. Where Windows drive formats do not exist (Mono on Unix), every
        /// format but the FAT family passes, since those lack what NTFS gives the logs (large
        /// files, access rights).
        /// </summary>
        public static bool IsNtfsDrive(string sDir)
        {
            DriveInfo drive = GetDrive(sDir);
            if (drive == null)
            {
                return false;
            }
            string sFormat;
            try
            {
                sFormat = drive.DriveFormat ?? "";
            }
            catch (Exception)
            {
                return false;
            }
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                return string.Equals(sFormat, "NTFS", StringComparison.OrdinalIgnoreCase);
            }
            string sLower = sFormat.ToLowerInvariant();
            return !(sLower.Contains("fat") || sLower == "msdos");
        }

        /// <summary>
        /// Why the folder cannot be created or written, or null when it can: one file is written
        /// and removed again.
        /// </summary>
        public static string GetAccessError(string sDir)
        {
            try
            {
                Directory.CreateDirectory(sDir);
                string sProbe = Path.Combine(sDir, Path.GetRandomFileName());
                File.WriteAllBytes(sProbe, new byte[] { 0 });
                File.Delete(sProbe);
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
            return null;
        }

        /// <summary>
        /// The receive-log folder must be given, on a fixed drive, on NTFS and writable. Tells the
        /// user the first rule broken.
        /// </summary>
        public static bool CheckLogSaveDir(IWin32Window owner, string sDir)
        {
            if (string.IsNullOrEmpty(sDir))
            {
                return ShowError(owner, Message.Option_RecvLog_FolderSelect);
            }
            if (!IsFixedDrive(sDir))
            {
                return ShowError(owner, Message.Option_RecvLog_Not_FixedDrive);
            }
            if (!IsNtfsDrive(sDir))
            {
                return ShowError(owner, Message.Option_RecvLog_Not_NTFSDrive);
            }
            string sError = GetAccessError(sDir);
            if (sError != null)
            {
                return ShowError(owner, string.Format(Message.Common_Folder_AccessDeny, sDir, sError));
            }
            return true;
        }

        /// <summary>
        /// The auto-export folder must be given and writable.
        /// </summary>
        public static bool CheckAutoExportDir(IWin32Window owner, string sDir)
        {
            if (string.IsNullOrEmpty(sDir))
            {
                return ShowError(owner, Message.Option_AutoExport_FolderSelect);
            }
            string sError = GetAccessError(sDir);
            if (sError != null)
            {
                return ShowError(owner, string.Format(Message.Common_Folder_AccessDeny, sDir, sError));
            }
            return true;
        }

        /// <summary>
        /// Lets the user pick a folder, starting at the one in the text box; OK puts it there.
        /// </summary>
        public static void BrowseFolder(IWin32Window owner, TextBox textBoxDir, string sDescription)
        {
            using (FolderBrowserDialog dialog = new FolderBrowserDialog())
            {
                dialog.Description = sDescription;
                dialog.SelectedPath = textBoxDir.Text;
                if (dialog.ShowDialog(owner) == DialogResult.OK)
                {
                    textBoxDir.Text = dialog.SelectedPath;
                }
            }
        }

        private static bool ShowError(IWin32Window owner, string sMessage)
        {
            MessageBox.Show(owner, sMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            return false;
        }
    }
}
