/*
 * Implements the handlers and helpers behind a receive-log dialog, a selection view with a device
 * combo box and a tree, shared view and dialog base classes, a wait-animation dialog and a
 * lock-viewer dialog, plus clipboard, single-instance and C++/CLI module load and unload support.
 * Every object is a raw pointer whose fields are read at fixed byte offsets, and each child
 * control's window handle sits 32 bytes past the control's own offset (combo +200 to +232, tree
 * +324 to +356, animation +412 to +444 and +152 to +184). State is shared across threads through
 * globals: bfa between LogRecvWaitThreadProc and its starter, and g_bStopLockViewerTick between
 * LockViewerDlgClose and LockViewerTickThreadProc. LogRecvDlgCreate stores the managers before the
 * dialog window exists. WaitAnimateDlgStart sets the delay and tick count that
 * WaitAnimateDlgOnTimer later compares.
 */
using System;
using System.Diagnostics;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;

internal partial class Module1
{
    // CLogRecvDlg メッセージ ハンドラー
    internal static unsafe AFX_MSGMAP* LogRecvDlgGetMessageMap(CLogRecvDlg* p)
    {
        return LogRecvDlgGetThisMessageMap();
    }

    /// <summary>
    /// Reads the clicked row from offset 12 of the notification, which is iItem in the 32-bit
    /// NMLISTVIEW layout after the 12-byte NMHDR. Receive records are 1324 bytes each, starting at
    /// the array's data pointer (+4), with the count at +8. For example, row 2 is at data+2648. An
    /// out-of-range row raises AfxThrowInvalidArgException. *pResult is set to 0 on every path that
    /// returns.
    /// </summary>
    internal static unsafe void LogRecvDlgOnListItem(CLogRecvDlg* p, tagNMHDR* pNMHDR, int* pResult)
    {
        // The two text updates run only when efm on the control at +504 returns exactly 1.
        // Otherwise the notification just reports 0.
        if (efm((CWnd*)((nint)p + 504L)) == 1)
        {
            ReceiveInfoArray* receiveList = (ReceiveInfoArray*)((nint)p + 1476L);
            if (*(int*)((nint)pNMHDR + 12L) >= 0 && *(int*)((nint)pNMHDR + 12L) < *(int*)((nint)receiveList + 8L))
            {
                CReceiveInfo* cReceiveInfo = (CReceiveInfo*)(*(int*)((nint)receiveList + 4L) + *(int*)((nint)pNMHDR + 12L) * 1324);
                // Copies the record's string at +12 into the control at +388. The bounds check is
                // repeated below before the string at +16 goes to the control at +272.
                WndSetWindowText((CWnd*)((nint)p + 388L), SimpleStringGetString((ATL.CSimpleStringT*)((nint)cReceiveInfo + 12L)));
            }
            else
            {
                AfxThrowInvalidArgException();
            }
            if (*(int*)((nint)pNMHDR + 12L) >= 0 && *(int*)((nint)pNMHDR + 12L) < *(int*)((nint)receiveList + 8L))
            {
                CReceiveInfo* cReceiveInfo2 = (CReceiveInfo*)(*(int*)((nint)receiveList + 4L) + *(int*)((nint)pNMHDR + 12L) * 1324);
                WndSetWindowText((CWnd*)((nint)p + 272L), SimpleStringGetString((ATL.CSimpleStringT*)((nint)cReceiveInfo2 + 16L)));
            }
            else
            {
                AfxThrowInvalidArgException();
            }
        }
        *pResult = 0;
    }

    /// <summary>
    /// Returns 0 without writing any field or creating a window if any of the four pointers is
    /// null. Otherwise it stores them and the dialog type, then creates the dialog.
    /// </summary>
    internal static unsafe int LogRecvDlgCreate(CLogRecvDlg* p, int nDlgType, CTargetManager* pTargetMng, CDeviceManager* pDevMng, CAppData* pAppData, CTargetInfoStore* ptiStore)
    {
        if (pTargetMng != null && pDevMng != null && pAppData != null && ptiStore != null)
        {
            *(int*)((nint)p + 1572L) = nDlgType;
            *(CTargetManager**)((nint)p + 1452L) = pTargetMng;
            *(CDeviceManager**)((nint)p + 1456L) = pDevMng;
            *(CAppData**)((nint)p + 1464L) = pAppData;
            *(CTargetInfoStore**)((nint)p + 1460L) = ptiStore;
            CWnd* desktopWindow = WndFromHandle(GetDesktopWindow());
            // Creates dialog resource 179 as a modeless window parented to the desktop, and maps
            // the result to 1 or 0.
            return DialogCreateFromResource((CDialog*)p, 179, desktopWindow) != 0 ? 1 : 0;
        }
        return 0;
    }

    internal static unsafe int LogRecvDlgSetTargets(CLogRecvDlg* p, CTargetInfoArray* aTargetInfo)
    {
        // An empty source returns 0 and leaves the current target list untouched.
        if (*(int*)((nint)aTargetInfo + 8L) <= 0)
        {
            return 0;
        }
        CLogRecvDlg* targetList = (CLogRecvDlg*)((nint)p + 1496L);
        // A size of 0 empties the list at +1496 before the copy, so the call replaces the list
        // rather than appending to it.
        TargetInfoArraySetSize((TargetInfoArray*)targetList, 0, -1);
        int index = 0;
        int count = *(int*)((nint)aTargetInfo + 8L);
        if (0 < count)
        {
            int offset = 0;
            do
            {
                if (index < 0 || index >= count)
                {
                    AfxThrowInvalidArgException();
                }
                // Appends the address of the source element. Source elements are 1344 bytes apart,
                // so the element at index 3 is at data+4032.
                TargetInfoArrayAdd((TargetInfoArray*)targetList, *(int*)((nint)aTargetInfo + 4L) + offset);
                index++;
                offset += 1344;
                // The source count is read again on each pass instead of being cached.
                count = *(int*)((nint)aTargetInfo + 8L);
            }
            while (index < count);
        }
        return 1;
    }

    internal static unsafe int drw(CLogRecvDlg* p, uint wParam, int lParam)
    {
        dru(p);
        return 1;
    }

    /// <summary>
    /// Sends 2004 with wParam 3 to the dialog's own window and returns 1 only when that call
    /// returns 0.
    /// </summary>
    internal static unsafe int dsi(CLogRecvDlg* p, uint wParam, int lParam)
    {
        return SendMessageW(*(HWND__**)((nint)p + 32L), 2004u, 3u, 0) == 0 ? 1 : 0;
    }

