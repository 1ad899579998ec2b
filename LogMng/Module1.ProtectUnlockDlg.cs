/*
 * Binds the protect-unlock dialog to the shared base dialog: edit control 1079 takes part in data
 * exchange, OK closes through the standard dialog handler, and the Cancel handler has an empty
 * body.
 */
using ATL;

unsafe partial class Module1 {
    internal static unsafe CRuntimeClass* ProtectUnlockDlgGetBaseClass() =>
        BaseDialogGetThisClass();

    internal static unsafe void ProtectUnlockDlgDoDataExchange(CProtectUnlockDlg* p, CDataExchange* pDX) {
        // The same ID is bound twice, as a window at offset 180 and as the text string at offset
        // 296.
        DDX_Control(pDX, 1079, (CWnd*)((byte*)(p) + 180));
        DDX_Text(pDX, 1079, (ATL.CStringT*)((byte*)(p) + 296));
    }

    internal static unsafe AFX_MSGMAP* ProtectUnlockDlgGetMessageMap(CProtectUnlockDlg* p) =>
        ProtectUnlockDlgGetThisMessageMap();

    internal static unsafe void ProtectUnlockDlgOnOK(CProtectUnlockDlg* p) =>
        DialogOnOK((CDialog*)(p));

    internal static unsafe void ProtectUnlockDlgOnCancel(CProtectUnlockDlg* p) { }

    internal static unsafe void dqj(CWnd* p) =>
        WndDefault(p);
}
