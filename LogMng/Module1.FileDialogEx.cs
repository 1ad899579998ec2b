unsafe partial class Module1 {
    /// <summary>
    /// Subclasses the parent window; g_pfnOldParentWndProc keeps the old procedure for chaining, so it must be set
    /// before FileDialogParentWndProc runs.
    /// </summary>
    internal static unsafe int FileDialogExSubclassParent(CFileDialogEx* p) {
        // Reads the dialog's own window handle at offset 32. When the parent has no CWnd, handle 0
        // is passed on.
        CWnd* parent = WndFromHandle(GetParent(*(int*)((byte*)(p)+32)));
        int parentHwnd;
        if (parent != null) {
            parentHwnd = *(int*)((byte*)(parent)+32);
        } else {
            parentHwnd = 0;
        }
        // SetWindowLongW returns the previous value, so a null result is reported as 0.
        g_pfnOldParentWndProc = SetWindowLongW(parentHwnd, -4, g_pfnParentWndProc);
        int result;
        if (g_pfnOldParentWndProc != null) {
            result = 1;
        } else {
            result = 0;
        }
        return result;
    }

    /// <summary>
    /// Every message, listed or not, is passed on unchanged to the saved procedure, so the subclass
    /// only adds activity tracking.
    /// </summary>
    internal static unsafe int FileDialogParentWndProc(HWND__* hWnd, uint message, uint wParam, int lParam) {
        CLogMngApp* app = *(CLogMngApp**)((byte*)(AfxGetModuleState())+4);
        switch (message) {
        case 3:
        case 6:
        case 7:
        case 123:
        case 256:
        case 260:
        case 273:
        case 513:
        case 515:
        case 516:
        case 518:
            LogMngAppOnUserActivity(app);
            break;
        }
        return CallWindowProcW(g_pfnOldParentWndProc, hWnd, message, wParam, lParam);
    }
}