    /// <summary>
    /// Sends the same message with lParam 1, ignores the reply and reports success.
    /// </summary>
    internal static unsafe int dsj(CLogRecvDlg* p, uint wParam, int lParam)
    {
        SendMessageW(*(HWND__**)((nint)p + 32L), 2004u, 3u, 1);
        return 1;
    }

    /// <summary>
    /// Forwards lParam with wParam 4 and inverts the reply the same way dsi does: zero becomes 1
    /// and nonzero becomes 0.
    /// </summary>
    internal static unsafe int dsk(CLogRecvDlg* p, uint wParam, int lParam)
    {
        return SendMessageW(*(HWND__**)((nint)p + 32L), 2004u, 4u, lParam) == 0 ? 1 : 0;
    }

    internal static unsafe void LogRecvDlgActivate(CLogRecvDlg* p)
    {
        // Show code 9 is SW_RESTORE, so a minimized dialog is restored before it is brought to the
        // foreground and given focus.
        WndShowWindow((CWnd*)p, 9);
        SetForegroundWindow(*(HWND__**)((nint)p + 32L));
        WndSetFocus((CWnd*)p);
    }

    /// <summary>
    /// Worker-thread entry whose parameter is the dialog object. It posts 2020 to the dialog once
    /// both wait objects are signaled. It returns 0 in every case.
    /// </summary>
    internal static unsafe uint LogRecvWaitThreadProc(void* pParam)
    {
        // If bfa is already 1, the thread exits at once without touching bfa.
        if (bfa == 1)
        {
            return 0u;
        }
        AfxGetModuleState();
        HWND__* hWnd = *(HWND__**)((nint)pParam + 32L);
        void* waitHandle = dkb();
        bool signaled = false;
        if (IsWindow(hWnd) != 0)
        {
            void** receiveEvent = (void**)((nint)pParam + 1596L);
            do
            {
                // The event at +1596 is polled with a zero timeout. Only when it is signaled is
                // the handle from dkb waited on, for up to 100 ms, and both must succeed in the
                // same pass. The loop also stops once the dialog window no longer exists.
                if (WaitForSingleObject(*receiveEvent, 0u) == 0u && WaitForSingleObject(waitHandle, 100u) == 0u)
                {
                    signaled = true;
                    break;
                }
            }
            while (IsWindow(hWnd) != 0);
        }
        if (!signaled)
        {
            // If the window vanished before both objects were signaled, the thread returns without
            // posting and leaves bfa as it was.
            return 0u;
        }
        if (IsWindow(hWnd) == 1)
        {
            // PostMessageW queues the notice without blocking this thread on the UI thread.
            // IsWindow is checked again because the window may have closed after the wait.
            PostMessageW(hWnd, 2020u, 0u, 0);
        }
        // Clearing bfa lets a later starter see that this wait has finished.
        bfa = 0;
        return 0u;
    }

    internal static unsafe void ReceiveInfoArraySerialize(ReceiveInfoArray* p, CArchive* ar)
    {
        // With bit 1 clear the element count is written first. With it set, the count is read and
        // the array resized before SerializeReceiveInfoElements fills it, so the archive holds the count and then the raw
        // element bytes.
        if ((*(int*)((nint)ar + 24L) & 1) == 0)
        {
            ArchiveWriteCount(ar, (uint)(*(int*)((nint)p + 8L)));
        }
        else
        {
            uint count = ArchiveReadCount(ar);
            ReceiveInfoArraySetSize(p, (int)count, -1);
        }
        SerializeReceiveInfoElements(ar, *(CReceiveInfo**)((nint)p + 4L), *(int*)((nint)p + 8L));
    }

    /// <summary>
    /// Returns the address of element nIndex (data + nIndex*1324). A negative or too-large index
    /// throws, so the null return after the throw is not reached in normal flow.
    /// </summary>
    internal static unsafe CReceiveInfo* ReceiveInfoArrayElementAt(ReceiveInfoArray* p, int nIndex)
    {
        if (nIndex >= 0 && nIndex < *(int*)((nint)p + 8L))
        {
            return (CReceiveInfo*)(*(int*)((nint)p + 4L) + nIndex * 1324);
        }
        AfxThrowInvalidArgException();
        return null;
    }

    /// <summary>
    /// A negative index throws. An index at or past the count grows the array to nIndex+1 first:
    /// with a count of 3 and an index of 5, the size becomes 6 and then element 5 is assigned.
    /// </summary>
    internal static unsafe void ReceiveInfoArraySetAtGrow(ReceiveInfoArray* p, int nIndex, CReceiveInfo* newElement)
    {
        if (nIndex < 0)
        {
            AfxThrowInvalidArgException();
        }
        if (nIndex >= *(int*)((nint)p + 8L))
        {
            ReceiveInfoArraySetSize(p, nIndex + 1, -1);
        }
        ReceiveInfoAssign((CReceiveInfo*)(*(int*)((nint)p + 4L) + nIndex * 1324), newElement);
    }

