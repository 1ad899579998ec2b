/*
 * Supplies the Win32/MFC-style message handlers and helpers for several custom controls: an
 * extended list control, a bitmap button, a page-number edit, a generic numeric edit and header
 * info arrays. It also holds the getters and setters of an application-settings object and the
 * operations of a target manager. Every member reads and writes object fields through fixed byte
 * offsets; the window handle used for messages is the int at offset 32. Handlers usually call
 * WndDefault first and then adjust state and repaint. The list control, by contrast, asks an
 * optional notify window before acting and tells it again afterwards.
 */
using System;
using System.Globalization;

internal partial class Module1
{
    /// <summary>
    /// Binds five dialog controls to CWnd members placed 116 bytes apart, from offset 164 up to
    /// 628, in the order the IDs are listed.
    /// </summary>
    internal static unsafe void AboutDlgDoDataExchange(CAboutDlg* p, CDataExchange* pDX)
    {
        DDX_Control(pDX, 1, (CWnd*)((nint)p + 164));
        DDX_Control(pDX, 1001, (CWnd*)((nint)p + 280));
        DDX_Control(pDX, 1002, (CWnd*)((nint)p + 396));
        DDX_Control(pDX, 1003, (CWnd*)((nint)p + 512));
        DDX_Control(pDX, 1000, (CWnd*)((nint)p + 628));
    }

    /// <summary>
    /// Narrows the template ID to 16 bits, so an ID above 65535 loses its high bits before the
    /// dialog resource is looked up.
    /// </summary>
    internal static unsafe int DialogCreate(CDialog* p, uint nIDTemplate, CWnd* pParentWnd)
    {
        return DialogCreateFromResource(p, (ushort)nIDTemplate, pParentWnd);
    }

    /// <summary>
    /// Width is right (offset 8) minus left (offset 0); for a rectangle spanning 10 to 110 this
    /// gives 100, and a rectangle with right below left gives a negative value.
    /// </summary>
    internal static unsafe int RectWidth(CRect* p)
    {
        return *(int*)((nint)p + 8) - *(int*)p;
    }

    /// <summary>
    /// Zeroes all four int coordinates and returns the same pointer, so the call can be chained.
    /// </summary>
    internal static unsafe CRect* RectInitEmpty(CRect* p)
    {
        *(int*)p = 0;
        *(int*)((nint)p + 4) = 0;
        *(int*)((nint)p + 8) = 0;
        *(int*)((nint)p + 12) = 0;
        return p;
    }

    internal static unsafe CWinApp* AfxGetApp()
    {
        // The application object pointer is the int stored at offset 4 of the module state.
        return (CWinApp*)*(int*)((nint)AfxGetModuleState() + 4);
    }

    internal static unsafe void ObjectDelete(void* p)
    {
        @delete(p);
    }

    internal static unsafe void ObjectSerialize(CObject* p, CArchive* ar)
    {
    }

    internal static unsafe void ObjectAssertValid(CObject* p)
    {
    }

    internal static unsafe void ObjectDump(CObject* p, CDumpContext* dc)
    {
    }

    internal static unsafe void WndDoDataExchange(CWnd* p, CDataExchange* pDX)
    {
    }

    /// <summary>
    /// Disables the window itself (EnableWindow with FALSE); WndEndModalState re-enables it, so the
    /// two calls must be paired or the window stays disabled.
    /// </summary>
    internal static unsafe void WndBeginModalState(CWnd* p)
    {
        EnableWindow(*(int*)((nint)p + 32), 0);
    }

    internal static unsafe void WndEndModalState(CWnd* p)
    {
        EnableWindow(*(int*)((nint)p + 32), 1);
    }

    internal static unsafe void* ObjectNew(uint nSize)
    {
        return @new(nSize);
    }

    internal static unsafe void ObjectDestruct(CObject* p)
    {
    }

    internal static unsafe CRuntimeClass* ToolTipCtrlExGetBaseClass()
    {
        return ToolTipCtrlGetThisClass();
    }

    internal static unsafe AFX_MSGMAP* ToolTipCtrlExGetMessageMap(CToolTipCtrlEx* p)
    {
        return ToolTipCtrlExGetThisMessageMap();
    }

    internal static unsafe AFX_MSGMAP* ListCtrlToolTipGetMessageMap(CListCtrlToolTip* p)
    {
        return ListCtrlToolTipGetThisMessageMap();
    }

    internal static unsafe AFX_MSGMAP* SortlessHeaderCtrlGetMessageMap(CSortlessHeaderCtrl* p)
    {
        return SortlessHeaderCtrlGetThisMessageMap();
    }

    internal static unsafe CRuntimeClass* HeaderCtrlExGetBaseClass()
    {
        return HeaderCtrlGetThisClass();
    }

    internal static unsafe AFX_MSGMAP* HeaderCtrlExGetMessageMap(CHeaderCtrlEx* p)
    {
        return HeaderCtrlExGetThisMessageMap();
    }

    /// <summary>
    /// Only the string member at offset 4 needs destroying; the int at offset 0 has no cleanup.
    /// </summary>
    internal static unsafe void HeaderInfoDestruct(CHeaderCtrlEx.tagHEADERINFO* p)
    {
        StringDestruct((ATL.CStringT*)((nint)p + 4));
    }

    /// <summary>
    /// Tooltips are enabled before the base subclassing runs, so they are active as soon as the
    /// window is attached.
    /// </summary>
    internal static unsafe void HeaderCtrlExPreSubclassWindow(CHeaderCtrlEx* p)
    {
        WndEnableToolTips((CWnd*)p, 1);
        WndPreSubclassWindow((CWnd*)p);
    }

    internal static unsafe AFX_MSGMAP* ListCtrlExGetMessageMap(CListCtrlEx* p)
    {
        return ListCtrlExGetThisMessageMap();
    }

    internal static unsafe int ListCtrlExOnEraseBkgnd(CListCtrlEx* p, CDC* pDC)
    {
        return WndDefault((CWnd*)p);
    }

    /// <summary>
    /// When the flag at offset 132 is zero, any scroll bar named in the window style is hidden on
    /// every resize: WS_VSCROLL hides the vertical bar (1) and WS_HSCROLL the horizontal one (0).
    /// The field at 116 is cleared on every size change.
    /// </summary>
    internal static unsafe void ListCtrlExOnSize(CListCtrlEx* p, uint nType, int cx, int cy)
    {
        if (*(int*)((nint)p + 132) == 0)
        {
            uint style = WndGetStyle((CWnd*)p);
            if ((style & 2097152u) != 0u)
            {
                ShowScrollBar(*(int*)((nint)p + 32), 1, 0);
            }

            if ((style & 1048576u) != 0u)
            {
                ShowScrollBar(*(int*)((nint)p + 32), 0, 0);
            }
        }

        *(int*)((nint)p + 116) = 0;
    }

