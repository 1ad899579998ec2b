using System.Collections.Generic;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// "Save job log" flag per device, keyed by the upper-case MAC address without colons. Safe
    /// to use from several threads; an unknown device reads as false.
    /// </summary>
    public class ListSaveJobLog
    {
        private readonly Dictionary<string, bool> m_SaveFlags = new Dictionary<string, bool>();
        private readonly object m_sync = new object();

        public void SetSaveFlag(string sMacAddress, bool bSave)
        {
            lock (m_sync)
            {
                m_SaveFlags[sMacAddress] = bSave;
            }
        }

        public bool GetSaveFlag(string sMacAddress)
        {
            lock (m_sync)
            {
                bool bSave;
                return m_SaveFlags.TryGetValue(sMacAddress, out bSave) && bSave;
            }
        }
    }
}
