using ATL;

unsafe partial class Module1 {
    internal static unsafe CRuntimeClass* dpd() =>
        dyr();

    internal static unsafe AFX_MSGMAP* dpi(COpeLockDialog* p) =>
        dpj();

    /// <summary>
    /// dpm, dpn and dpp forward to the shared base dialog handlers, so behaviour is defined there.
    /// </summary>
    internal static unsafe void dpm(COpeLockDialog* p) =>
        dyy((CBaseDialog*)(p));

    internal static unsafe int dpn(COpeLockDialog* p, tagHELPINFO* pHelpInfo) =>
        dyz((CBaseDialog*)(p), pHelpInfo);

    internal static unsafe int dpp(COpeLockDialog* p, uint dwEventID, uint wParam, int lParam) =>
        dza((CBaseDialog*)(p), dwEventID, wParam, lParam);
}