    /// <summary>
    /// The notify window (offset 124) is first sent the configured message with WM_HSCROLL and
    /// lParam 1. A nonzero reply cancels the scroll. Otherwise the scroll runs and the notify
    /// window is told again with lParam 0.
    /// </summary>
    internal static unsafe void ListCtrlExOnHScroll(CListCtrlEx* p, uint nSBCode, uint nPos, CScrollBar* pScrollBar)
    {
        uint notifyWnd = (uint)(*(int*)((nint)p + 124));
        if (notifyWnd != 0u)
        {
            uint notifyMsg = (uint)(*(int*)((nint)p + 128));
            if (SendMessageW(notifyWnd, notifyMsg, 276u, 1) != 0)
            {
                return;
            }
        }

        *(int*)((nint)p + 116) = 0;
        WndOnHScroll((CWnd*)p, nSBCode, nPos, pScrollBar);
        // For thumb position/track codes the list is scrolled by hand with LVM_SCROLL. The delta
        // is the new thumb position minus the current scroll position, e.g. 100 - 40 scrolls 60
        // units right. Because the subtraction is unsigned, a leftward move wraps to a large uint,
        // which the receiver sees as a negative value.
        if (nSBCode == 4u || nSBCode == 5u)
        {
            uint delta = nPos - (uint)WndGetScrollPos((CWnd*)p, 0);
            SendMessageW(*(int*)((nint)p + 32), 4116u, delta, 0);
        }

        // The notify window is read again because the scroll handling above may have changed it.
        notifyWnd = (uint)(*(int*)((nint)p + 124));
        if (notifyWnd != 0u)
        {
            SendMessageW(notifyWnd, (uint)(*(int*)((nint)p + 128)), 276u, 0);
        }
    }

    /// <summary>
    /// Uses the same ask-then-tell protocol with the notify window as the horizontal scroll
    /// handler, using WM_MOUSEWHEEL. A cancelled wheel returns 0, otherwise the default handler's
    /// result is returned.
    /// </summary>
    internal static unsafe int ListCtrlExOnMouseWheel(CListCtrlEx* p, uint nFlags, short zDelta, CPoint pt)
    {
        uint notifyWnd = (uint)(*(int*)((nint)p + 124));
        if (notifyWnd != 0u)
        {
            uint notifyMsg = (uint)(*(int*)((nint)p + 128));
            if (SendMessageW(notifyWnd, notifyMsg, 522u, 1) != 0)
            {
                return 0;
            }
        }

        *(int*)((nint)p + 116) = 0;
        int result = WndDefault((CWnd*)p);
        notifyWnd = (uint)(*(int*)((nint)p + 124));
        if (notifyWnd != 0u)
        {
            SendMessageW(notifyWnd, (uint)(*(int*)((nint)p + 128)), 522u, 0);
        }

        return result;
    }

    /// <summary>
    /// Up and Down arrows clear the flag at offset 120 before default processing, and
    /// ListCtrlExOnKeyUp sets it back to 1. The flag is therefore zero only while such a key is
    /// held.
    /// </summary>
    internal static unsafe void ListCtrlExOnKeyDown(CListCtrlEx* p, uint nChar, uint nRepCnt, uint nFlags)
    {
        uint notifyWnd = (uint)(*(int*)((nint)p + 124));
        if (notifyWnd != 0u)
        {
            uint notifyMsg = (uint)(*(int*)((nint)p + 128));
            if (SendMessageW(notifyWnd, notifyMsg, 256u, 1) != 0)
            {
                return;
            }
        }

        if (nChar == 38u || nChar == 40u)
        {
            *(int*)((nint)p + 120) = 0;
        }

        WndDefault((CWnd*)p);
        // Only Left and Right arrows trigger the post-notification with lParam 0; other keys are
        // asked about beforehand but never reported afterwards.
        if (nChar == 37u || nChar == 39u)
        {
            *(int*)((nint)p + 120) = 0;
            notifyWnd = (uint)(*(int*)((nint)p + 124));
            if (notifyWnd != 0u)
            {
                SendMessageW(notifyWnd, (uint)(*(int*)((nint)p + 128)), 256u, 0);
            }
        }
    }

    internal static unsafe void ListCtrlExOnKeyUp(CListCtrlEx* p, uint nChar, uint nRepCnt, uint nFlags)
    {
        if (nChar == 38u || nChar == 40u)
        {
            *(int*)((nint)p + 120) = 1;
        }

        WndDefault((CWnd*)p);
    }

    /// <summary>
    /// A null handle is accepted and turns notifications off; a non-null handle that is not a live
    /// window is rejected without changing the stored target or message.
    /// </summary>
    internal static unsafe int ListCtrlExSetNotifyWindow(CListCtrlEx* p, HWND__* hWnd, uint uMessage)
    {
        if (hWnd != null && IsWindow(hWnd) == 0)
        {
            return 0;
        }

        *(int*)((nint)p + 124) = (int)hWnd;
        *(int*)((nint)p + 128) = (int)uMessage;
        return 1;
    }

    internal static unsafe AFX_MSGMAP* BitmapBtnGetMessageMap(CBitmapBtn* p)
    {
        return BitmapBtnGetThisMessageMap();
    }

    /// <summary>
    /// When BM_GETSTATE reports focus (bit 8), the undefault-pushbutton code (32) is toggled off
    /// and the default-pushbutton code (16) added. Otherwise 8224 (button plus
    /// undefault-pushbutton) is ORed in, so the dialog manager treats the focused button as the
    /// default.
    /// </summary>
    internal static unsafe uint BitmapBtnOnGetDlgCode(CBitmapBtn* p)
    {
        int code = WndDefault((CWnd*)p);
        if ((SendMessageW(*(int*)((nint)p + 32), 242u, 0u, 0) & 8) != 0)
        {
            code = code ^ 32 | 16;
        }
        else
        {
            code = code | 8224;
        }

        return (uint)code;
    }

    internal static unsafe int BitmapBtnOnSetStyle(CBitmapBtn* p, uint wParam, int lParam)
    {
        return 0;
    }

