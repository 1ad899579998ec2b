/*
 * Event arguments carrying one string key, set by the constructor and still writable afterwards
 * through Key.
 */
using System;


namespace DRADEVIO.bt.psda.Plugin.LMU
{
    public class DevInfoChangedEventArgs : EventArgs
    {
        private string m_sKey;

        public DevInfoChangedEventArgs(string sKey)
        {
            this.Key = sKey;
        }

        public string Key
        {
            get { return m_sKey; }
            set { m_sKey = value; }
        }
    }
}
