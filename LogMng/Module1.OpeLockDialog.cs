using ATL;

unsafe partial class Module1 {
    internal static unsafe CRuntimeClass* OpeLockDialogGetBaseClass() =>
        BaseDialogGetThisClass();

    internal static unsafe AFX_MSGMAP* OpeLockDialogGetMessageMap(COpeLockDialog* p) =>
        OpeLockDialogGetThisMessageMap();

    /// <summary>
    /// dpm, OpeLockDialogOnHelpInfo and dpp forward to the shared base dialog handlers, so behaviour is defined there.
    /// </summary>
    internal static unsafe void dpm(COpeLockDialog* p) =>
        BaseDialogOnHelp((CBaseDialog*)(p));

    internal static unsafe int OpeLockDialogOnHelpInfo(COpeLockDialog* p, tagHELPINFO* pHelpInfo) =>
        dyz((CBaseDialog*)(p), pHelpInfo);

    internal static unsafe int dpp(COpeLockDialog* p, uint dwEventID, uint wParam, int lParam) =>
        BaseDialogOnEvent((CBaseDialog*)(p), dwEventID, wParam, lParam);
}