    /// <summary>
    /// Stores the flat flag at offset 168 and repaints the whole button with background erase.
    /// </summary>
    internal static unsafe void BitmapBtnSetFlat(CBitmapBtn* p, int bState)
    {
        *(int*)((nint)p + 168) = bState;
        InvalidateRect(*(int*)((nint)p + 32), null, 1);
    }

    internal static unsafe void BitmapBtnSetDrawFocus(CBitmapBtn* p, int bFocus)
    {
        *(int*)((nint)p + 136) = bFocus;
        InvalidateRect(*(int*)((nint)p + 32), null, 1);
    }

    /// <summary>
    /// Flat buttons whose state at offset 120 is 1 reset that state to 0 and repaint on focus loss.
    /// The activate, enable and cancel-mode handlers below apply the same reset.
    /// </summary>
    internal static unsafe void BitmapBtnOnKillFocus(CBitmapBtn* p, CWnd* pNewWnd)
    {
        WndDefault((CWnd*)p);
        if (*(int*)((nint)p + 168) != 0 && *(int*)((nint)p + 120) == 1)
        {
            *(int*)((nint)p + 120) = 0;
            InvalidateRect(*(int*)((nint)p + 32), null, 1);
        }
    }

    internal static unsafe void BitmapBtnOnActivate(CBitmapBtn* p, uint nState, CWnd* pWndOther, int bMinimized)
    {
        WndDefault((CWnd*)p);
        // Only deactivation (nState 0) resets the state; activation leaves it alone.
        if (nState == 0u && *(int*)((nint)p + 168) != 0 && *(int*)((nint)p + 120) == 1)
        {
            *(int*)((nint)p + 120) = 0;
            InvalidateRect(*(int*)((nint)p + 32), null, 1);
        }
    }

    internal static unsafe void BitmapBtnOnEnable(CBitmapBtn* p, int bEnable)
    {
        WndDefault((CWnd*)p);
        // Only disabling resets the state; enabling a button keeps whatever state it had.
        if (bEnable == 0 && *(int*)((nint)p + 168) != 0 && *(int*)((nint)p + 120) == 1)
        {
            *(int*)((nint)p + 120) = 0;
            InvalidateRect(*(int*)((nint)p + 32), null, 1);
        }
    }

    internal static unsafe void BitmapBtnOnCancelMode(CBitmapBtn* p)
    {
        WndDefault((CWnd*)p);
        if (*(int*)((nint)p + 168) != 0 && *(int*)((nint)p + 120) == 1)
        {
            *(int*)((nint)p + 120) = 0;
            InvalidateRect(*(int*)((nint)p + 32), null, 1);
        }
    }

    /// <summary>
    /// The capture is released only while the state at offset 120 is 1, and the repaint happens
    /// before default processing.
    /// </summary>
    internal static unsafe void BitmapBtnOnCaptureChanged(CBitmapBtn* p, CWnd* pWnd)
    {
        if (*(int*)((nint)p + 120) == 1)
        {
            ReleaseCapture();
            InvalidateRect(*(int*)((nint)p + 32), null, 1);
        }

        WndDefault((CWnd*)p);
    }

    /// <summary>
    /// The low word of GWL_STYLE is read before the style is replaced. Bit 1 sets the flag at
    /// offset 432 and bit 2 the flag at 436, keeping those style bits after owner-draw style 11 is
    /// ORed in through BM_SETSTYLE with redraw.
    /// </summary>
    internal static unsafe void BitmapBtnPreSubclassWindow(CBitmapBtn* p)
    {
        uint style = (uint)(GetWindowLongW(*(int*)((nint)p + 32), -16) & 65535);
        if ((style & 1u) != 0u)
        {
            *(int*)((nint)p + 432) = 1;
        }

        if ((style & 2u) != 0u)
        {
            *(int*)((nint)p + 436) = 1;
        }

        SendMessageW(*(int*)((nint)p + 32), 244u, style | 11u, 1);
        WndPreSubclassWindow((CWnd*)p);
    }

    /// <summary>
    /// The tooltip is initialised on every message, and each message is relayed (TTM_RELAYEVENT) to
    /// the tooltip window at offset 228 before base pretranslation.
    /// </summary>
    internal static unsafe int BitmapBtnPreTranslateMessage(CBitmapBtn* p, tagMSG* pMsg)
    {
        BitmapBtnInitToolTip(p);
        SendMessageW(*(int*)((nint)p + 228), 1031u, 0u, pMsg);
        return WndPreTranslateMessage((CWnd*)p, pMsg);
    }

    /// <summary>
    /// A double-click (515) is rewritten as a button-down (513), so the second click of a fast pair
    /// acts as an ordinary press instead of a double-click.
    /// </summary>
    internal static unsafe int BitmapBtnDefWindowProc(CBitmapBtn* p, uint message, uint wParam, int lParam)
    {
        uint translated;
        if (message != 515u)
        {
            translated = message;
        }
        else
        {
            translated = 513u;
        }

        message = translated;
        return WndDefWindowProc((CWnd*)p, message, wParam, lParam);
    }

    /// <summary>
    /// A nonzero cursor handle at offset 192 overrides the cursor and marks the message handled;
    /// otherwise default processing picks the cursor.
    /// </summary>
    internal static unsafe int BitmapBtnOnSetCursor(CBitmapBtn* p, CWnd* pWnd, uint nHitTest, uint message)
    {
        uint cursor = (uint)(*(int*)((nint)p + 192));
        if (cursor != 0u)
        {
            SetCursor(cursor);
            return 1;
        }

        return WndDefault((CWnd*)p);
    }

    internal static unsafe HBRUSH__* BitmapBtnCtlColor(CBitmapBtn* p, CDC* pDC, uint nCtlColor)
    {
        // Returns stock object 5 (the null brush), so the control background is not painted by the
        // parent's colour handler.
        return (HBRUSH__*)GetStockObject(5);
    }

    /// <summary>
    /// Drops the cached memory DC (offset 404) and GDI object (offset 420), then reloads the system
    /// colours without forcing a repaint.
    /// </summary>
    internal static unsafe void BitmapBtnOnSysColorChange(CBitmapBtn* p)
    {
        WndOnSysColorChange((CWnd*)p);
        DCDeleteDC((CDC*)((nint)p + 404));
        GdiObjectDeleteObject((CGdiObject*)((nint)p + 420));
        BitmapBtnSetDefaultColors(p, 0);
    }

