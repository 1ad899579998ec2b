using System;
using System.Text;
using System.Runtime.InteropServices;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// Thin P/Invoke wrappers over the kernel32 profile functions; callers supply the buffer and
    /// its size.
    /// </summary>
    public class IniFileIO
    {
        [DllImport("KERNEL32.DLL")]
        public static extern UInt32 GetPrivateProfileString(
            string lpAppName, string lpKeyName, string lpDefault, System.Text.StringBuilder lpReturnedString,
            UInt32 nSize, string lpFileName);

        /// <summary>
        /// Bound to the ANSI entry point, so the buffer receives code-page bytes rather than
        /// UTF-16, and nSize counts bytes.
        /// </summary>
        [DllImport("KERNEL32.DLL", EntryPoint = "GetPrivateProfileStringA")]
        public static extern UInt32 GetPrivateProfileStringByByteArray(
            string lpAppName, string lpKeyName, string lpDefault, byte[] lpReturnedString,
            UInt32 nSize, string lpFileName);
            
        [DllImport("KERNEL32.DLL")]
        public static extern UInt32 GetPrivateProfileInt(
            string lpAppName, string lpKeyName, int nDefault, string lpFileName);
            
        [DllImport("KERNEL32.DLL")]
        public static extern UInt32 WritePrivateProfileString(
            string lpAppName, string lpKeyName, string lpString, string lpFileName);
        
    }
}
