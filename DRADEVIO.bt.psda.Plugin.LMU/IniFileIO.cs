using System;
using System.Text;
using System.Runtime.InteropServices;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// The kernel32 profile functions with managed bodies over ProfIO (kernel32 is not there
    /// under Mono); callers supply the buffer and its size.
    /// </summary>
    public class IniFileIO
    {
        public static UInt32 GetPrivateProfileString(
            string lpAppName, string lpKeyName, string lpDefault, System.Text.StringBuilder lpReturnedString,
            UInt32 nSize, string lpFileName)
        {
            string sValue = ProfIO.ReadValue(lpFileName, lpAppName, lpKeyName) ?? lpDefault ?? "";
            if (sValue.Length > nSize - 1) sValue = sValue.Substring(0, (int)nSize - 1);
            lpReturnedString.Length = 0;
            lpReturnedString.Append(sValue);
            return (UInt32)sValue.Length;
        }

        /// <summary>
        /// The ANSI form: the buffer receives code-page bytes rather than UTF-16, and nSize counts
        /// bytes.
        /// </summary>
        public static UInt32 GetPrivateProfileStringByByteArray(
            string lpAppName, string lpKeyName, string lpDefault, byte[] lpReturnedString,
            UInt32 nSize, string lpFileName)
        {
            byte[] aValue = Encoding.Default.GetBytes(ProfIO.ReadValue(lpFileName, lpAppName, lpKeyName) ?? lpDefault ?? "");
            int nLength = Math.Min(aValue.Length, (int)nSize - 1);
            Array.Copy(aValue, lpReturnedString, nLength);
            lpReturnedString[nLength] = 0;
            return (UInt32)nLength;
        }
            
        /// <summary>
        /// Returns Int32, the type its callers take the result as.
        /// </summary>
        public static Int32 GetPrivateProfileInt(
            string lpAppName, string lpKeyName, int nDefault, string lpFileName)
        {
            int nValue;
            if (!int.TryParse(ProfIO.ReadValue(lpFileName, lpAppName, lpKeyName), out nValue)) nValue = nDefault;
            return nValue;
        }
            
        public static UInt32 WritePrivateProfileString(
            string lpAppName, string lpKeyName, string lpString, string lpFileName)
        {
            return ProfIO.WriteValue(lpFileName, lpAppName, lpKeyName, lpString) ? 1u : 0u;
        }
        
    }
}