    /// <summary>
    /// Both IDs load from the module found for the "in" bitmap, so the "out" bitmap must live in
    /// the same resource module. The two handles and their transparent colours are then passed to
    /// BitmapBtnSetBitmapHandles.
    /// </summary>
    internal static unsafe uint BitmapBtnSetBitmaps(CBitmapBtn* p, int nBitmapIn, uint crTransColorIn, int nBitmapOut, uint crTransColorOut)
    {
        HINSTANCE__* instance;
        ushort bitmapId = (ushort)nBitmapIn;
        instance = AfxFindResourceHandle(bitmapId, 2);
        HBITMAP__* bitmapOut;
        HBITMAP__* bitmapIn = (HBITMAP__*)LoadImageW(instance, bitmapId, 0u, 0, 0, 0u);
        bitmapOut = (HBITMAP__*)LoadImageW(instance, (ushort)nBitmapOut, 0u, 0, 0, 0u);
        return BitmapBtnSetBitmapHandles(p, bitmapIn, crTransColorIn, bitmapOut, crTransColorOut);
    }

    /// <summary>
    /// Builds a 1-bit mask the size of the source: null if the mask cannot be created, otherwise a
    /// new bitmap the caller must delete. The source bitmap is modified in place.
    /// </summary>
    internal static unsafe HBITMAP__* BitmapBtnCreateBitmapMask(CBitmapBtn* p, HBITMAP__* hSourceBitmap, uint dwWidth, uint dwHeight, uint crTransColor)
    {
        HDC__* sourceDC, maskDC;
        HBITMAP__* mask = CreateBitmap((int)dwWidth, (int)dwHeight, 1u, 1u, 0);
        if (mask == null)
        {
            return null;
        }

        sourceDC = CreateCompatibleDC(null);
        maskDC = CreateCompatibleDC(null);
        uint oldTextColor, oldBkColor;
        HBITMAP__* oldMaskBitmap;
        HBITMAP__* oldSourceBitmap = (HBITMAP__*)SelectObject(sourceDC, (void*)hSourceBitmap);
        oldMaskBitmap = (HBITMAP__*)SelectObject(maskDC, (void*)mask);
        // With the source background set to the transparent colour, the SRCCOPY into the
        // monochrome mask turns matching pixels white and every other pixel black.
        oldBkColor = SetBkColor(sourceDC, crTransColor);
        BitBlt(maskDC, 0, 0, (int)dwWidth, (int)dwHeight, sourceDC, 0, 0, 13369376u);
        // Text white and background black, then SRCAND of the mask onto the source, turns the
        // transparent pixels of the source black while the rest keep their colour.
        oldTextColor = SetTextColor(sourceDC, 16777215u);
        SetBkColor(sourceDC, 0u);
        BitBlt(sourceDC, 0, 0, (int)dwWidth, (int)dwHeight, maskDC, 0, 0, 8913094u);
        SetTextColor(maskDC, oldTextColor);
        SetBkColor(sourceDC, oldBkColor);
        SelectObject(sourceDC, (void*)oldSourceBitmap);
        SelectObject(maskDC, (void*)oldMaskBitmap);
        DeleteDC(sourceDC);
        DeleteDC(maskDC);
        return mask;
    }

    /// <summary>
    /// Fills the four colour fields at offsets 140 to 152 with button-face (15) and button-text
    /// (18) system colours in alternating order. A repaint happens only when bRepaint is exactly 1,
    /// and the result is always 0.
    /// </summary>
    internal static unsafe uint BitmapBtnSetDefaultColors(CBitmapBtn* p, int bRepaint)
    {
        *(int*)((nint)p + 140) = (int)GetSysColor(15);
        *(int*)((nint)p + 144) = (int)GetSysColor(18);
        *(int*)((nint)p + 148) = (int)GetSysColor(15);
        *(int*)((nint)p + 152) = (int)GetSysColor(18);
        if (bRepaint == 1)
        {
            InvalidateRect(*(int*)((nint)p + 32), null, 1);
        }

        return 0u;
    }

    /// <summary>
    /// The requested state is stored at offset 156 before the window is enabled or disabled, so the
    /// field reflects the request even if the base call changes nothing.
    /// </summary>
    internal static unsafe int BitmapBtnEnableWindow(CBitmapBtn* p, int bEnable)
    {
        *(int*)((nint)p + 156) = bEnable;
        return WndEnableWindow((CWnd*)p, bEnable);
    }

    internal static unsafe uint BitmapBtnOnDrawBorder(CBitmapBtn* p, CDC* pDC, tagRECT* pRect)
    {
        // A nonzero flag at offset 124 swaps the two edge colours, drawing shadow on the top-left
        // and highlight on the bottom-right so the border looks sunken.
        if (*(int*)((nint)p + 124) != 0)
        {
            DCDraw3dRect(pDC, pRect, GetSysColor(16), GetSysColor(20));
        }
        else
        {
            DCDraw3dRect(pDC, pRect, GetSysColor(20), GetSysColor(16));
        }

        return 0u;
    }

    internal static unsafe AFX_MSGMAP* PageEditGetMessageMap(CPageEdit* p)
    {
        return PageEditGetThisMessageMap();
    }

    /// <summary>
    /// Any double-click selects all the text (EM_SETSEL 0 to -1), scrolls the caret into view and
    /// takes focus.
    /// </summary>
    internal static unsafe void PageEditOnLButtonDblClk(CPageEdit* p, uint nFlags, CPoint point)
    {
        SendMessageW(*(int*)((nint)p + 32), 177u, 0u, -1);
        SendMessageW(*(int*)((nint)p + 32), 183u, 0u, 0);
        WndSetFocus((CWnd*)p);
    }

    /// <summary>
    /// Same select-all as a double-click, but the window that had focus before (WndSetFocus's
    /// return) is saved at offset 116 so Enter can give focus back.
    /// </summary>
    internal static unsafe void PageEditOnLButtonDown(CPageEdit* p, uint nFlags, CPoint point)
    {
        SendMessageW(*(int*)((nint)p + 32), 177u, 0u, -1);
        SendMessageW(*(int*)((nint)p + 32), 183u, 0u, 0);
        *(int*)((nint)p + 116) = WndSetFocus((CWnd*)p);
    }

    /// <summary>
    /// After default focus loss, bvo is called with the two ints at offsets 120 and 124.
    /// </summary>
    internal static unsafe void PageEditOnKillFocus(CPageEdit* p, CWnd* pNewWnd)
    {
        WndDefault((CWnd*)p);
        bvo(p, *(int*)((nint)p + 120), *(int*)((nint)p + 124));
    }

