/*
 * Connects an application object, its main frame and two dialogs to native fields reached by fixed
 * byte offsets. Window messages and menu requests become action exits, events and operate-lock
 * timer updates. LogMngAppExitAction closes the handle that one action keeps in the application
 * (offset 4652, 4656, 4660 or 4664) and zeroes it. It then calls the ProcessManager held by the
 * GCHandle slot at 4672, which the CallOn forwarders also use, so ProcessManagerGcRootConstruct
 * and ProcessManagerGcRootAssign must run before any of them. Listed message codes restart the
 * idle timer of the COperateLock embedded at 4464, and several selection requests are dropped
 * while its tick timer runs.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security;
using DRADEVIO.bt.psda.Plugin;

unsafe partial class Module1 {
    /// <summary>
    /// Chooses GetV4Log unless that action's state is DisableLowCapacity, and GetLowCapacityLogMin
    /// otherwise. Both cases close and zero the same handle at 4660 in LogMngAppExitAction, so only
    /// the action passed to CallOnExit differs.
    /// </summary>
    internal static unsafe int LogMngAppExitGetLog(CLogMngApp* p) =>
        LogMngAppExitAction(
            p,
            V4CommandHelper.GetActionState(V4Action.GetV4Log) != ActionState.DisableLowCapacity ?
                V4Action.GetV4Log :
                V4Action.GetLowCapacityLogMin
        );

    /// <summary>
    /// Takes the deny-list mutex without waiting; the zero timeout means the call returns at once,
    /// so if the mutex is held elsewhere 0 is returned and the main window is not told with 2013.
    /// </summary>
    internal static unsafe int LogMngAppTryLockDenyList(CLogMngApp* p) {
        // This reads the slot that LogMngAppExitAction closes and zeroes for GetDenyList. After
        // that exit the slot holds 0, the wait does not return 0, and this method returns 0.
        if (WaitForSingleObject(*(int*)((byte*)(p) + 4664), 0) != 0) {
            return 0;
        }
        // The handle stored at offset 32 of the main window object is the target. SendMessageW
        // returns only after the window has handled the message, so the window has reacted before
        // 1 is returned.
        SendMessageW(*(int*)((byte*)(AfxGetMainWnd()) + 32), 2013, 0, 5);
        return 1;
    }

    /// <summary>
    /// Releases the deny-list mutex taken in LogMngAppTryLockDenyList and then tells the main window with message 2014,
    /// mirroring LogMngAppTryLockDenyList.
    /// </summary>
    internal static unsafe int LogMngAppUnlockDenyList(CLogMngApp* p) {
        // ReleaseMutex only succeeds for the thread that owns the mutex, so call this once for
        // each successful LogMngAppTryLockDenyList, on that same thread. Its result is ignored,
        // and 1 is returned either way.
        ReleaseMutex(*(int*)((byte*)(p) + 4664));
        SendMessageW(*(int*)((byte*)(AfxGetMainWnd()) + 32), 2014, 0, 5);
        return 1;
    }

    /// <summary>
    /// A GetDenyList exit closes the deny-list mutex handle and zeroes it, so a later
    /// LogMngAppTryLockDenyList finds 0 in the slot.
    /// </summary>
    internal static unsafe int LogMngAppExitGetDenyList(CLogMngApp* p) =>
        LogMngAppExitAction(p, V4Action.GetDenyList);

    /// <summary>
    /// Returns 1 on both paths, so callers cannot tell whether efm gave 1. When it did, the tick
    /// timer is stopped before djf is called.
    /// </summary>
    internal static unsafe int djg(CLogMngApp* p) {
        if (efm(*(int*)((byte*)(p) + 32)) != 1) {
            return 1;
        }
        OperateLockKillTickTimer((COperateLock*)((byte*)(p) + 4464));
        djf(p);
        return 1;
    }

    /// <summary>
    /// Only counts activity while the lock's enabled field is exactly 1. The restart itself is
    /// skipped while the lock is paused; see OperateLockRestartIdleTimer.
    /// </summary>
    internal static unsafe int LogMngAppOnUserActivity(CLogMngApp* p) {
        COperateLock* pLock = (COperateLock*)((byte*)(p) + 4464);
        if (OperateLockIsEnabled(pLock) == 1) {
            g_nUserActivityCount = g_nUserActivityCount+1;
            OperateLockRestartIdleTimer(pLock);
        }
        return 1;
    }

    /// <summary>
    /// Each case closes only the handle that belongs to its action and zeroes the slot, so a later
    /// call sees the slot as empty rather than holding a closed handle. Values that match no case
    /// close nothing but still reach CallOnExit.
    /// </summary>
    internal static unsafe int LogMngAppExitAction(CLogMngApp* p, V4Action v4Action) {
        switch (v4Action) {
        case V4Action.CreateDeviceV4Log:
        case V4Action.Backup:
            // For CreateDeviceV4Log and Backup, the main window is hidden, the idle timer stopped
            // and cca called on the member at 472, all before the handle at 4652 is closed.
            WndShowWindow(AfxGetMainWnd(), 0);
            OperateLockKillIdleTimer((COperateLock*)((byte*)(p) + 4464));
            cca((CTargetManager*)((byte*)(p) + 472));
            CloseHandle(*(int*)((byte*)(p) + 4652));
            *(int*)((byte*)(p) + 4652) = 0;
            break;

        case V4Action.GetV4Log:
        case V4Action.GetLowCapacityLogMin:
            CloseHandle(*(int*)((byte*)(p) + 4660));
            *(int*)((byte*)(p) + 4660) = 0;
            break;

        case V4Action.Erase:
            CloseHandle(*(int*)((byte*)(p) + 4656));
            *(int*)((byte*)(p) + 4656) = 0;
            break;

        case V4Action.GetDenyList:
            CloseHandle(*(int*)((byte*)(p) + 4664));
            *(int*)((byte*)(p) + 4664) = 0;
            break;
        }
        // Runs for every action, including ones that match no case, and needs a ProcessManager to
        // have been assigned to the slot.
        ProcessManagerGcRootGetTarget((ProcessManagerGcRoot*)((byte*)(p) + 4672)).CallOnExit(v4Action);
        return 1;
    }

    /// <summary>
    /// This forwarder and the three below pass their arguments unchanged to the ProcessManager in
    /// the slot at 4672. They do no checks of their own.
    /// </summary>
    internal static unsafe void LogMngAppCallOnAccessStart(CLogMngApp* p, V4Action v4Action, sbyte* pzKey, int tmStart) =>
        ProcessManagerGcRootGetTarget((ProcessManagerGcRoot*)((byte*)(p) + 4672)).CallOnAccessStart(v4Action, pzKey, tmStart);

    internal static unsafe void LogMngAppCallOnAccessEnd(CLogMngApp* p, V4Action v4Action, sbyte* pzKey, int tmEnd, int nResult, char* pszDescription1, char* pszDescription2) =>
        ProcessManagerGcRootGetTarget((ProcessManagerGcRoot*)((byte*)(p) + 4672)).CallOnAccessEnd(v4Action, pzKey, tmEnd, nResult, pszDescription1, pszDescription2);

    internal static unsafe void LogMngAppCallOnDeviceInfoChanged(CLogMngApp* p, V4Action v4Action, sbyte* pszKey, sbyte* pszAdminPass, int bAdminPassSaved) =>
        ProcessManagerGcRootGetTarget((ProcessManagerGcRoot*)((byte*)(p) + 4672)).CallOnDeviceInfoChanged(v4Action, pszKey, pszAdminPass, bAdminPassSaved);

    internal static unsafe void LogMngAppCallOnDeviceOpenApiInfoChanged(CLogMngApp* p, V4Action v4Action, sbyte* pszKey, sbyte* pszOpenApiLoginName, sbyte* pszOpenApiPassword, int bOpenApiPasswordSaved) =>
        ProcessManagerGcRootGetTarget((ProcessManagerGcRoot*)((byte*)(p) + 4672)).CallOnDeviceOpenApiInfoChanged(v4Action, pszKey, pszOpenApiLoginName, pszOpenApiPassword, bOpenApiPasswordSaved);

    /// <summary>
    /// Copies the string held at offset 4644 into the caller's string and always returns 1.
    /// </summary>
    internal static unsafe int LogMngAppGetFolder(CLogMngApp* p, ATL.CStringT* strFolder) {
        StringAssign(strFolder, (ATL.CStringT*)((byte*)(p) + 4644));
        return 1;
    }

    /// <summary>
    /// Stores any int, not only 0 or 1, in axj and always returns 1.
    /// </summary>
    internal static int djz(int bEnable) {
        axj = bEnable;
        return 1;
    }

    /// <summary>
    /// dkc, GetIntervalSeconds, dke, dkf and dkg each return a static field as stored. dkc returns
    /// axi, not axj, the field that djz writes.
    /// </summary>
    internal static int dkc() {
        return axi;
    }

    internal static int GetIntervalSeconds() {
        return g_nIntervalSeconds;
    }

    internal static int dke() {
        return axb;
    }

    internal static int dkf() {
        return axa;
    }

    internal static int dkg() {
        return awz;
    }

    /// <summary>
    /// The base PreTranslateMessage runs first and its result is returned unchanged, so activity
    /// tracking never changes whether a message is consumed.
    /// </summary>
    internal static unsafe int LogMngAppPreTranslateMessage(CLogMngApp* p, tagMSG* pMsg) {
        int ar = WinThreadPreTranslateMessage((CWinThread*)(p), pMsg);
        // Reads the second 32-bit field of the MSG structure, the message identifier that follows
        // the window handle.
        uint s = *((uint*)(pMsg) + 1);
        switch (s) {
        case 256:
        case 260:
        case 513:
        case 515:
        case 516:
        case 518:
            // Repeats the body of LogMngAppOnUserActivity inline for the listed message codes. Any
            // other code leaves the idle timer alone.
            COperateLock* pLock = (COperateLock*)((byte*)(p) + 4464);
            if (OperateLockIsEnabled(pLock) == 1) {
                g_nUserActivityCount = g_nUserActivityCount+1;
                OperateLockRestartIdleTimer(pLock);
            }
            break;
        }
        return ar;
    }

    /// <summary>
    /// LogMngAppFocusSelectView, dkp and LogMngAppSelectParentItem send their request only when no 81 timer is running.
    /// </summary>
    internal static unsafe void LogMngAppFocusSelectView(CLogMngApp* p) {
        if (OperateLockIsTickTimerRunning((COperateLock*)((byte*)(p) + 4464)) != 1) {
            // Sends event 2204 with 101 as the last argument; dkp sends the same event with 133.
            LogMngAppSendEvent(p, 2204, 0, 101);
        }
    }

    internal static unsafe void dkp(CLogMngApp* p) {
        if (OperateLockIsTickTimerRunning((COperateLock*)((byte*)(p) + 4464)) != 1) {
            LogMngAppSendEvent(p, 2204, 0, 133);
        }
    }

    internal static unsafe void LogMngAppSelectParentItem(CLogMngApp* p) {
        if (OperateLockIsTickTimerRunning((COperateLock*)((byte*)(p) + 4464)) != 1) {
            LogMngAppSendEvent(p, 2205, 0, 0);
        }
    }

    /// <summary>
    /// Unlike the three void requests above, this one reports suppression by returning 0.
    /// </summary>
    internal static unsafe int LogMngAppSelectRootItem(CLogMngApp* p, uint nID) {
        if (OperateLockIsTickTimerRunning((COperateLock*)((byte*)(p) + 4464)) == 1) {
            return 0;
        }
        // The command ID is rebased to 6010 as an unsigned value: nID 6012 sends 2, while 6009
        // wraps to 4294967295.
        LogMngAppSendEvent(p, 2206, nID-6010, 0);
        return 1;
    }

    /// <summary>
    /// Uses the same tick-timer guard but calls dmt with the value at offset 32 instead of sending
    /// an event.
    /// </summary>
    internal static unsafe void dks(CLogMngApp* p) {
        if (OperateLockIsTickTimerRunning((COperateLock*)((byte*)(p) + 4464)) != 1) {
            dmt(*(int*)((byte*)(p) + 32));
        }
    }

    /// <summary>
    /// Allocates an empty GCHandle and stores it in the native slot. ProcessManagerGcRootAssign sets its target later, and
    /// ProcessManagerGcRootDestruct must free it exactly once.
    /// </summary>
    [DebuggerStepThrough]
    [SecuritySafeCritical]
    internal static unsafe ProcessManagerGcRoot* ProcessManagerGcRootConstruct(ProcessManagerGcRoot* p) {
        // GCHandle.Alloc(null) makes a normal handle with no target. Its IntPtr form fills the
        // first pointer-sized slot, and the handle keeps any later target alive until it is freed.
        void* handle = GCHandle.ToIntPtr(GCHandle.Alloc(null)).ToPointer();
        *(void**)(p) = handle;
        return p;
    }

    /// <summary>
    /// Frees the handle and nulls the slot; calling this again or after ProcessManagerGcRootConstruct failed would cast a
    /// null pointer to a handle.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void ProcessManagerGcRootDestruct(ProcessManagerGcRoot* p) {
        GCHandle handle = (GCHandle)new IntPtr(*(void**)(p));
        handle.Free();
        *(void**)(p) = null;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe ProcessManagerGcRoot* ProcessManagerGcRootAssign(ProcessManagerGcRoot* p, ProcessManager value) {
        // Reuses the existing handle without allocating, so it can be called repeatedly; assigning
        // null drops the reference.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)(p));
        handle.Target = value;
        return p;
    }

    [SecuritySafeCritical]
    internal static unsafe ProcessManager ProcessManagerGcRootGet(ProcessManagerGcRoot* p) {
        // Same body as ProcessManagerGcRootGetTarget.
        GCHandle handle = (GCHandle)new IntPtr(*(void**)(p));
        return (ProcessManager)handle.Target;
    }

    /// <summary>
    /// Returns the ProcessManager held by the handle; it is null until ProcessManagerGcRootAssign assigns a target.
    /// </summary>
    [SecuritySafeCritical]
    internal static unsafe ProcessManager ProcessManagerGcRootGetTarget(ProcessManagerGcRoot* p) {
        GCHandle handle = (GCHandle)new IntPtr(*(void**)(p));
        return (ProcessManager)handle.Target;
    }

    /// <summary>
    /// This method and the next two return fixed values and ignore p.
    /// </summary>
    internal static unsafe uint WinAppGetApplicationRecoveryPingInterval(CWinApp* p) =>
        5000;

    internal static unsafe void* WinAppGetApplicationRecoveryParameter(CWinApp* p) =>
        null;

    internal static unsafe uint WinAppGetApplicationRestartFlags(CWinApp* p) =>
        0;

    /// <summary>
    /// WinAppRestoreAutosavedFilesAtRestart to WinAppSupportsRestartManager each test one bit of the int at index 43: 32, 16, 8, 4, 2 and 1 in that order. A
    /// nonzero result means the bit is set, not that it equals 1.
    /// </summary>
    internal static unsafe int WinAppRestoreAutosavedFilesAtRestart(CWinApp* p) =>
        *((int*)(p) + 43) & 32;

    internal static unsafe int WinAppReopenPreviousFilesAtRestart(CWinApp* p) =>
        *((int*)(p) + 43) & 16;

    internal static unsafe int WinAppSupportsAutosaveAtInterval(CWinApp* p) =>
        *((int*)(p) + 43) & 8;

    internal static unsafe int WinAppSupportsAutosaveAtRestart(CWinApp* p) =>
        *((int*)(p) + 43) & 4;

    internal static unsafe int WinAppSupportsApplicationRecovery(CWinApp* p) =>
        *((int*)(p) + 43) & 2;

    internal static unsafe int WinAppSupportsRestartManager(CWinApp* p) =>
        *((int*)(p) + 43) & 1;

    /// <summary>
    /// Allocates 1320 bytes and constructs only when the allocation is non-null, so a null
    /// allocation returns null. If MainFrameConstruct throws, bqt and the frame are passed to
    /// ___CxxCallUnwindDelDtor and the exception is rethrown.
    /// </summary>
    internal static unsafe CObject* MainFrameCreateObject() {
        CMainFrame* frame = (CMainFrame*)@new(1320);
        CMainFrame* result;
        try {
            if (frame != null) {
                result = MainFrameConstruct(frame);
            } else {
                result = null;
            }
        } catch {
            ___CxxCallUnwindDelDtor((delegate* <void*, void>)(&bqt), frame);
            throw;
        }
        return (CObject*)result;
    }

    internal static unsafe CRuntimeClass* MainFrameGetBaseClass() =>
        FrameWndGetThisClass();

    internal static unsafe AFX_MSGMAP* MainFrameGetMessageMap(CMainFrame* p) =>
        MainFrameGetThisMessageMap();

    /// <summary>
    /// Checks actions in a fixed order: CreateDeviceV4Log, Backup, GetV4Log, GetLowCapacityLogMin,
    /// then GetDenyList. Exactly one exit runs, for the first action not in DisableLowCapacity. If
    /// CreateDeviceV4Log is disabled but Backup is not, Backup exits. When all are disabled, Backup
    /// exits anyway.
    /// </summary>
    internal static unsafe void MainFrameExitAction(CMainFrame* p) {
        // Offset 4 of the module state holds the application pointer that all main-frame handlers
        // here use.
        CLogMngApp* app = *(CLogMngApp**)((byte*)(AfxGetModuleState()) + 4);
        if (V4CommandHelper.GetActionState(V4Action.CreateDeviceV4Log) != ActionState.DisableLowCapacity) {
            LogMngAppExitAction(app, V4Action.CreateDeviceV4Log);
            return;
        }
        if (V4CommandHelper.GetActionState(V4Action.Backup) != ActionState.DisableLowCapacity) {
            LogMngAppExitAction(app, V4Action.Backup);
            return;
        }
        if (V4CommandHelper.GetActionState(V4Action.GetV4Log) != ActionState.DisableLowCapacity) {
            LogMngAppExitAction(app, V4Action.GetV4Log);
            return;
        }
        if (V4CommandHelper.GetActionState(V4Action.GetLowCapacityLogMin) != ActionState.DisableLowCapacity) {
            LogMngAppExitAction(app, V4Action.GetLowCapacityLogMin);
            return;
        }
        if (V4CommandHelper.GetActionState(V4Action.GetDenyList) != ActionState.DisableLowCapacity) {
            LogMngAppExitAction(app, V4Action.GetDenyList);
            return;
        }
        LogMngAppExitAction(app, V4Action.Backup);
    }

    /// <summary>
    /// Returns 0 without sending when elx gives 0. Otherwise it returns 1 only if
    /// LogMngAppSendEvent returns exactly 1, so any other nonzero result also becomes 0.
    /// </summary>
    internal static unsafe int dly(CMainFrame* p) {
        CLogMngApp* app = *(CLogMngApp**)((byte*)(AfxGetModuleState()) + 4);
        if (elx((CFrameWnd*)(p)) == 0) {
            return 0;
        }
        return LogMngAppSendEvent(app, 1005, 0, 0) != 1 ?
            0 :
            1;
    }

    /// <summary>
    /// Only wParam 0 is forwarded, as event 1006, and lParam is ignored. If the event result is not
    /// 1, the constant 1112363332 is returned instead of 1.
    /// </summary>
    internal static unsafe int MainFrameOnPowerBroadcast(CMainFrame* p, uint wParam, int lParam) {
        CLogMngApp* app = *(CLogMngApp**)((byte*)(AfxGetModuleState()) + 4);
        if (wParam == 0 && LogMngAppSendEvent(app, 1006, 0, 0) != 1) {
            return 1112363332;
        }
        return 1;
    }

    /// <summary>
    /// dma and dmb ignore wParam and lParam and return 0 whatever djf or djg do.
    /// </summary>
    internal static unsafe int dma(CMainFrame* p, uint wParam, int lParam) {
        djf(*(CLogMngApp**)((byte*)(AfxGetModuleState()) + 4));
        return 0;
    }

    internal static unsafe int dmb(CMainFrame* p, uint wParam, int lParam) {
        djg(*(CLogMngApp**)((byte*)(AfxGetModuleState()) + 4));
        return 0;
    }

    /// <summary>
    /// g_bForwardingEvent is a reentrancy guard, so a second request arriving while LogMngAppSendEvent runs is dropped. Unknown
    /// lParam values return 0 and are never forwarded.
    /// </summary>
    internal static unsafe int MainFrameForwardEvent(CMainFrame* p, uint wParam, int lParam) {
        CLogMngApp* app;
        switch (lParam) {
        default:
            return 0;

        case 1007:
        case 1008:
        case 1009:
        case 1010:
        case 1013:
        case 1014:
            // A request dropped by the guard still returns 1, the same as a forwarded one.
            if (g_bForwardingEvent == 1) {
                break;
            }
            g_bForwardingEvent = 1;
            app = *(CLogMngApp**)((byte*)(AfxGetModuleState()) + 4);
            // lParam itself becomes the event number; wParam is discarded.
            LogMngAppSendEvent(app, (uint)lParam, 0, 0);
            g_bForwardingEvent = 0;
            break;
        }
        return 1;
    }

    /// <summary>
    /// Maps three bar IDs to control bars embedded at 532, 940 and 720, using the same table as
    /// MainFrameIsControlBarVisible, so change both together. Unknown IDs return 0 without touching
    /// any bar.
    /// </summary>
    internal static unsafe int MainFrameShowControlBar(CMainFrame* p, int nBarID, int bShow) {
        CControlBar* bar;
        switch (nBarID) {
        case 32823:
            bar = (CControlBar*)((byte*)(p) + 532);
            break;

        case 32824:
            bar = (CControlBar*)((byte*)(p) + 940);
            break;

        case 59392:
            bar = (CControlBar*)((byte*)(p) + 720);
            break;

        default:
            return 0;
        }
        FrameWndShowControlBar((CFrameWnd*)(p), bar, bShow, 0);
        return 1;
    }

    internal static unsafe int MainFrameIsControlBarVisible(CMainFrame* p, int nBarID) {
        CControlBar* bar;
        switch (nBarID) {
        case 32823:
            bar = (CControlBar*)((byte*)(p) + 532);
            break;

        case 32824:
            bar = (CControlBar*)((byte*)(p) + 940);
            break;

        case 59392:
            bar = (CControlBar*)((byte*)(p) + 720);
            break;

        default:
            return 0;
        }
        // Returns IsWindowVisible's raw result for the bar's window handle at offset 32. Unknown
        // IDs read as not visible.
        return IsWindowVisible(*(int*)((byte*)(bar) + 32));
    }

    /// <summary>
    /// The tooltip pointer comes from offset 132 of the module thread state. Whether or not one
    /// exists, the result is set to 0 and 1 is returned.
    /// </summary>
    internal static unsafe int dms(CMainFrame* p, uint id, tagNMHDR* pNMHDR, int* pResult) {
        CToolTipCtrl* toolTip = *(CToolTipCtrl**)((byte*)(AfxGetModuleThreadState()) + 132);
        if (toolTip != null) {
            efu((CWnd*)(toolTip), 0, 2, 0);
        }
        *pResult = 0;
        return 1;
    }

    /// <summary>
    /// lParam 1 to 5 selects dji, djl, djk, djm or djn, and wParam is cast to V4Action. Only lParam
    /// 1 returns its handler's result. lParam 3, for example, calls djk and returns 0, and 0 or any
    /// value above 5 calls nothing.
    /// </summary>
    internal static unsafe int MainFrameDispatchActionMessage(CMainFrame* p, uint wParam, int lParam) {
        CLogMngApp* app = *(CLogMngApp**)((byte*)(AfxGetModuleState()) + 4);
        switch (lParam - 1) {
        case 0:
            return dji(app, (V4Action)wParam);

        case 1:
            djl(app, (V4Action)wParam);
            break;

        case 2:
            djk(app, (V4Action)wParam);
            break;

        case 3:
            djm(app, (V4Action)wParam);
            break;

        case 4:
            djn(app, (V4Action)wParam);
            break;
        }
        return 0;
    }

    /// <summary>
    /// Ends the process at once with exit code 0, without taking any exit path from
    /// MainFrameExitAction.
    /// </summary>
    internal static unsafe int MainFrameOnExitProcess(CMainFrame* p, uint wParam, int lParam) {
        ExitProcess(0);
        return 0;
    }

    /// <summary>
    /// Returns the 32-bit value at byte offset 200 of the frame.
    /// </summary>
    internal static unsafe uint dnb(CFrameWnd* p) =>
        *((uint*)(p) + 50);

    /// <summary>
    /// Passes the image list's handle, read from its second int, or 0 for null. The handle that
    /// SendMessageW returns is wrapped by ImageListFromHandle.
    /// </summary>
    internal static unsafe CImageList* ToolBarCtrlSetImageList(CToolBarCtrl* p, CImageList* pImageList) =>
        ImageListFromHandle(SendMessageW(*(int*)((byte*)(p) + 32), 1072, 0, pImageList != null ? *((int*)(pImageList) + 1) : 0));

    internal static unsafe int BitmapLoadBitmap(CBitmap* p, uint nIDResource) {
        // The resource ID is cut to 16 bits, so 65537 loads resource 1.
        ushort nIDResource_ = (ushort)nIDResource;
        return GdiObjectAttach((CGdiObject*)(p), LoadBitmapW(AfxFindResourceHandle(nIDResource_, 2), nIDResource_));
    }

    /// <summary>
    /// Four text fields at 156 to 168 and the check at 180 are bound to controls. The strings at
    /// 172, 176 and 184 are each limited to 64 characters; each DDV_MaxChars follows the DDX_Text
    /// for the same field, as MFC validation expects.
    /// </summary>
    internal static unsafe void OpenApiDlgDoDataExchange(COpenApiDlg* p, CDataExchange* pDX) {
        DDX_Text(pDX, 1003, (ATL.CStringT*)((byte*)(p)+156));
        DDX_Text(pDX, 1004, (ATL.CStringT*)((byte*)(p)+160));
        DDX_Text(pDX, 1149, (ATL.CStringT*)((byte*)(p)+164));
        DDX_Text(pDX, 1065, (ATL.CStringT*)((byte*)(p)+168));
        DDX_Check(pDX, 1063, (int*)((byte*)(p)+180));
        DDX_Control(pDX, 1063, (CWnd*)((byte*)(p)+420));
        COpenApiDlg* thirdText;
        COpenApiDlg* secondText;
        COpenApiDlg* firstText = (COpenApiDlg*)((byte*)(p) + 172);
        DDX_Text(pDX, 1236, (ATL.CStringT*)(firstText));
        DDV_MaxChars(pDX, (ATL.CStringT*)(firstText), 64);
        secondText = (COpenApiDlg*)((byte*)(p) + 176);
        DDX_Text(pDX, 1079, (ATL.CStringT*)(secondText));
        DDV_MaxChars(pDX, (ATL.CStringT*)(secondText), 64);
        DDX_Control(pDX, 1079, (CWnd*)((byte*)(p)+536));
        thirdText = (COpenApiDlg*)((byte*)(p) + 184);
        DDX_Text(pDX, 1060, (ATL.CStringT*)(thirdText));
        DDV_MaxChars(pDX, (ATL.CStringT*)(thirdText), 64);
        DDX_Control(pDX, 1060, (CWnd*)((byte*)(p)+188));
        DDX_Control(pDX, 1239, (CWnd*)((byte*)(p)+304));
    }

    internal static unsafe AFX_MSGMAP* OpenApiDlgGetMessageMap(COpenApiDlg* p) =>
        OpenApiDlgGetThisMessageMap();

    /// <summary>
    /// Fills the same four strings at 156 to 168 that OpenApiDlgDoDataExchange shows: one wide
    /// string from byte 22 and three narrow ones from 623, 704 and 542. There is no null check, and
    /// it always returns 1.
    /// </summary>
    internal static unsafe int OpenApiDlgSetMfpInfo(COpenApiDlg* p, tagUTIL_MFPINFO* mfpInfo) {
        StringAssign((ATL.CStringT*)((byte*)(p)+156), (char*)((byte*)(mfpInfo) + 22));
        StringAssign((ATL.CStringT*)((byte*)(p)+160), (sbyte*)((byte*)(mfpInfo) + 623));
        StringAssign((ATL.CStringT*)((byte*)(p)+164), (sbyte*)((byte*)(mfpInfo) + 704));
        StringAssign((ATL.CStringT*)((byte*)(p)+168), (sbyte*)((byte*)(mfpInfo) + 542));
        return 1;
    }

    internal static unsafe void OpenApiDlgEnableCheckedControls(COpenApiDlg* p) {
        // The handle at 452 belongs to the check control bound at 420 (420 + 32). Only a result of
        // exactly 1 enables the controls at 304 and 188, which are bound to items 1239 and 1060.
        if (SendMessageW(*(int*)((byte*)(p)+452), 240, 0, 0) == 1) {
            WndEnableWindow((CWnd*)((byte*)(p)+304), 1);
            WndEnableWindow((CWnd*)((byte*)(p)+188), 1);
            return;
        }
        WndEnableWindow((CWnd*)((byte*)(p)+304), 0);
        WndEnableWindow((CWnd*)((byte*)(p)+188), 0);
    }

    internal static unsafe CRuntimeClass* LogAccessDenyDlgGetBaseClass() =>
        BaseDialogGetThisClass();

    internal static unsafe void LogAccessDenyDlgDoDataExchange(CLogAccessDenyDlg* p, CDataExchange* pDX) {
        DDX_Text(pDX, 1122, (ATL.CStringT*)((byte*)(p)+156));
        DDX_Control(pDX, 1031, (CWnd*)((byte*)(p)+160));
    }

    internal static unsafe AFX_MSGMAP* LogAccessDenyDlgGetMessageMap(CLogAccessDenyDlg* p) =>
        LogAccessDenyDlgGetThisMessageMap();

    /// <summary>
    /// Returns 1 whatever DialogOnInitDialog returns. The loaded icon is stored in the slot that
    /// the following SendMessageW passes as its wParam.
    /// </summary>
    internal static unsafe int LogAccessDenyDlgOnInitDialog(CLogAccessDenyDlg* p) {
        DialogOnInitDialog((CDialog*)(p));
        *((void**)(p) + 69) = LoadIconW(null, (char*)32515);
        SendMessageW(*((int*)(p) + 48), 368, *((uint*)(p) + 69), 0);
        return 1;
    }

    /// <summary>
    /// LogAccessDenyDlgOnOK, LogAccessDenyDlgOnCancel and LogAccessDenyDlgOnRetry each call WndUpdateData with 1 before closing through three different dialog calls;
    /// LogAccessDenyDlgOnRetry passes 4.
    /// </summary>
    internal static unsafe void LogAccessDenyDlgOnOK(CLogAccessDenyDlg* p) {
        WndUpdateData((CWnd*)(p), 1);
        DialogOnOK((CDialog*)(p));
    }

    internal static unsafe void LogAccessDenyDlgOnCancel(CLogAccessDenyDlg* p) {
        WndUpdateData((CWnd*)(p), 1);
        DialogOnCancel((CDialog*)(p));
    }

    internal static unsafe void LogAccessDenyDlgOnRetry(CLogAccessDenyDlg* p) {
        WndUpdateData((CWnd*)(p), 1);
        DialogEndDialog((CDialog*)(p), 4);
    }
}
