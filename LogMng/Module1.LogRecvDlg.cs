/*
 * Returns the base dialog runtime class and binds ten controls, embedded at fixed offsets, to
 * dialog item IDs. The offsets step by 116 bytes from 156 to 504 and from 756 to 1336, with a
 * 252-byte gap between.
 */
using ATL;

unsafe partial class Module1 {
    internal static unsafe CRuntimeClass* LogRecvDlgGetBaseClass() =>
        BaseDialogGetThisClass();

    internal static unsafe void LogRecvDlgDoDataExchange(CLogRecvDlg* p, CDataExchange* pDX) {
        DDX_Control(pDX, 2, (CWnd*)((byte*)(p)+156));
        DDX_Control(pDX, 1061, (CWnd*)((byte*)(p)+272));
        DDX_Control(pDX, 1066, (CWnd*)((byte*)(p)+388));
        DDX_Control(pDX, 1064, (CWnd*)((byte*)(p)+504));
        DDX_Control(pDX, 1030, (CWnd*)((byte*)(p)+756));
        DDX_Control(pDX, 1060, (CWnd*)((byte*)(p)+872));
        DDX_Control(pDX, 1065, (CWnd*)((byte*)(p)+988));
        DDX_Control(pDX, 1009, (CWnd*)((byte*)(p)+1104));
        DDX_Control(pDX, 1161, (CWnd*)((byte*)(p)+1220));
        DDX_Control(pDX, 1162, (CWnd*)((byte*)(p)+1336));
    }
}