    internal static unsafe void PageEditOnChar(CPageEdit* p, uint nChar, uint nRepCnt, uint nFlags)
    {
        // Unsigned subtraction makes one comparison cover '0'..'9': a char below 48 wraps to a
        // huge value and fails. Only digits, '/' (47) and backspace (8) reach the default handler;
        // other characters are swallowed.
        bool isDigit = nChar - 48u <= 9u;
        if (nChar != 47u && nChar != 8u && !isDigit)
        {
            return;
        }

        WndDefault((CWnd*)p);
    }

    internal static unsafe int PageEditPreTranslateMessage(CPageEdit* p, tagMSG* pMsg)
    {
        // Only WM_KEYDOWN (256) is filtered. Escape is swallowed (returns 1) so it does not close
        // the dialog.
        if (*(int*)((nint)pMsg + 4) == 256)
        {
            uint key = (uint)(*(int*)((nint)pMsg + 8));
            if (key == 27u)
            {
                return 1;
            }

            if (key == 13u)
            {
                // Enter validates the text with PageEditCheckText. On success focus goes back to
                // the saved window if one was recorded; on failure all text is reselected for
                // retyping. The check's result is returned as the handled flag.
                int result = PageEditCheckText(p);
                if (result != 0)
                {
                    uint previousFocus = (uint)(*(int*)((nint)p + 116));
                    if (previousFocus != 0u)
                    {
                        WndSetFocus(previousFocus);
                    }
                }
                else
                {
                    SendMessageW(*(int*)((nint)p + 32), 177u, 0u, -1);
                    SendMessageW(*(int*)((nint)p + 32), 183u, 0u, 0);
                }

                return result;
            }
        }

        return WndPreTranslateMessage((CWnd*)p, pMsg);
    }

    internal static unsafe AFX_MSGMAP* PageToolBarGetMessageMap(CPageToolBar* p)
    {
        return PageToolBarGetThisMessageMap();
    }

    internal static unsafe int PageToolBarWindowProc(CPageToolBar* p, uint message, uint wParam, int lParam)
    {
        return ControlBarWindowProc((CControlBar*)p, message, wParam, lParam);
    }

    internal static unsafe CRuntimeClass* GenericEditGetBaseClass()
    {
        return EditGetThisClass();
    }

    internal static unsafe AFX_MSGMAP* GenericEditGetMessageMap(CGenericEdit* p)
    {
        return GenericEditGetThisMessageMap();
    }

    internal static unsafe void GenericEditOnKeyDown(CGenericEdit* p, uint nChar, uint nRepCnt, uint nFlags)
    {
        // Delete (46) raises the flag at offset 128 for the duration of the bwh call and clears it
        // afterwards; other keys get default processing.
        if (nChar == 46u)
        {
            *(int*)((nint)p + 128) = 1;
            bwh(p, 46u, nRepCnt, nFlags);
            *(int*)((nint)p + 128) = 0;
        }
        else
        {
            WndDefault((CWnd*)p);
        }
    }

    internal static unsafe int GenericEditSetDataType(CGenericEdit* p, ushort wDataType)
    {
        // Only types 1 and 2 are accepted: the unsigned compare turns 0 into a wrapped huge value,
        // e.g. 0 - 1 becomes 4294967295, which fails.
        if ((uint)(wDataType - 1) <= 1u)
        {
            *(ushort*)((nint)p + 116) = wDataType;
            return 1;
        }

        return 0;
    }

    /// <summary>
    /// Digit counts 0 to 10 are stored only when the data type is 1 or 2; negative counts wrap to
    /// large uints and are rejected.
    /// </summary>
    internal static unsafe int GenericEditSetDecimalDigits(CGenericEdit* p, int nDigit)
    {
        ushort dataType = *(ushort*)((nint)p + 116);
        if (dataType == 1 || dataType == 2)
        {
            if ((uint)nDigit <= 10u)
            {
                *(int*)((nint)p + 132) = nDigit;
                return 1;
            }
        }

        return 0;
    }

    /// <summary>
    /// Returns -1 unless the data type is 2 and 0 when there is no dot. Otherwise it counts digit
    /// characters from the dot to the end of the string, e.g. "12.345" gives 3 and "7." gives 0.
    /// </summary>
    internal static unsafe int GenericEditGetDecimalCount(CGenericEdit* p, ATL.CStringT* strValue)
    {
        int index, dotPos;
        int count = 0;
        if (*(ushort*)((nint)p + 116) != 2)
        {
            return -1;
        }

        dotPos = StringFind(strValue, '.', 0);
        if (dotPos == -1)
        {
            return 0;
        }

        index = dotPos;
        if (dotPos < SimpleStringGetLength((ATL.CSimpleStringT*)strValue))
        {
            do
            {
                if (isdigit(SimpleStringGetAt((ATL.CSimpleStringT*)strValue, index)) != 0)
                {
                    count = count + 1;
                }

                index = index + 1;
            }
            while (index < SimpleStringGetLength((ATL.CSimpleStringT*)strValue));
        }

        return count;
    }

    /// <summary>
    /// The range must be enabled (offset 124) and satisfy nMin &lt;= nMax. When the flag at offset
    /// 120 is zero, negative bounds are refused too, so (-5, 10) fails and (0, 10) succeeds. A
    /// rejected call leaves the old range stored.
    /// </summary>
    internal static unsafe int GenericEditSetRange(CGenericEdit* p, int nMin, int nMax)
    {
        if (*(int*)((nint)p + 124) == 0)
        {
            return 0;
        }

        if (nMin > nMax)
        {
            return 0;
        }

        if (*(int*)((nint)p + 120) == 0)
        {
            if (nMin < 0 || nMax < 0)
            {
                return 0;
            }
        }

        *(int*)((nint)p + 140) = nMin;
        *(int*)((nint)p + 144) = nMax;
        return 1;
    }

    internal static unsafe void GenericEditEnableRange(CGenericEdit* p, int bMinMaxRange)
    {
        *(int*)((nint)p + 124) = bMinMaxRange;
    }

    internal static unsafe CRuntimeClass* SafePassEditGetBaseClass()
    {
        return EditGetThisClass();
    }

    internal static unsafe AFX_MSGMAP* SafePassEditGetMessageMap(CSafePassEdit* p)
    {
        return SafePassEditGetThisMessageMap();
    }

    internal static unsafe CRuntimeClass* ComboBoxExToolTipGetBaseClass()
    {
        return edx();
    }

