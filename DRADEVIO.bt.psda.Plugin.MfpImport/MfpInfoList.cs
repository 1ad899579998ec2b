using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Xml;
using Microsoft.Win32;

// MfpImport.cs names this namespace of the host's data container; the types it uses from there
// (Bean) live in its BeanDefine child namespace.
namespace DRADEVIO.bt.psda.Core.DataContainer
{
}

namespace DRADEVIO.bt.psda.Plugin
{
    /// <summary>
    /// One device of the previous version's device list, as read from its config file.
    /// Strings are NUL-terminated in the encoding Marshal.PtrToStringAnsi reads.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public unsafe struct tagUTIL_MFPINFO
    {
        public UTIL_TCHAR256 tcRegistName;
        public UTIL_TCHAR256 tcHostAddress;
        public int lAdministratorPasswordSaved;
        public UTIL_TCHAR256 tcAdministratorPassword;
        public int lTcpSocketPort;
        public int lTcpSocketSslPort;
    }

    /// <summary>
    /// A character buffer of 256 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public unsafe struct UTIL_TCHAR256
    {
        public const int Length = 256;
        public fixed byte Value[Length];

        /// <summary>
        /// Stores the text as PtrToStringAnsi reads it back, cut to fit with its terminator.
        /// </summary>
        public void Set(string sText)
        {
            IntPtr pText = Marshal.StringToHGlobalAnsi(sText ?? "");
            try
            {
                byte* pSrc = (byte*)pText;
                int i = 0;
                fixed (byte* pDst = Value)
                {
                    for (; i < Length - 1 && pSrc[i] != 0; i++)
                    {
                        pDst[i] = pSrc[i];
                    }
                    pDst[i] = 0;
                }
            }
            finally
            {
                Marshal.FreeHGlobal(pText);
            }
        }
    }

    /// <summary>
    /// The leading part of CMfpInfoList: the number of devices read and the array holding them.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public unsafe struct MfpInfoListHeader
    {
        public int m_nMfpInfoNum;
        public int m_nGrowBy;
        public void* m_pMfpInfo;

        /// <summary>
        /// Starts an empty list.
        /// </summary>
        public void Init(int nMfpInfoNum, int nGrowBy)
        {
            m_nMfpInfoNum = nMfpInfoNum;
            m_nGrowBy = nGrowBy;
            m_pMfpInfo = null;
        }
    }