    /// <summary>
    /// Writes or reads the elements as raw bytes in chunks. A nonzero count with null storage
    /// throws before any archive I/O.
    /// </summary>
    internal static unsafe void SerializeReceiveInfoElements(CArchive* ar, CReceiveInfo* pElements, int nCount)
    {
        if (nCount != 0 && pElements == null)
        {
            AfxThrowInvalidArgException();
        }
        if ((*(int*)((nint)ar + 24L) & 1) == 0)
        {
            uint remaining = (uint)nCount;
            CReceiveInfo* current = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    int chunk;
                    // Caps a chunk at 1621966 elements, which is 2,147,482,984 bytes and stays
                    // within a signed 32-bit length. For example, 2,000,000 elements go out as
                    // 1,621,966 and then 378,034.
                    if (remaining >= 1621966u)
                    {
                        chunk = 1621966;
                    }
                    else
                    {
                        chunk = (int)remaining;
                    }
                    uint chunkCount = (uint)chunk;
                    uint bytes = chunkCount * 1324u;
                    ArchiveWrite(ar, current, bytes);
                    remaining -= chunkCount;
                    current = (CReceiveInfo*)((nint)current + (int)bytes);
                }
                while (remaining > 0u);
            }
        }
        else
        {
            uint remaining = (uint)nCount;
            CReceiveInfo* current = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    int chunk;
                    if (remaining >= 1621966u)
                    {
                        chunk = 1621966;
                    }
                    else
                    {
                        chunk = (int)remaining;
                    }
                    uint chunkCount = (uint)chunk;
                    uint bytes = chunkCount * 1324u;
                    // A short read stops the loop with elements still outstanding.
                    if (ArchiveRead(ar, current, bytes) != bytes)
                    {
                        break;
                    }
                    remaining -= chunkCount;
                    current = (CReceiveInfo*)((nint)current + (int)bytes);
                }
                while (remaining > 0u);
                if (remaining > 0u)
                {
                    // Any elements left unread raise an archive exception with cause 3 instead of
                    // returning a partly filled array.
                    AfxThrowArchiveException(3, null);
                }
            }
        }
    }

    // CSelectView メッセージ ハンドラー
    internal static unsafe CObject* SelectViewCreateObject()
    {
        // Allocates the 716-byte view object and runs the constructor only when the allocation
        // succeeded.
        CSelectView* view = (CSelectView*)@new(716u);
        bool constructed = false;
        CSelectView* result;
        try
        {
            if (view != null)
            {
                result = SelectViewConstruct(view);
                constructed = true;
            }
            else
            {
                result = null;
                constructed = true;
            }
        }
        finally
        {
            if (!constructed)
            {
                // If SelectViewConstruct throws, constructed stays false and the 716-byte block is released by the
                // unwind delete. A failed allocation returns null.
                ___CxxCallUnwindDelDtor((delegate*<void*, void>)(&bqt), (void*)view);
            }
        }
        return (CObject*)result;
    }

    internal static unsafe CRuntimeClass* SelectViewGetBaseClass()
    {
        return BaseViewGetThisClass();
    }

    internal static unsafe AFX_MSGMAP* SelectViewGetMessageMap(CSelectView* p)
    {
        return SelectViewGetThisMessageMap();
    }

    /// <summary>
    /// Binds dialog controls by ID. 1005 goes to the combo box at +200 and 1007 to the tree at
    /// +324; these are the IDs the Tab handling in SelectViewPreTranslateMessage tests. 1009 and
    /// 1010 go to the controls at +440 and +556.
    /// </summary>
    internal static unsafe void SelectViewDoDataExchange(CSelectView* p, CDataExchange* pDX)
    {
        DDX_Control(pDX, 1005, (CWnd*)((nint)p + 200L));
        DDX_Control(pDX, 1009, (CWnd*)((nint)p + 440L));
        DDX_Control(pDX, 1010, (CWnd*)((nint)p + 556L));
        DDX_Control(pDX, 1007, (CWnd*)((nint)p + 324L));
    }

    internal static unsafe int SelectViewPreCreateWindow(CSelectView* p, tagCREATESTRUCTW* cs)
    {
        return BaseViewPreCreateWindow((CBaseView*)p, cs);
    }

    /// <summary>
    /// Document update notifications are ignored by this view.
    /// </summary>
    internal static unsafe void SelectViewOnUpdate(CSelectView* p, CView* pSender, int lHint, CObject* pHint)
    {
    }

    /// <summary>
    /// Dispatches view events by ID. Any ID not handled falls through to a result of 1.
    /// </summary>
    internal static unsafe int SelectViewOnEvent(CSelectView* p, uint dwEventID, uint wParam, int lParam)
    {
        int result = 1;
        if (dwEventID <= 1007u)
        {
            switch (dwEventID)
            {
                case 1007u:
                    return dtt(p);
                // Event 1001 enables the view and builds the combo images before dtq, dtt and dtu
                // run.
                case 1001u:
                    WndEnableWindow((CWnd*)p, 1);
                    SelectViewInitComboImages(p);
                    dtq(p);
                    dtt(p);
                    dtu(p);
                    return 1;
            }
            // Event 1003 kills any timer whose ID is stored at +688 and zeroes the field, so a
            // second 1003 does not kill it again, then empties both controls.
            if (dwEventID == 1003u)
            {
                uint timerId = (uint)(*(int*)((nint)p + 688L));
                if (timerId > 0u)
                {
                    KillTimer(*(HWND__**)((nint)p + 32L), timerId);
                    *(int*)((nint)p + 688L) = 0;
                }
                SelectViewClear(p);
            }
        }
        else if (dwEventID <= 1016u)
        {
            // Event 1016 refreshes through dtt and dtu. It then enables the tree and combo only
            // while the document reports a current device, meaning an index of 0 or more.
            if (dwEventID == 1016u)
            {
                CLogMngDoc* doc = *(CLogMngDoc**)((nint)p + 116L);
                dtt(p);
                dtu(p);
                if (LogMngDocGetCurrentDevice(doc) >= 0)
                {
                    WndEnableWindow((CWnd*)((nint)p + 324L), 1);
                    WndEnableWindow((CWnd*)((nint)p + 200L), 1);
                    return 1;
                }
                WndEnableWindow((CWnd*)((nint)p + 324L), 0);
                WndEnableWindow((CWnd*)((nint)p + 200L), 0);
                return 1;
            }
            switch (dwEventID)
            {
                // The first 1008 only sets the flag at +704 and is otherwise swallowed. Every
                // later 1008 calls dtu.
                case 1008u:
                    if (*(int*)((nint)p + 704L) == 0)
                    {
                        *(int*)((nint)p + 704L) = 1;
                        return 1;
                    }
                    return dtu(p);
                case 1009u:
                    bya((CWnd*)p, 0, 0, 261u);
                    return 1;
            }
            // Event 1015 disables both controls before clearing them.
            if (dwEventID == 1015u)
            {
                WndEnableWindow((CWnd*)((nint)p + 200L), 0);
                WndEnableWindow((CWnd*)((nint)p + 324L), 0);
                SelectViewClear(p);
            }
        }
        else
        {
            switch (dwEventID)
            {
                // With lParam 101, focus goes to the control whose ID is in wParam. If wParam is
                // 0, it goes to the last focused control ID saved at +712, and if that is also 0
                // it goes to the tree.
                case 2204u:
                    if (lParam == 101)
                    {
                        if (wParam != 0u)
                        {
                            WndSetFocus(WndGetDlgItem((CWnd*)p, (int)wParam));
                        }
                        else
                        {
                            uint lastFocusId = (uint)(*(int*)((nint)p + 712L));
                            if (lastFocusId > 0u)
                            {
                                WndSetFocus(WndGetDlgItem((CWnd*)p, (int)lastFocusId));
                            }
                            else
                            {
                                WndSetFocus((CWnd*)((nint)p + 324L));
                            }
                        }
                    }
                    break;
                // Event 2205 moves the tree selection up one level. Nothing happens when no item
                // is selected or the selected item is a root.
                case 2205u:
                    _TREEITEM* selectedItem = TreeCtrlGetSelectedItem((CTreeCtrl*)((nint)p + 324L));
                    if (selectedItem != null)
                    {
                        _TREEITEM* parentItem = TreeCtrlGetParentItem((CTreeCtrl*)((nint)p + 324L), selectedItem);
                        if (parentItem != null)
                        {
                            SelectViewSelectItem(p, parentItem, 1);
                        }
                    }
                    break;
                // Event 2206 selects the root item whose item data equals wParam.
                case 2206u:
                    SelectViewSelectRootItem(p, (int)wParam);
                    break;
            }
        }
        return result;
    }

    /// <summary>
    /// Fills an image list with one icon per entry reported by dbe and attaches it to the combo
    /// box. It returns 0 and leaves the combo without that list if any icon fails to append.
    /// </summary>
    internal static unsafe int SelectViewInitComboImages(CSelectView* p)
    {
        CLogMngDoc* doc = *(CLogMngDoc**)((nint)p + 116L);
        int count = dbe(doc);
        // Creates a list of 16x16 images with flags 25, which is ILC_COLOR24 | ILC_MASK, and an
        // initial size and growth of 0.
        ImageListCreate((CImageList*)((nint)p + 672L), 16, 16, 25u, 0, 0);
        int index = 0;
        if (0 < count)
        {
            do
            {
                HICON__* icon = dbf(doc, index);
                // ImageList_ReplaceIcon with index -1 appends the icon and returns its new index.
                // A value other than the loop index means the append failed or the indexes went
                // out of step with the document's icon numbering.
                if (ImageList_ReplaceIcon(*(_IMAGELIST**)((nint)p + 676L), -1, icon) != index)
                {
                    return 0;
                }
                index++;
            }
            while (index < count);
        }
        ComboBoxExSetImageList((CComboBoxEx*)((nint)p + 200L), (CImageList*)((nint)p + 672L));
        return 1;
    }

    /// <summary>
    /// Rebuilds the tree's image list from the document's icons, adds two optional extra icons, and
    /// installs the list on the tree.
    /// </summary>
    internal static unsafe int SelectViewInitTreeImages(CSelectView* p)
    {
        CLogMngDoc* doc = *(CLogMngDoc**)((nint)p + 116L);
        int count = dbs(doc);
        // A nonzero handle at +684 means a list already exists, so it is deleted before a new one
        // is created.
        if (*(int*)((nint)p + 684L) != 0)
        {
            ImageListDeleteImageList((CImageList*)((nint)p + 680L));
        }
        ImageListCreate((CImageList*)((nint)p + 680L), 16, 16, 25u, 0, 0);
        int index = 0;
        if (0 < count)
        {
            do
            {
                HICON__* icon = dbh(doc, index);
                if (ImageList_ReplaceIcon(*(_IMAGELIST**)((nint)p + 684L), -1, icon) != index)
                {
                    return 0;
                }
                index++;
            }
            while (index < count);
        }
        HICON__* extraIcon = dbj(doc);
        if (extraIcon != null)
        {
            // The optional extra icons are expected at indices count and count+1. With 5 document
            // icons, they land at 5 and 6.
            if (ImageList_ReplaceIcon(*(_IMAGELIST**)((nint)p + 684L), -1, extraIcon) != count)
            {
                return 0;
            }
        }
        extraIcon = dbk(doc);
        if (extraIcon != null)
        {
            if (ImageList_ReplaceIcon(*(_IMAGELIST**)((nint)p + 684L), -1, extraIcon) != count + 1)
            {
                return 0;
            }
        }
        CImageList* imageList = (CImageList*)((nint)p + 680L);
        _IMAGELIST* imageListHandle;
        if (imageList == null)
        {
            imageListHandle = null;
        }
        else
        {
            imageListHandle = *(_IMAGELIST**)((nint)imageList + 4L);
        }
        // Sends TVM_SETIMAGELIST with TVSIL_NORMAL to the tree window at +356. The previous list
        // that comes back is wrapped and not kept.
        ImageListFromHandle(SendMessageW(*(HWND__**)((nint)p + 356L), 4361u, 0u, (int)imageListHandle));
        return 1;
    }

    internal static unsafe void SelectViewClear(CSelectView* p)
    {
        // CB_RESETCONTENT empties the combo box, then TVM_DELETEITEM with TVI_ROOT removes every
        // tree item. The flag at +708, which SelectViewSelectItem uses for bUpdate, is 0 during the delete and 1
        // after.
        SendMessageW(*(HWND__**)((nint)p + 232L), 331u, 0u, 0);
        *(int*)((nint)p + 708L) = 0;
        SendMessageW(*(HWND__**)((nint)p + 356L), 4353u, 0u, -65536);
        *(int*)((nint)p + 708L) = 1;
    }

    internal static unsafe void SelectViewOnComboSelChange(CSelectView* p)
    {
        CLogMngDoc* doc = *(CLogMngDoc**)((nint)p + 116L);
        // CB_GETCURSEL returns -1 when nothing is selected, and in that case nothing changes.
        int selected = SendMessageW(*(HWND__**)((nint)p + 232L), 327u, 0u, 0);
        if (selected >= 0)
        {
            int current = LogMngDocGetCurrentDevice(doc);
            // If the document refuses the new device, CB_SETCURSEL puts the combo back. For
            // example, with current 2 and selection 0, a refused change reselects row 2.
            if (current != selected && LogMngDocSetCurrentDevice(doc, selected) == 0)
            {
                SendMessageW(*(HWND__**)((nint)p + 232L), 334u, (uint)current, 0);
            }
        }
    }

    internal static unsafe void SelectViewOnNotifySetFocus(CSelectView* p, tagNMHDR* pNMHDR, int* pResult)
    {
        // Saves the sender's control ID (idFrom at offset 4 of NMHDR) at +712. Event 2204 uses it
        // to restore focus.
        LogMngDocSetSelectViewFocus(*(CLogMngDoc**)((nint)p + 116L), 1);
        *(int*)((nint)p + 712L) = *(int*)((nint)pNMHDR + 4L);
        *pResult = 0;
    }

    internal static unsafe void SelectViewOnNotifyKillFocus(CSelectView* p, tagNMHDR* pNMHDR, int* pResult)
    {
        LogMngDocSetSelectViewFocus(*(CLogMngDoc**)((nint)p + 116L), 0);
        *pResult = 0;
    }

    internal static unsafe void SelectViewOnComboSetFocus(CSelectView* p)
    {
        LogMngDocSetSelectViewFocus(*(CLogMngDoc**)((nint)p + 116L), 1);
        *(int*)((nint)p + 712L) = WndGetDlgCtrlID((CWnd*)((nint)p + 200L));
    }

    internal static unsafe void SelectViewOnComboKillFocus(CSelectView* p)
    {
        LogMngDocSetSelectViewFocus(*(CLogMngDoc**)((nint)p + 116L), 0);
    }

    internal static unsafe int SelectViewSelectRootItem(CSelectView* p, int nRootIndex)
    {
        // TVM_GETNEXTITEM with TVGN_ROOT (0) gets the first root. The loop then walks sibling
        // roots with TVGN_NEXT (1) until an item's data equals nRootIndex.
        _TREEITEM* item = (_TREEITEM*)SendMessageW(*(HWND__**)((nint)p + 356L), 4362u, 0u, 0);
        if (item != null)
        {
            while ((int)TreeCtrlGetItemData((CTreeCtrl*)((nint)p + 324L), item) != nRootIndex)
            {
                item = (_TREEITEM*)SendMessageW(*(HWND__**)((nint)p + 356L), 4362u, 1u, (int)item);
                if (item == null)
                {
                    break;
                }
            }
            if (item != null)
            {
                *(int*)((nint)p + 708L) = 1;
                // TVM_SELECTITEM with TVGN_CARET (9) makes the match the selection. The flag at
                // +708 is 1 before and after this. Returns 0 when no root has that data.
                SendMessageW(*(HWND__**)((nint)p + 356L), 4363u, 9u, (int)item);
                *(int*)((nint)p + 708L) = 1;
                return 1;
            }
        }
        return 0;
    }

    internal static unsafe int SelectViewSelectItem(CSelectView* p, _TREEITEM* hItem, int bUpdate)
    {
        *(int*)((nint)p + 708L) = bUpdate;
        int result = SendMessageW(*(HWND__**)((nint)p + 356L), 4363u, 9u, (int)hItem);
        *(int*)((nint)p + 708L) = 1;
        return result;
    }

    internal static unsafe int SelectViewPreTranslateMessage(CSelectView* p, tagMSG* pMsg)
    {
        // ekb sees every message first, whatever the key handling below decides.
        ekb((CWnd*)p, pMsg);
        CWnd* focus = WndFromHandle(GetFocus());
        int focusId = 0;
        if (focus != null)
        {
            focusId = WndGetDlgCtrlID(focus);
        }
        // Handles WM_KEYDOWN (256) for VK_TAB (9), but only while a device is current and dcc
        // reports at least 1.
        if (*(int*)((nint)pMsg + 4L) == 256 && *(int*)((nint)pMsg + 8L) == 9)
        {
            CLogMngDoc* doc = *(CLogMngDoc**)((nint)p + 116L);
            if (LogMngDocGetCurrentDevice(doc) >= 0 && dcc(doc) >= 1)
            {
                // GetKeyState on VK_SHIFT (16) is negative while Shift is held. Shift+Tab from the
                // combo (1005) and plain Tab from the tree (1007) are handed to dcx and consumed.
                // Every other case goes to the base translation.
                if (GetKeyState(16) < 0)
                {
                    if (focusId == 1005)
                    {
                        dcx(doc, 101u, 1);
                        return 1;
                    }
                }
                else if (focusId == 1007)
                {
                    dcx(doc, 101u, 0);
                    return 1;
                }
            }
        }
        return BaseViewPreTranslateMessage((CBaseView*)p, pMsg);
    }

    internal static unsafe CImageList* ComboBoxExSetImageList(CComboBoxEx* p, CImageList* pImageList)
    {
        _IMAGELIST* imageListHandle;
        if (pImageList == null)
        {
            imageListHandle = null;
        }
        else
        {
            imageListHandle = *(_IMAGELIST**)((nint)pImageList + 4L);
        }
        // CBEM_SETIMAGELIST returns the previous list's handle, which is wrapped for the caller. A
        // null argument sends a null handle.
        return ImageListFromHandle(SendMessageW(*(HWND__**)((nint)p + 32L), 1026u, 0u, (int)imageListHandle));
    }

    internal static unsafe _TREEITEM* TreeCtrlGetParentItem(CTreeCtrl* p, _TREEITEM* hItem)
    {
        // TVGN_PARENT (3) returns the parent, or null for a root item.
        return (_TREEITEM*)SendMessageW(*(HWND__**)((nint)p + 32L), 4362u, 3u, (int)hItem);
    }

    internal static unsafe _TREEITEM* TreeCtrlGetSelectedItem(CTreeCtrl* p)
    {
        // TVGN_CARET (9) returns the selected item, or null.
        return (_TREEITEM*)SendMessageW(*(HWND__**)((nint)p + 32L), 4362u, 9u, 0);
    }

    internal static unsafe void dvx()
    {
        // Registers dvy to run at module exit through _atexit_m.
        _atexit_m((delegate*<void>)(&dvy));
    }

    internal static int dvz()
    {
        return 1;
    }

    /// <summary>
    /// Returns 1 only when every UTF-16 unit is below 128. Null gives 0 and an empty string gives
    /// 1, so "abc" gives 1 and "é" (code 233) gives 0.
    /// </summary>
    internal static unsafe int IsAsciiString(char* lpszSrc)
    {
        if (lpszSrc == null)
        {
            return 0;
        }
        int length = lstrlenW(lpszSrc);
        for (int i = 0; i < length; i++)
        {
            if (*(ushort*)((nint)lpszSrc + 2L * i) >= 128)
            {
                return 0;
            }
        }
        return 1;
    }

    internal static unsafe int CopyStringsToClipboard(CWnd* pWnd, CStringArray* aString)
    {
        int result = 0;
        // Returns 0 without opening the clipboard when no global memory block could be built from
        // the strings.
        void* clipData = CreateClipboardText(aString);
        if (clipData != null)
        {
            int opened;
            if (pWnd != null)
            {
                HWND__* hWnd = *(HWND__**)((nint)pWnd + 32L);
                opened = OpenClipboard(hWnd);
            }
            else
            {
                opened = OpenClipboard(null);
            }
            if (opened != 0)
            {
                EmptyClipboard();
                // Format 1 is CF_TEXT. Once the block is handed to the clipboard it is not freed
                // here.
                SetClipboardData(1u, clipData);
                CloseClipboard();
                result = 1;
            }
            else
            {
                // The block is freed only when the clipboard could not be opened, since ownership
                // never passed to the system.
                GlobalFree(clipData);
            }
        }
        return result;
    }

    internal static int IsUserAdmin()
    {
        return IsUserAnAdmin();
    }

    internal static unsafe int PostMainWndCommand(uint uID)
    {
        // Posts WM_COMMAND (273) with the command ID in wParam and 0 in lParam to the main window.
        // The command runs later on that window's thread.
        return PostMessageW(*(HWND__**)((nint)AfxGetMainWnd() + 32L), 273u, uID, 0);
    }

    internal static unsafe void dxo(CException* p)
    {
    }

    internal static unsafe int SingleInstanceCreate(CSingleInstance* p, char* strUnique)
    {
        void* mutex = CreateMutexW(null, 0, strUnique);
        // ERROR_ALREADY_EXISTS (183) means the named mutex was already there, so this returns 0
        // and the handle is not stored in p. Otherwise the handle is kept at +4.
        if (GetLastError() == 183u)
        {
            return 0;
        }
        *(void**)((nint)p + 4L) = mutex;
        return 1;
    }

    internal static unsafe int SingleInstanceActivateWindow(CSingleInstance* p, char* lpszClassName, char* lpszWindow)
    {
        HWND__* hWnd = FindWindowW(lpszClassName, lpszWindow);
        if (hWnd == null)
        {
            return 0;
        }
        // Show code 9 (SW_RESTORE) un-minimizes the found window before it is brought forward.
        // Returns 0 when no window matches the class and title.
        if (IsIconic(hWnd) == 1)
        {
            ShowWindow(hWnd, 9);
        }
        SetForegroundWindow(hWnd);
        return 1;
    }

    internal static unsafe CRuntimeClass* BaseViewGetBaseClass()
    {
        return FormViewGetThisClass();
    }

    internal static unsafe int BaseViewPreCreateWindow(CBaseView* p, tagCREATESTRUCTW* cs)
    {
        // Normalizes the framework's result to exactly 1 or 0.
        return ViewPreCreateWindow((CView*)p, cs) != 0 ? 1 : 0;
    }

    internal static unsafe int BaseViewPreTranslateMessage(CBaseView* p, tagMSG* pMsg)
    {
        // When an accelerator table is loaded at +192, keys are translated against the main
        // window, so accelerator commands go there rather than to this view.
        if (*(int*)((nint)p + 192L) != 0)
        {
            CWnd* mainWnd = AfxGetMainWnd();
            HWND__* hMainWnd;
            if (mainWnd == null)
            {
                hMainWnd = null;
            }
            else
            {
                hMainWnd = *(HWND__**)((nint)mainWnd + 32L);
            }
            if (TranslateAcceleratorW(hMainWnd, *(HACCEL__**)((nint)p + 192L), pMsg) != 0)
            {
                return 1;
            }
        }
        // ejd gets the next chance, and only messages that neither step consumed reach the form
        // view's default handling.
        if (ejd((CWnd*)p, pMsg) == 1)
        {
            return 1;
        }
        return FormViewPreTranslateMessage((CFormView*)p, pMsg);
    }

    internal static unsafe AFX_MSGMAP* BaseViewGetMessageMap(CBaseView* p)
    {
        return BaseViewGetThisMessageMap();
    }

    internal static unsafe void BaseViewOnHelp(CBaseView* p)
    {
        // Shows help using the view's ID at +196 ORed with 0x20000 (131072). For example, an ID of
        // 0x1234 becomes 0x21234.
        LogMngAppShowHelp(*(CLogMngApp**)((nint)AfxGetModuleState() + 4L), 15u, (uint)(*(int*)((nint)p + 196L) | 131072));
    }

    internal static unsafe int BaseViewOnEvent(CBaseView* p, uint dwEventID, uint wParam, int lParam)
    {
        // Accepts every event without acting on it. Derived views override this.
        return 1;
    }

    internal static unsafe CRuntimeClass* BaseDialogGetBaseClass()
    {
        return DialogGetThisClass();
    }

    internal static unsafe AFX_MSGMAP* BaseDialogGetMessageMap(CBaseDialog* p)
    {
        return BaseDialogGetThisMessageMap();
    }

    internal static unsafe void BaseDialogOnHelp(CBaseDialog* p)
    {
        // Same help lookup as the view version, with the dialog's ID stored at +152.
        LogMngAppShowHelp(*(CLogMngApp**)((nint)AfxGetModuleState() + 4L), 15u, (uint)(*(int*)((nint)p + 152L) | 131072));
    }

    internal static unsafe int BaseDialogOnEvent(CBaseDialog* p, uint dwEventID, uint wParam, int lParam)
    {
        return 1;
    }

    internal static unsafe int BaseDialogWindowProc(CBaseDialog* p, uint message, uint wParam, int lParam)
    {
        CLogMngApp* app = *(CLogMngApp**)((nint)AfxGetModuleState() + 4L);
        // Messages 3 (WM_MOVE) and 5 (WM_SIZE) count as user activity only while this dialog is
        // the active window. Every message then goes to the default window procedure.
        if (message == 3u || message == 5u)
        {
            CWnd* activeWindow = WndFromHandle(GetActiveWindow());
            if ((nint)activeWindow == (nint)p)
            {
                LogMngAppOnUserActivity(app);
            }
        }
        return WndWindowProc((CWnd*)p, message, wParam, lParam);
    }

    internal static unsafe CRuntimeClass* WaitAnimateDlgGetBaseClass()
    {
        return BaseDialogGetThisClass();
    }

    internal static unsafe void WaitAnimateDlgDoDataExchange(CWaitAnimateDlg* p, CDataExchange* pDX)
    {
        // Binds control 1053 at +180, which SetMessage writes to, the cancel button (ID 2,
        // IDCANCEL) at +296, and control 1052 at +412, whose window handle the animation messages
        // use at +444.
        DDX_Control(pDX, 1053, (CWnd*)((nint)p + 180L));
        DDX_Control(pDX, 2, (CWnd*)((nint)p + 296L));
        DDX_Control(pDX, 1052, (CWnd*)((nint)p + 412L));
    }

    internal static unsafe AFX_MSGMAP* WaitAnimateDlgGetMessageMap(CWaitAnimateDlg* p)
    {
        return WaitAnimateDlgGetThisMessageMap();
    }

    internal static unsafe void WaitAnimateDlgClose(CWaitAnimateDlg* p)
    {
        // ACM_STOP (1126) halts playback, and ACM_OPENW (1127) with a null clip closes it, before
        // the window is destroyed.
        SendMessageW(*(HWND__**)((nint)p + 444L), 1126u, 0u, 0);
        SendMessageW(*(HWND__**)((nint)p + 444L), 1127u, 0u, 0);
        WndDestroyWindow((CWnd*)p);
    }

    internal static unsafe void WaitAnimateDlgOnCancel(CWaitAnimateDlg* p)
    {
        // The cancel button is disabled after use, and the flag at +164 is the value WaitAnimateDlgIsCanceled returns.
        WndEnableWindow((CWnd*)((nint)p + 296L), 0);
        *(int*)((nint)p + 164L) = 1;
    }

    /// <summary>
    /// dzt runs first on each poll. While the dialog is still hidden, which is its delay phase, the
    /// wait cursor is restored. Returns the cancel flag set by WaitAnimateDlgOnCancel.
    /// </summary>
    internal static unsafe int WaitAnimateDlgIsCanceled(CWaitAnimateDlg* p)
    {
        dzt(p);
        if (IsWindowVisible(*(HWND__**)((nint)p + 32L)) == 0)
        {
            CmdTargetRestoreWaitCursor((CCmdTarget*)p);
        }
        return *(int*)((nint)p + 164L);
    }

    internal static unsafe int WaitAnimateDlgStart(CWaitAnimateDlg* p, uint dwMilliSec)
    {
        // If the dialog is already visible, this returns 1 without resetting the delay or
        // restarting anything.
        if (IsWindowVisible(*(HWND__**)((nint)p + 32L)) != 1)
        {
            *(int*)((nint)p + 160L) = (int)dwMilliSec;
            *(int*)((nint)p + 156L) = (int)GetTickCount();
            // Disables the window stored at +176 and enables this dialog, so input reaches only
            // the wait dialog.
            WndEnableWindow(*(CWnd**)((nint)p + 176L), 0);
            WndEnableWindow((CWnd*)p, 1);
            emn((CWnd*)p, *(CWnd**)((nint)p + 176L));
            // A zero delay shows the dialog and plays at once. Otherwise timer 1 fires every 10 ms
            // and WaitAnimateDlgOnTimer checks the delay.
            if (dwMilliSec == 0u)
            {
                // ACM_PLAY with a repeat of -1 loops forever. An lParam of -65536 packs a start
                // frame of 0 with an end frame of -1, so the whole clip plays.
                SendMessageW(*(HWND__**)((nint)p + 444L), 1125u, uint.MaxValue, -65536);
                WndShowWindow((CWnd*)p, 5);
                dzt(p);
            }
            else
            {
                // Timer ID 1 matches the KillTimer in WaitAnimateDlgOnTimer, and the wait cursor
                // stays up until that handler shows the dialog.
                SetTimer(*(HWND__**)((nint)p + 32L), 1u, 10u, null);
                CmdTargetBeginWaitCursor((CCmdTarget*)p);
            }
            return 1;
        }
        return 1;
    }

    internal static unsafe void WaitAnimateDlgOnTimer(CWaitAnimateDlg* p, uint nIDEvent)
    {
        // Unsigned subtraction survives the tick counter wrapping. A start of 4294967290 and a
        // current value of 10 give 16 ms.
        uint elapsed = GetTickCount() - (uint)(*(int*)((nint)p + 156L));
        // The dialog appears on the first tick where elapsed is strictly greater than the delay.
        // With 500 ms, that is the first tick after 500 ms. The timer is then killed, so this runs
        // once.
        if ((uint)(*(int*)((nint)p + 160L)) < elapsed)
        {
            SendMessageW(*(HWND__**)((nint)p + 444L), 1125u, uint.MaxValue, -65536);
            WndShowWindow((CWnd*)p, 5);
            CmdTargetEndWaitCursor((CCmdTarget*)p);
            KillTimer(*(HWND__**)((nint)p + 32L), 1u);
        }
        WndDefault((CWnd*)p);
    }

    internal static unsafe int WaitAnimateDlgSetTitle(CWaitAnimateDlg* p, char* pszTitlte)
    {
        // A null string returns 0 without changing the stored title.
        if (pszTitlte == null)
        {
            return 0;
        }
        CWaitAnimateDlg* title = (CWaitAnimateDlg*)((nint)p + 172L);
        StringAssign((ATL.CStringT*)title, pszTitlte);
        if (p != null)
        {
            // The caption is set only when the window handle at +32 is nonzero. Before creation
            // the text is just stored at +172 for later.
            if (*(int*)((nint)p + 32L) != 0)
            {
                WndSetWindowText((CWnd*)p, SimpleStringGetString((ATL.CSimpleStringT*)title));
            }
        }
        return 1;
    }

    internal static unsafe int WaitAnimateDlgSetMessage(CWaitAnimateDlg* p, char* ptszMessage)
    {
        if (ptszMessage == null)
        {
            // A null string returns 0. Otherwise the text is stored at +168 and, once the window
            // exists, shown in the control at +180.
            return 0;
        }
        CWaitAnimateDlg* message = (CWaitAnimateDlg*)((nint)p + 168L);
        StringAssign((ATL.CStringT*)message, ptszMessage);
        if (p != null)
        {
            if (*(int*)((nint)p + 32L) != 0)
            {
                WndSetWindowText((CWnd*)((nint)p + 180L), SimpleStringGetString((ATL.CSimpleStringT*)message));
            }
        }
        return 1;
    }

    internal static unsafe void LockViewerDlgDoDataExchange(CLockViewerDlg* p, CDataExchange* pDX)
    {
        // Binds control 1233 at +152, whose animation handle is at +184, and exchanges the text of
        // control 1142 with the string at +268.
        DDX_Control(pDX, 1233, (CWnd*)((nint)p + 152L));
        DDX_Text(pDX, 1142, (ATL.CStringT*)((nint)p + 268L));
    }

    internal static unsafe AFX_MSGMAP* LockViewerDlgGetMessageMap(CLockViewerDlg* p)
    {
        return LockViewerDlgGetThisMessageMap();
    }

    internal static unsafe void eaa(CLockViewerDlg* p)
    {
    }

    internal static unsafe void eab(CLockViewerDlg* p)
    {
    }

    internal static unsafe void LockViewerDlgClose(CLockViewerDlg* p)
    {
        // g_bStopLockViewerTick must be set before the unbounded wait. LockViewerTickThreadProc leaves its loop only after it sees g_bStopLockViewerTick
        // nonzero, so waiting first would never return.
        g_bStopLockViewerTick = 1;
        WaitForSingleObject(*(void**)((nint)p + 276L), uint.MaxValue);
        *(int*)((nint)p + 276L) = 0;
        // Stops and closes the animation at +184 with ACM_STOP and a null ACM_OPENW, matching
        // WaitAnimateDlgClose.
        SendMessageW(*(HWND__**)((nint)p + 184L), 1126u, 0u, 0);
        SendMessageW(*(HWND__**)((nint)p + 184L), 1127u, 0u, 0);
        CmdTargetEndWaitCursor((CCmdTarget*)p);
        // The parent is re-enabled and focused before the dialog is destroyed, so input returns to
        // it.
        WndEnableWindow(WndFromHandle(GetParent(*(HWND__**)((nint)p + 32L))), 1);
        WndSetFocus(WndFromHandle(GetParent(*(HWND__**)((nint)p + 32L))));
        WndDestroyWindow((CWnd*)p);
    }

    internal static unsafe uint LockViewerTickThreadProc(void* pParam)
    {
        if (g_bStopLockViewerTick == 0)
        {
            // Sends message 2012 to the dialog every 20 ms while its window exists. g_bStopLockViewerTick is checked
            // only after each sleep, so stopping can take up to one interval.
            while (true)
            {
                if (IsWindow(*(HWND__**)((nint)pParam + 32L)) == 1)
                {
                    // SendMessageW blocks this thread until the dialog has handled 2012, so ticks
                    // cannot pile up in the queue.
                    SendMessageW(*(HWND__**)((nint)pParam + 32L), 2012u, 0u, 0);
                }
                Sleep(20u);
                if (g_bStopLockViewerTick != 0)
                {
                    break;
                }
            }
        }
        return 0u;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsSafeForManagedCode()
    {
        // A reason of uint.MaxValue means the code is not inside DllMain. Reasons 1
        // (DLL_PROCESS_ATTACH) and 0 (DLL_PROCESS_DETACH) return false, and thread attach or
        // detach reasons return true.
        if (__native_dllmain_reason == uint.MaxValue)
        {
            return true;
        }
        return __native_dllmain_reason != 1u && __native_dllmain_reason != 0u;
    }

    internal static void ThrowNestedModuleLoadException(Exception innerException, Exception nestedException)
    {
        // Wraps both the first failure and the one raised while handling it, so neither is lost.
        throw new b.ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", innerException, nestedException);
    }

    internal static void ThrowModuleLoadException(string errorMessage)
    {
        throw new b.ModuleLoadException(errorMessage);
    }

    internal static void ThrowModuleLoadException(string errorMessage, Exception innerException)
    {
        throw new b.ModuleLoadException(errorMessage, innerException);
    }

    internal static void RegisterModuleUninitializer(EventHandler handler)
    {
        // Adds the handler to the module uninitializer's list.
        b.ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
    }

    [SecuritySafeCritical]
    internal static unsafe Guid ToManagedGuid(_GUID* guid)
    {
        // Rebuilds the GUID field by field from its native layout: a 32-bit Data1, 16-bit Data2
        // and Data3, and 8 bytes of Data4, read in the machine's own byte order.
        Guid result = new Guid((uint)(*(int*)guid), *(ushort*)((nint)guid + 4), *(ushort*)((nint)guid + 6), *(byte*)((nint)guid + 8), *(byte*)((nint)guid + 9), *(byte*)((nint)guid + 10), *(byte*)((nint)guid + 11), *(byte*)((nint)guid + 12), *(byte*)((nint)guid + 13), *(byte*)((nint)guid + 14), *(byte*)((nint)guid + 15));
        return result;
    }

    [SecuritySafeCritical]
    internal static unsafe int DoNothing(void* cookie)
    {
        // Keeps a boxed value alive and returns 0. The cookie is not used.
        GC.KeepAlive((object)int.MaxValue);
        return 0;
    }

    [SecuritySafeCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool DefaultDomainNeedsInitialization()
    {
        // True when eap() holds and bpp is still false, or when eaq() holds, bpr is false and the
        // native startup state is still its default value.
        return (eap() && !bpp) || (eaq() && !bpr && __native_startup_state == default(__enative_startup_state));
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool eas()
    {
        return bpq;
    }

    internal static void eau()
    {
        // OnDomainUnload reads this flag and skips its body while it is 0.
        g_bDomainInitialized = 0;
    }

    internal static void eav()
    {
        // Resetting this lets the exchange in OnDomainUnload succeed once again.
        g_bDomainUninitialized = 0;
    }

    internal static void eaw()
    {
        bpc = false;
    }

    internal static void eax()
    {
        bpk = default(b.Progress.State);
    }

    internal static void eay()
    {
        bpf = default(b.Progress.State);
    }

    internal static void eaz()
    {
        bpn = default(b.Progress.State);
    }

    internal static void eba()
    {
        bpa = default(b.Progress.State);
    }

    [SecurityCritical]
    internal static unsafe void LanguageSupportInitializeDefaultDomain(b.LanguageSupport* p)
    {
        StringGcRootAssign((StringGcRoot*)p, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        // The failure message is recorded before eat runs, so an error raised inside eat is
        // reported with that text.
        eat();
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void LanguageSupportInitializeUninitializer(b.LanguageSupport* p)
    {
        // The message is recorded first, so a failure while registering OnDomainUnload is reported with it.
        StringGcRootAssign((StringGcRoot*)p, "The C++ module failed to load during registration for the unload events.\n");
        RegisterModuleUninitializer(new EventHandler(OnDomainUnload));
    }

    [SecurityCritical]
    internal static void CallAppExitCallback()
    {
        _app_exit_callback();
    }

    [SecurityCritical]
    internal static unsafe int UninitializeDefaultDomain(void* cookie)
    {
        // Runs the exit callback, then clears bpp. CRT teardown through _cexit runs only when bpv
        // is set, and it resets the startup state and bpv. Finally bpr is cleared, and the method
        // returns 0.
        _exit_callback();
        bpp = false;
        if (bpv)
        {
            _cexit();
            __native_startup_state = default(__enative_startup_state);
            bpv = false;
        }
        bpr = false;
        return 0;
    }

    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [PrePrepareMethod]
    [SecurityCritical]
    internal static void OnDomainUnload(object source, EventArgs arguments)
    {
        // g_bDomainInitialized must be nonzero, and the exchange on g_bDomainUninitialized lets only the first unload event run the
        // body.
        if (g_bDomainInitialized != 0 && Interlocked.Exchange(ref g_bDomainUninitialized, 1) == 0)
        {
            // Every unload decrements the domain count, but only the domain that brings it to 0
            // runs ebk, and it does so after its own exit callback.
            bool lastDomain = Interlocked.Decrement(ref g_nAppDomainCount) == 0;
            CallAppExitCallback();
            if (lastDomain)
            {
                ebk();
            }
        }
    }
}