    internal static unsafe AFX_MSGMAP* ComboBoxExToolTipGetMessageMap(CComboBoxExToolTip* p)
    {
        return ComboBoxExToolTipGetThisMessageMap();
    }

    internal static unsafe void ComboBoxExToolTipPreSubclassWindow(CComboBoxExToolTip* p)
    {
        WndEnableToolTips((CWnd*)p, 1);
        WndPreSubclassWindow((CWnd*)p);
    }

    /// <summary>
    /// Negative indexes throw. Indexes past the end grow the array to nIndex + 1, e.g. index 5 on a
    /// 2-element array yields 6 elements. Each 8-byte element then receives the int field and the
    /// string (through string assignment).
    /// </summary>
    internal static unsafe void HeaderInfoArraySetAtGrow(HeaderInfoArray* p, int nIndex, CHeaderCtrlEx.tagHEADERINFO* newElement)
    {
        if (nIndex < 0)
        {
            AfxThrowInvalidArgException();
        }

        if (nIndex >= *(int*)((nint)p + 8))
        {
            HeaderInfoArraySetSize(p, nIndex + 1, -1);
        }

        CHeaderCtrlEx.tagHEADERINFO* element = (CHeaderCtrlEx.tagHEADERINFO*)(nIndex * 8 + *(int*)((nint)p + 4));
        *(int*)element = *(int*)newElement;
        StringAssign((ATL.CStringT*)((nint)element + 4), (ATL.CStringT*)((nint)newElement + 4));
    }

    internal static unsafe void HeaderInfoArraySerialize(HeaderInfoArray* p, CArchive* archive)
    {
        // Bit 1 of the archive mode at offset 24 marks loading. Storing writes the element count;
        // loading reads the count and resizes before the element bytes are read into the buffer.
        if ((*(int*)((nint)archive + 24) & 1) == 0)
        {
            ArchiveWriteCount(archive, (uint)(*(int*)((nint)p + 8)));
        }
        else
        {
            uint size = ArchiveReadCount(archive);
            HeaderInfoArraySetSize(p, (int)size, -1);
        }

        SerializeHeaderInfoElements(archive, (CHeaderCtrlEx.tagHEADERINFO*)*(int*)((nint)p + 4), *(int*)((nint)p + 8));
    }

    /// <summary>
    /// A nonzero count with a null buffer throws. A zero count does nothing in either direction.
    /// </summary>
    internal static unsafe void SerializeHeaderInfoElements(CArchive* ar, CHeaderCtrlEx.tagHEADERINFO* pElements, int nCount)
    {
        if (nCount != 0 && pElements == null)
        {
            AfxThrowInvalidArgException();
        }

        uint remaining;
        CHeaderCtrlEx.tagHEADERINFO* element = pElements;
        if ((*(int*)((nint)ar + 24) & 1) == 0)
        {
            remaining = (uint)nCount;
            while (remaining > 0u)
            {
                uint chunk;
                // Chunks are capped at 268435455 elements so chunk * 8 bytes (2147483640) still
                // fits in a signed 32-bit size.
                if (remaining >= 268435455u)
                {
                    chunk = 268435455u;
                }
                else
                {
                    chunk = remaining;
                }

                ArchiveWrite(ar, (void*)element, chunk * 8u);
                remaining = remaining - chunk;
                element = (CHeaderCtrlEx.tagHEADERINFO*)((int)(chunk * 8u) + (nint)element);
            }
        }
        else
        {
            remaining = (uint)nCount;
            while (remaining > 0u)
            {
                uint chunk;
                if (remaining >= 268435455u)
                {
                    chunk = 268435455u;
                }
                else
                {
                    chunk = remaining;
                }

                uint byteCount = chunk * 8u;
                // A short read throws an archive exception instead of returning a partly filled
                // array.
                if (ArchiveRead(ar, (void*)element, byteCount) != byteCount)
                {
                    AfxThrowArchiveException(3, 0);
                    break;
                }

                remaining = remaining - chunk;
                element = (CHeaderCtrlEx.tagHEADERINFO*)((int)(chunk * 8u) + (nint)element);
            }
        }
    }

    internal static unsafe CWnd* WndGetOwner(CWnd* p)
    {
        // Uses the explicit owner handle at offset 84 when set, otherwise falls back to the
        // window's parent.
        uint owner = (uint)(*(int*)((nint)p + 84));
        CWnd* result;
        if (owner != 0u)
        {
            result = WndFromHandle(owner);
        }
        else
        {
            result = WndFromHandle(GetParent(*(int*)((nint)p + 32)));
        }

        return result;
    }

    /// <summary>
    /// A null region object passes a null HRGN; otherwise the handle stored at offset 4 of the
    /// region object is used.
    /// </summary>
    internal static unsafe int WndRedrawWindow(CWnd* p, tagRECT* lpRectUpdate, CRgn* prgnUpdate, uint flags)
    {
        void* region;
        if (prgnUpdate == null)
        {
            region = null;
        }
        else
        {
            region = (void*)*(int*)((nint)prgnUpdate + 4);
        }

        return RedrawWindow(*(int*)((nint)p + 32), lpRectUpdate, (HRGN__*)region, flags);
    }

    /// <summary>
    /// Sends LVM_SETTOOLTIPS with the tooltip's handle, or null to detach it, and wraps the handle
    /// it returns, i.e. the previous tooltip, as the result.
    /// </summary>
    internal static unsafe CToolTipCtrl* ListCtrlSetToolTips(CListCtrl* p, CToolTipCtrl* pWndTip)
    {
        HWND__* tipWnd;
        if (pWndTip == null)
        {
            tipWnd = null;
        }
        else
        {
            tipWnd = (HWND__*)*(int*)((nint)pWndTip + 32);
        }

        return (CToolTipCtrl*)WndFromHandle(SendMessageW(*(int*)((nint)p + 32), 4170u, 0u, tipWnd));
    }

    internal static unsafe int AppDataInitialize(CAppData* p)
    {
        return 1;
    }

    /// <summary>
    /// Hands out the address of the list embedded at offset 116 of this object rather than a copy,
    /// so the caller's pointer is only valid while the object lives. The job-log version list
    /// getter below does the same with offset 200.
    /// </summary>
    internal static unsafe int AppDataGetSearchList(CAppData* p, CSearchMIBList** ppSrchList)
    {
        if (ppSrchList == null)
        {
            return 0;
        }

        *(int*)ppSrchList = (int)((nint)p + 116);
        return 1;
    }

