using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// Reads and writes one INI file ([Section] lines and Key=Value lines). SetFileName names the
    /// file for the calling thread, so each thread reads and writes its own file; every file
    /// access is serialized. Section and key names compare without case.
    /// </summary>
    public static class ProfIO
    {
        [ThreadStatic]
        private static string s_sFileName;

        private static readonly object s_sync = new object();

        /// <summary>
        /// Names the file for the following Read and Write calls of this thread. False for an
        /// empty or invalid path; the file need not exist.
        /// </summary>
        public static bool SetFileName(string sFileName)
        {
            if (string.IsNullOrEmpty(sFileName))
            {
                return false;
            }
            try
            {
                s_sFileName = Path.GetFullPath(Normalize(sFileName));
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// False when the file or the key is missing; sValue is then left as it was.
        /// </summary>
        public static bool Read(string sSection, string sKey, ref string sValue)
        {
            string sFound = ReadValue(s_sFileName, sSection, sKey);
            if (sFound == null)
            {
                return false;
            }
            sValue = sFound;
            return true;
        }

        /// <summary>
        /// False when the file or the key is missing or the value is no integer.
        /// </summary>
        public static bool Read(string sSection, string sKey, ref int nValue)
        {
            string sFound = ReadValue(s_sFileName, sSection, sKey);
            int nFound;
            if (sFound == null || !int.TryParse(sFound, out nFound))
            {
                return false;
            }
            nValue = nFound;
            return true;
        }

        public static bool Write(string sSection, string sKey, string sValue)
        {
            return WriteValue(s_sFileName, sSection, sKey, sValue);
        }

        public static bool Write(string sSection, string sKey, int nValue)
        {
            return WriteValue(s_sFileName, sSection, sKey, nValue.ToString());
        }

        /// <summary>
        /// The value of the key in the file, unquoted, or null when the file or key is missing.
        /// </summary>
        internal static string ReadValue(string sFileName, string sSection, string sKey)
        {
            if (sFileName == null)
            {
                return null;
            }
            sFileName = Normalize(sFileName);
            lock (s_sync)
            {
                if (!File.Exists(sFileName))
                {
                    return null;
                }
                string[] lines;
                try
                {
                    lines = File.ReadAllLines(sFileName, Encoding.UTF8);
                }
                catch (IOException)
                {
                    return null;
                }
                catch (UnauthorizedAccessException)
                {
                    return null;
                }

                int nKeyLine = FindKey(lines, sSection, sKey);
                if (nKeyLine < 0)
                {
                    return null;
                }
                string sValue = lines[nKeyLine].Substring(lines[nKeyLine].IndexOf('=') + 1).Trim();
                if (sValue.Length >= 2 && sValue[0] == '"' && sValue[sValue.Length - 1] == '"')
                {
                    sValue = sValue.Substring(1, sValue.Length - 2);
                }
                return sValue;
            }
        }

        /// <summary>
        /// Replaces the key's line, or adds the key at the end of its section, or adds the
        /// section at the end of the file. Creates the file and its folder when missing.
        /// </summary>
        internal static bool WriteValue(string sFileName, string sSection, string sKey, string sValue)
        {
            if (sFileName == null)
            {
                return false;
            }
            sFileName = Normalize(sFileName);
            lock (s_sync)
            {
                try
                {
                    List<string> lines = new List<string>();
                    if (File.Exists(sFileName))
                    {
                        lines.AddRange(File.ReadAllLines(sFileName, Encoding.UTF8));
                    }

                    string sLine = sKey + "=" + sValue;
                    int nKeyLine = FindKey(lines.ToArray(), sSection, sKey);
                    if (nKeyLine >= 0)
                    {
                        lines[nKeyLine] = sLine;
                    }
                    else
                    {
                        int nSectionEnd = FindSectionEnd(lines, sSection);
                        if (nSectionEnd < 0)
                        {
                            lines.Add("[" + sSection + "]");
                            lines.Add(sLine);
                        }
                        else
                        {
                            lines.Insert(nSectionEnd, sLine);
                        }
                    }

                    string sDir = Path.GetDirectoryName(sFileName);
                    if (!string.IsNullOrEmpty(sDir))
                    {
                        Directory.CreateDirectory(sDir);
                    }
                    File.WriteAllLines(sFileName, lines.ToArray(), new UTF8Encoding(false));
                }
                catch (IOException)
                {
                    return false;
                }
                catch (UnauthorizedAccessException)
                {
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Backslashes of Windows paths become the platform's separator.
        /// </summary>
        private static string Normalize(string sFileName)
        {
            return (Path.DirectorySeparatorChar == '\\') ? sFileName : sFileName.Replace('\\', Path.DirectorySeparatorChar);
        }

        private static bool IsSectionLine(string sLine, out string sName)
        {
            string sTrim = sLine.Trim();
            if (sTrim.StartsWith("[") && sTrim.EndsWith("]"))
            {
                sName = sTrim.Substring(1, sTrim.Length - 2).Trim();
                return true;
            }
            sName = null;
            return false;
        }

        private static int FindKey(string[] lines, string sSection, string sKey)
        {
            bool bInSection = false;
            for (int i = 0; i < lines.Length; i++)
            {
                string sName;
                if (IsSectionLine(lines[i], out sName))
                {
                    bInSection = string.Equals(sName, sSection, StringComparison.OrdinalIgnoreCase);
                    continue;
                }
                if (!bInSection)
                {
                    continue;
                }
                int nEqual = lines[i].IndexOf('=');
                if (nEqual > 0 && string.Equals(lines[i].Substring(0, nEqual).Trim(), sKey, StringComparison.OrdinalIgnoreCase))
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// The index after the section's last non-empty line, or -1 when the section is missing.
        /// </summary>
        private static int FindSectionEnd(List<string> lines, string sSection)
        {
            int nEnd = -1;
            bool bInSection = false;
            for (int i = 0; i < lines.Count; i++)
            {
                string sName;
                if (IsSectionLine(lines[i], out sName))
                {
                    if (bInSection)
                    {
                        break;
                    }
                    bInSection = string.Equals(sName, sSection, StringComparison.OrdinalIgnoreCase);
                    if (bInSection)
                    {
                        nEnd = i + 1;
                    }
                    continue;
                }
                if (bInSection && lines[i].Trim().Length > 0)
                {
                    nEnd = i + 1;
                }
            }
            return nEnd;
        }
    }
}