    /// <summary>
    /// The list of devices of the previous version, held in unmanaged memory. Its layout begins
    /// with MfpInfoListHeader.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public unsafe struct CMfpInfoList
    {
        public int m_nMfpInfoNum;
        public int m_nGrowBy;
        public void* m_pMfpInfo;

        private const string KeyNameUnderSoftWareBranded = @"Software\DRADEVIO\Log Management Utility";
        private const string KeyNameUnderSoftWareGeneric = @"Software\MFP Utility\Log Management Utility";

        /// <summary>
        /// Builds an empty list in the memory given.
        /// </summary>
        public static CMfpInfoList* Construct(CMfpInfoList* pThis)
        {
            pThis->m_nMfpInfoNum = 0;
            pThis->m_nGrowBy = 0;
            pThis->m_pMfpInfo = null;
            return pThis;
        }

        /// <summary>
        /// Reads the previous version's config files, config_&lt;MAC&gt;_v3.xml before
        /// config_&lt;MAC&gt;.xml for the same MAC, from the folder named by the registry value
        /// OldVersionSetupFilePath. Returns the number of devices read.
        /// </summary>
        public int Initialize(int bGeneric)
        {
            Clear();

            string sFolder = null;
            using (RegistryKey regKey = Registry.LocalMachine.OpenSubKey(bGeneric != 0 ? KeyNameUnderSoftWareGeneric : KeyNameUnderSoftWareBranded, false))
            {
                if (regKey != null)
                {
                    sFolder = regKey.GetValue("OldVersionSetupFilePath") as string;
                }
            }
            if (string.IsNullOrEmpty(sFolder) || !Directory.Exists(sFolder))
            {
                return 0;
            }

            // MAC -> file, the v3 file replacing the older one.
            SortedDictionary<string, string> files = new SortedDictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            Regex regex = new Regex(@"^config_(?<mac>[0-9A-Fa-f]{12})(?<v3>_v3)?\.xml$", RegexOptions.IgnoreCase);
            string[] aFiles = Directory.GetFiles(sFolder, "config_*.xml");
            Array.Sort(aFiles, StringComparer.OrdinalIgnoreCase);
            foreach (string sFile in aFiles)
            {
                Match match = regex.Match(Path.GetFileName(sFile));
                if (!match.Success)
                {
                    continue;
                }
                string sMac = match.Groups["mac"].Value;
                if (match.Groups["v3"].Success || !files.ContainsKey(sMac))
                {
                    files[sMac] = sFile;
                }
            }

            List<tagUTIL_MFPINFO> list = new List<tagUTIL_MFPINFO>();
            foreach (string sFile in files.Values)
            {
                tagUTIL_MFPINFO info;
                if (ReadConfigFile(sFile, out info))
                {
                    list.Add(info);
                }
            }

            if (list.Count > 0)
            {
                tagUTIL_MFPINFO* pInfo = (tagUTIL_MFPINFO*)Marshal.AllocHGlobal(sizeof(tagUTIL_MFPINFO) * list.Count);
                for (int i = 0; i < list.Count; i++)
                {
                    pInfo[i] = list[i];
                }
                m_pMfpInfo = pInfo;
                m_nMfpInfoNum = list.Count;
            }
            return m_nMfpInfoNum;
        }

        /// <summary>
        /// Frees the device array and empties the list.
        /// </summary>
        public void Clear()
        {
            if (m_pMfpInfo != null)
            {
                Marshal.FreeHGlobal((IntPtr)m_pMfpInfo);
                m_pMfpInfo = null;
            }
            m_nMfpInfoNum = 0;
        }

        /// <summary>
        /// One config file: the root element holds RegistrationName, HostAddress,
        /// AdministratorPasswordSaved (1 = saved), AdministratorPassword, TcpSocketPort and
        /// TcpSocketSslPort. A missing element reads as empty or 0; an unreadable file is skipped.
        /// </summary>
        private static bool ReadConfigFile(string sFile, out tagUTIL_MFPINFO info)
        {
            info = new tagUTIL_MFPINFO();
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.XmlResolver = null;
            try
            {
                xmlDoc.Load(sFile);
            }
            catch (Exception)
            {
                return false;
            }
            XmlElement root = xmlDoc.DocumentElement;
            if (root == null)
            {
                return false;
            }

            info.tcRegistName.Set(GetText(root, "RegistrationName"));
            info.tcHostAddress.Set(GetText(root, "HostAddress"));
            info.lAdministratorPasswordSaved = GetInt(root, "AdministratorPasswordSaved");
            info.tcAdministratorPassword.Set(GetText(root, "AdministratorPassword"));
            info.lTcpSocketPort = GetInt(root, "TcpSocketPort");
            info.lTcpSocketSslPort = GetInt(root, "TcpSocketSslPort");
            return true;
        }

        private static string GetText(XmlElement root, string sName)
        {
            XmlNode node = root.SelectSingleNode(sName);
            return (node != null) ? node.InnerText.Trim() : "";
        }

        private static int GetInt(XmlElement root, string sName)
        {
            int nValue;
            return int.TryParse(GetText(root, sName), out nValue) ? nValue : 0;
        }
    }

    public unsafe partial class MfpImport
    {
        /// <summary>
        /// Raw memory for the list object.
        /// </summary>
        private static void* OperatorNew(uint nSize)
        {
            return (void*)Marshal.AllocHGlobal((int)nSize);
        }

        private static void OperatorDelete(void* p)
        {
            if (p != null)
            {
                Marshal.FreeHGlobal((IntPtr)p);
            }
        }

        private static void AfxThrowInvalidArgException()
        {
            throw new ArgumentException();
        }

        /// <summary>
        /// Frees the device array and the list object.
        /// </summary>
        private void DestroyMfpInfoList()
        {
            if (m_pMfpInfoList != null)
            {
                m_pMfpInfoList->Clear();
                OperatorDelete(m_pMfpInfoList);
                m_pMfpInfoList = null;
            }
        }
    }
}
