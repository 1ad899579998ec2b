namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// The checked and enabled states of the registration panel's controls as last read from or
    /// written to the device.
    /// </summary>
    public class ControlState
    {
        public enum INDEX
        {
            rdoOver,
            rdoStop,
            rdoEnable,
            rdoDisable,
            rdoDisableUse,
            chkTarget,
            chkTargetUse,
            chkNonSup,
            chkNonSupUse
        }

        private readonly bool[] m_bStates = new bool[(int)INDEX.chkNonSupUse + 1];

        public bool Get(INDEX index)
        {
            return m_bStates[(int)index];
        }

        public void Set(INDEX index, bool bState)
        {
            m_bStates[(int)index] = bState;
        }
    }
}
