/*
 * Binds the SSL confirmation dialog to the plain MFC dialog: three text fields and one control
 * take part in data exchange, init loads a stock system icon and sends it with message 368 to a
 * window handle held in the dialog, and OK and Cancel use the base handlers.
 */
using ATL;

unsafe partial class Module1 {
    internal static unsafe CRuntimeClass* SSLConfirmDlgGetBaseClass() =>
        DialogGetThisClass();

    internal static unsafe void SSLConfirmDlgDoDataExchange(CSSLConfirmDlg* p, CDataExchange* pDX) {
        DDX_Text(pDX, 1061, (ATL.CStringT*)((byte*)(p) + 152));
        DDX_Text(pDX, 1071, (ATL.CStringT*)((byte*)(p) + 156));
        DDX_Text(pDX, 1070, (ATL.CStringT*)((byte*)(p) + 160));
        DDX_Control(pDX, 1031, (CWnd*)((byte*)(p) + 164));
    }

    internal static unsafe AFX_MSGMAP* SSLConfirmDlgGetMessageMap(CSSLConfirmDlg* p) =>
        SSLConfirmDlgGetThisMessageMap();

    internal static unsafe int SSLConfirmDlgOnInitDialog(CSSLConfirmDlg* p) {
        // Base initialisation runs first; in MFC it calls UpdateData(FALSE), which fills controls
        // 1061, 1071 and 1070 from the three strings bound above.
        DialogOnInitDialog((CDialog*)(p));
        *((void**)(p) + 70) = LoadIconW(null, (char*)32514);
        SendMessageW(*((int*)(p) + 49), 368, *((uint*)(p) + 70), 0);
        return 1;
    }

    /// <summary>
    /// SSLConfirmDlgOnOK and SSLConfirmDlgOnCancel close the dialog through two different base calls.
    /// </summary>
    internal static unsafe void SSLConfirmDlgOnOK(CSSLConfirmDlg* p) =>
        DialogOnOK((CDialog*)(p));

    internal static unsafe void SSLConfirmDlgOnCancel(CSSLConfirmDlg* p) =>
        DialogOnCancel((CDialog*)(p));
}
