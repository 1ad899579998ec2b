using ATL;

unsafe partial class Module1 {
    internal static unsafe CRuntimeClass* OpeLockDialogGetBaseClass() =>
        BaseDialogGetThisClass();

    internal static unsafe AFX_MSGMAP* OpeLockDialogGetMessageMap(COpeLockDialog* p) =>
        OpeLockDialogGetThisMessageMap();

    /// <summary>
    /// OpeLockDialogOnHelp, OpeLockDialogOnHelpInfo and OpeLockDialogOnEvent forward to the shared base dialog handlers, so behaviour is defined there.
    /// </summary>
    internal static unsafe void OpeLockDialogOnHelp(COpeLockDialog* p) =>
        BaseDialogOnHelp((CBaseDialog*)(p));

    internal static unsafe int OpeLockDialogOnHelpInfo(COpeLockDialog* p, tagHELPINFO* pHelpInfo) =>
        BaseDialogOnHelpInfo((CBaseDialog*)(p), pHelpInfo);

    internal static unsafe int OpeLockDialogOnEvent(COpeLockDialog* p, uint dwEventID, uint wParam, int lParam) =>
        BaseDialogOnEvent((CBaseDialog*)(p), dwEventID, wParam, lParam);
}