    internal static unsafe int AppDataGetJobLogVersionList(CAppData* p, CJobLogVersionInfoList** ppJobLogVerList)
    {
        if (ppJobLogVerList == null)
        {
            return 0;
        }

        *(int*)ppJobLogVerList = (int)((nint)p + 200);
        return 1;
    }

    /// <summary>
    /// Each string getter below copies the field at its fixed offset into the caller's string and
    /// always returns 1.
    /// </summary>
    internal static unsafe int AppDataGetFileName(CAppData* p, ATL.CStringT* strFileName)
    {
        StringAssign(strFileName, (ATL.CStringT*)((nint)p + 8));
        return 1;
    }

    internal static unsafe int AppDataGetProduct(CAppData* p, ATL.CStringT* strProduct)
    {
        StringAssign(strProduct, (ATL.CStringT*)((nint)p + 12));
        return 1;
    }

    internal static unsafe int AppDataGetResource(CAppData* p, ATL.CStringT* strRes)
    {
        StringAssign(strRes, (ATL.CStringT*)((nint)p + 20));
        return 1;
    }

    internal static unsafe int AppDataGetFirstTimeout(CAppData* p, int* nTimeout)
    {
        *nTimeout = *(int*)((nint)p + 224);
        return 1;
    }

    internal static unsafe int AppDataGetSecondTimeout(CAppData* p, int* nTimeout)
    {
        *nTimeout = *(int*)((nint)p + 228);
        return 1;
    }

    /// <summary>
    /// The directory is stored only when dwd accepts its text; a rejected value leaves the old
    /// directory in place. The export directory setter below follows the same rule.
    /// </summary>
    internal static unsafe int AppDataSetInitDir(CAppData* p, ATL.CStringT* strInitDir)
    {
        if (dwd(SimpleStringGetString((ATL.CSimpleStringT*)strInitDir)) == 0)
        {
            return 0;
        }

        StringAssign((ATL.CStringT*)((nint)p + 40), strInitDir);
        return 1;
    }

    internal static unsafe int AppDataSetExportDir(CAppData* p, ATL.CStringT* strExportDir)
    {
        if (dwd(SimpleStringGetString((ATL.CSimpleStringT*)strExportDir)) == 0)
        {
            return 0;
        }

        StringAssign((ATL.CStringT*)((nint)p + 44), strExportDir);
        return 1;
    }

    /// <summary>
    /// The unsigned cast accepts only file types 0 to 4, since a negative value wraps past 4.
    /// </summary>
    internal static unsafe int AppDataSetFileType(CAppData* p, int nFileType)
    {
        if ((uint)nFileType > 4u)
        {
            return 0;
        }

        *(int*)((nint)p + 48) = nFileType;
        return 1;
    }

    /// <summary>
    /// Delete flags are five ints starting at offset 52, indexed by file type, e.g. type 3 reads
    /// offset 64. Out-of-range types return 0 and leave bDel untouched.
    /// </summary>
    internal static unsafe int AppDataGetDeleteFlag(CAppData* p, int nFileType, int* bDel)
    {
        if ((uint)nFileType > 4u)
        {
            return 0;
        }

        *bDel = *(int*)(nFileType * 4 + (nint)p + 52);
        return 1;
    }

    internal static unsafe int AppDataSetDeleteFlag(CAppData* p, int nFileType, int bDel)
    {
        if ((uint)nFileType > 4u)
        {
            return 0;
        }

        *(int*)(nFileType * 4 + (nint)p + 52) = bDel;
        return 1;
    }

    internal static unsafe int AppDataGetSizeCheckState(CAppData* p, int* nState)
    {
        *nState = *(int*)((nint)p + 76);
        return 1;
    }

    internal static unsafe int AppDataGetSize(CAppData* p, int* nSize)
    {
        *nSize = *(int*)((nint)p + 80);
        return 1;
    }

    internal static unsafe int AppDataGetRatio(CAppData* p, int* nRatio)
    {
        *nRatio = *(int*)((nint)p + 84);
        return 1;
    }

    internal static unsafe int AppDataGetAutoExportState(CAppData* p, int* nState)
    {
        *nState = *(int*)((nint)p + 88);
        return 1;
    }

    internal static unsafe int AppDataGetAutoExportDir(CAppData* p, ATL.CStringT* strExportDir)
    {
        StringAssign(strExportDir, (ATL.CStringT*)((nint)p + 92));
        return 1;
    }

    internal static unsafe int AppDataGetJobLogDir(CAppData* p, ATL.CStringT* strJobLogDir)
    {
        StringAssign(strJobLogDir, (ATL.CStringT*)((nint)p + 232));
        return 1;
    }

    internal static unsafe int AppDataGetInterval(CAppData* p, uint* uMillisecond)
    {
        // Each interval setting maps to a fixed millisecond value: 1 is 45 minutes, 2 is 60, 3 is
        // 90, 4 is 120. Any other setting returns 0 and leaves the output unwritten.
        switch (*(int*)((nint)p + 100))
        {
            // Setting 0 defaults to 30 minutes (1800000 ms), but a positive value in seconds from
            // GetIntervalSeconds overrides it, e.g. 600 gives 600000 ms.
            case 0:
            {
                *(int*)uMillisecond = 1800000;
                AfxGetModuleState();
                int seconds = GetIntervalSeconds();
                if (seconds > 0)
                {
                    *(int*)uMillisecond = seconds * 1000;
                }

                break;
            }

            case 1:
            {
                *(int*)uMillisecond = 2700000;
                break;
            }

            case 2:
            {
                *(int*)uMillisecond = 3600000;
                break;
            }

            case 3:
            {
                *(int*)uMillisecond = 5400000;
                break;
            }

            case 4:
            {
                *(int*)uMillisecond = 7200000;
                break;
            }

            default:
            {
                return 0;
            }
        }

        return 1;
    }

    internal static unsafe int AppDataGetAutoExec(CAppData* p, int* bAutoExec)
    {
        *bAutoExec = *(int*)((nint)p + 104);
        return 1;
    }

    internal static unsafe int AppDataGetMinimize(CAppData* p, int* bMinimize)
    {
        *bMinimize = *(int*)((nint)p + 108);
        return 1;
    }

    internal static unsafe int AppDataGetOnlyTasktray(CAppData* p, int* bOnlyTasktray)
    {
        *bOnlyTasktray = *(int*)((nint)p + 112);
        return 1;
    }

    /// <summary>
    /// With bNeutralCulture exactly 1 the stored name is reduced to its neutral parent, e.g.
    /// "fr-FR" becomes "fr". A name that is already neutral is kept. An unknown culture name throws
    /// from the CultureInfo constructor.
    /// </summary>
    internal static unsafe int AppDataGetLocale(CAppData* p, ATL.CStringT* strLocal, int bNeutralCulture)
    {
        StringAssign(strLocal, (ATL.CStringT*)((nint)p + 236));
        if (bNeutralCulture == 1)
        {
            CultureInfo culture;
            void* buffer;
            IntPtr localePtr = new IntPtr((void*)SimpleStringGetBuffer((ATL.CSimpleStringT*)strLocal));
            string localeName = System.Runtime.InteropServices.Marshal.PtrToStringUni(localePtr);
            SimpleStringReleaseBuffer((ATL.CSimpleStringT*)strLocal, -1);
            culture = new CultureInfo(localeName);
            if ((culture.CultureTypes & CultureTypes.SpecificCultures) != 0)
            {
                culture = culture.Parent;
            }

            // The culture name goes through an unmanaged global buffer so it can be assigned as a
            // native wide string; the buffer is freed right after copying.
            buffer = (void*)System.Runtime.InteropServices.Marshal.StringToHGlobalUni(culture.Name);
            StringAssign(strLocal, (char*)GlobalLock(buffer));
            GlobalUnlock(buffer);
            GlobalFree(buffer);
        }

        return 1;
    }

    internal static unsafe int AppDataSaveIfModified(CAppData* p)
    {
        // Saves only when the modified flag at offset 4 is exactly 1. The result is 1 whether or
        // not anything was saved.
        if (*(int*)((nint)p + 4) != 1)
        {
            return 1;
        }

        AppDataSave(p);
        return 1;
    }

    internal static unsafe int AppDataSetLcid(CAppData* p, char* pszLocal)
    {
        *(int*)((nint)p + 240) = 1033;
        if (pszLocal == null)
        {
            return 0;
        }

        CultureInfo culture;
        IntPtr localePtr = new IntPtr((void*)pszLocal);
        culture = new CultureInfo(System.Runtime.InteropServices.Marshal.PtrToStringUni(localePtr));
        *(int*)((nint)p + 240) = culture.LCID;
        return 1;
    }

    internal static unsafe int AppDataGetLcid(CAppData* p, uint* lcid)
    {
        *(int*)lcid = *(int*)((nint)p + 240);
        return 1;
    }

    internal static unsafe int TargetInfoGetLogPath(CTargetInfo* p, ATL.CStringT* strLogPath)
    {
        StringAssign(strLogPath, (ATL.CStringT*)((nint)p + 4));
        return 1;
    }

    /// <summary>
    /// A found index is checked against the element count of the embedded array. A match copies the
    /// 1344-byte element at that index into ti and returns 1; a missing MAC or null input returns
    /// 0.
    /// </summary>
    internal static unsafe int TargetInfoStoreFind(CTargetInfoStore* p, sbyte* pszMacAddr, CTargetInfo* ti)
    {
        if (pszMacAddr == null)
        {
            return 0;
        }

        int index = TargetInfoStoreFindIndex(p, pszMacAddr);
        if (index >= 0)
        {
            if (index < *(int*)((nint)p + 4 + 8))
            {
                TargetInfoAssign(ti, index * 1344 + *(int*)((nint)p + 4 + 4));
                return 1;
            }

            AfxThrowInvalidArgException();
        }

        return 0;
    }

    /// <summary>
    /// The flag at offset 3924 marks a running manager. When it is clear the call returns 1 at
    /// once, so repeated stops are harmless. Otherwise the embedded data manager at offset 48 is
    /// stopped, cer runs and the flag is cleared.
    /// </summary>
    internal static unsafe int TargetManagerStop(CTargetManager* p)
    {
        if (*(int*)((nint)p + 3924) == 0)
        {
            return 1;
        }

        DataManagerStop((CDataManager*)((nint)p + 48));
        cer(p);
        *(int*)((nint)p + 3924) = 0;
        return 1;
    }

    internal static unsafe int TargetManagerSetTargets(CTargetManager* p, CTargetInfoArray* pTargetInfoArray)
    {
        if (pTargetInfoArray == null)
        {
            return 0;
        }

        // The embedded target array at offset 4 is emptied and refilled by copying each 1344-byte
        // element of the input. The count is re-read every pass, so the loop follows the source's
        // current size.
        CTargetManager* targets = (CTargetManager*)((nint)p + 4);
        TargetInfoArraySetSize((TargetInfoArray*)targets, 0, -1);
        int index = 0;
        int count = *(int*)((nint)pTargetInfoArray + 8);
        int offset = 0;
        while (index < count)
        {
            if (index < 0 || index >= count)
            {
                AfxThrowInvalidArgException();
                break;
            }

            TargetInfoArrayAdd((TargetInfoArray*)targets, *(int*)((nint)pTargetInfoArray + 4) + offset);
            index = index + 1;
            offset = offset + 1344;
            count = *(int*)((nint)pTargetInfoArray + 8);
        }

        // After cep, the call succeeds only if target 0 can be selected, so an empty input list
        // can still yield 0.
        cep(p, 0);
        int result;
        if (TargetManagerSelectTarget(p, 0) != 0)
        {
            result = 1;
        }
        else
        {
            result = 0;
        }

        return result;
    }

    internal static unsafe int TargetManagerRemoveAll(CTargetManager* p)
    {
        int index = 0;
        int offset = 0;
        // The loop bound at offset 12 is the count of the array at offset 4. Each element's
        // address is passed to cbm together with the int at offset 3920 before both target arrays
        // are emptied.
        while (index < *(int*)((nint)p + 12))
        {
            if (index < 0 || index >= *(int*)((nint)p + 4 + 8))
            {
                AfxThrowInvalidArgException();
                break;
            }

            cbm(*(int*)((nint)p + 3920), *(int*)((nint)p + 4 + 4) + offset);
            index = index + 1;
            offset = offset + 1344;
        }

        TargetInfoArraySetSize((TargetInfoArray*)((nint)p + 4), 0, -1);
        TargetInfoArraySetSize((TargetInfoArray*)((nint)p + 24), 0, -1);
        // Notifies with uint.MaxValue after clearing. The return value comes solely from chw on
        // the data manager, not from the clearing steps.
        TargetManagerNotifyUpdate(p, uint.MaxValue);
        int result;
        if (chw((CDataManager*)((nint)p + 48)) != 0)
        {
            result = 1;
        }
        else
        {
            result = 0;
        }

        return result;
    }
}
