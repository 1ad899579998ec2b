/*
 * Free helper functions that work directly on the raw memory of MFC-style objects: a data manager,
 * a device, and several dynamic arrays. Each one reads and writes fields at fixed byte offsets
 * from the object pointer. The array helpers share one layout: the element buffer pointer is at
 * offset 4, the element count at 8, and the capacity at 12. The FreeExtra, Serialize, ElementAt
 * and SetAtGrow helpers all rely on this layout. The data manager helpers handle paging, log types
 * and target matching, and report results to the main window. The device helpers move a connection
 * through connect, optional logout, disconnect and uninitialize. Most of them return 1 on success
 * and 0 on failure.
 */
using System;

/// <summary>
/// 非マネージ領域関数群
/// </summary>
static partial class Module1
{
    /// <summary>
    /// Truncates the resource ID to 16 bits, finds the module that holds that resource, and loads
    /// the icon from it. The app pointer p is not read.
    /// </summary>
    internal static unsafe HICON__* WinAppLoadIcon(CWinApp* p, uint nIDResource)
    {
        ushort s = (ushort)nIDResource;
        return LoadIconW(AfxFindResourceHandle(s, 14), s);
    }

    /// <summary>
    /// Appends by writing at index size, where the size is read from offset 8. SetAtGrow then grows
    /// the array by one, and the returned value is the new element's index.
    /// </summary>
    internal static unsafe int StringArrayAdd(CStringArray* p, ATL.CStringT* newElement)
    {
        int s = *(int*)((byte*)p + 8);
        StringArraySetAtGrow(p, s, newElement);
        return s;
    }

    /// <summary>
    /// The three cleanup calls always run, in this order, before the two checks. If either check
    /// does not return 1, the matching error is reported and the method returns 0 before the four
    /// globals are cleared. The globals are zeroed only on full success.
    /// </summary>
    internal static unsafe int DataManagerStop(CDataManager* p)
    {
        cks(p);
        cjx(p, 0);
        cjz(p);
        if (ckd(p) != 1)
        {
            ReportError(246U, 0, 0);
            return 0;
        }
        if (ckb(p) != 1)
        {
            ReportError(222U, 0, 0);
            return 0;
        }
        aeq = 0;
        aep = 0;
        aeo = 0;
        aen = 0;
        return 1;
    }
    internal static unsafe int DataManagerSetPageSize(CDataManager* p, int nRecordCount)
    {
        // The unsigned subtraction accepts 500 through 2000 inclusive. For example, 499 wraps to
        // 0xFFFFFFFF and is rejected, 2000 gives 1500 and is accepted, and any negative value
        // wraps to a large number and is rejected. A rejected size leaves the stored page size
        // unchanged.
        if ((uint)(nRecordCount - 500) <= 1500U)
        {
            *(int*)((byte*)p + 60) = nRecordCount;
            return 1;
        }
        return 0;
    }
    internal static unsafe int DataManagerGetLogTypeCount(CDataManager* p)
    {
        return *(int*)((byte*)p + 28);
    }
    /// <summary>
    /// Returns 0 unless the flag at offset 1896 is 1 and both indexes are in range. Each log type
    /// element is 4240 bytes long. It holds the item-name string array at offset 4136 and the
    /// accelerator string array at offset 4156. bAccel selects which of the two arrays to read.
    /// </summary>
    internal static unsafe int DataManagerGetLogItemName(CDataManager* p, int nTypeIndex, int nItemIndex, ATL.CStringT* strItemName, int bAccel)
    {
        if (*(int*)((byte*)p + 1896) != 1) return 0;
        if (nTypeIndex < 0 || nTypeIndex >= *(int*)((byte*)p + 1920)) return 0;
        LogTypeInfoExArray* logTypes = (LogTypeInfoExArray*)((byte*)p + 1912);
        // The size checked here is at 1912 + 8, the same field read above, so a throw here only
        // follows from a later change to that layout.
        if (nTypeIndex >= *(int*)((byte*)logTypes + 8))
        {
            AfxThrowInvalidArgException();
            return 0;
        }
        byte* logType = (byte*)(*(int*)((byte*)logTypes + 4) + nTypeIndex * 4240);
        CStringArray* items = (CStringArray*)(logType + 4136);
        CStringArray* accelerators = (CStringArray*)(logType + 4156);
        if (bAccel != 0)
        {
            if (nItemIndex >= 0 && nItemIndex < *(int*)((byte*)accelerators + 8))
            {
                // The string arrays store 4-byte elements, so element n is at the buffer address
                // plus n * 4.
                StringAssign(strItemName, (ATL.CStringT*)(*(int*)((byte*)accelerators + 4) + nItemIndex * 4));
                return 1;
            }
        }
        else
        {
            if (nItemIndex >= 0 && nItemIndex < *(int*)((byte*)items + 8))
            {
                StringAssign(strItemName, (ATL.CStringT*)(*(int*)((byte*)items + 4) + nItemIndex * 4));
                return 1;
            }
        }
        return 0;
    }
    internal static unsafe int DataManagerGetYearMonth(CDataManager* p, int* nYear, int* nMonth)
    {
        *nYear = *(int*)((byte*)p + 1904);
        *nMonth = *(int*)((byte*)p + 1908);
        return 1;
    }
    internal static unsafe int cix(CDataManager* p)
    {
        return *(int*)((byte*)p + 1944);
    }
    internal static unsafe int DataManagerGetTotalLogCount(CDataManager* p)
    {
        return *(int*)((byte*)p + 1948);
    }
    internal static unsafe int DataManagerGetPageCount(CDataManager* p)
    {
        // A total of -1 means the total count is not yet known, so the method reports zero pages.
        int num = *(int*)((byte*)p + 1948);
        if (num == -1)
        {
            return 0;
        }
        int num2 = *(int*)((byte*)p + 60);
        int num3;
        // This is a ceiling division, so a partial last page still counts. For example, 1001
        // records at 500 per page gives 3 pages. The page size at offset 60 must be nonzero here;
        // DataManagerSetPageSize only ever stores 500..2000.
        if (num % num2 != 0)
        {
            num3 = num / num2 + 1;
        }
        else
        {
            num3 = num / num2;
        }
        return num3;
    }
    internal static unsafe int DataManagerSetPageNo(CDataManager* p, int nPageNo)
    {
        *(int*)((byte*)p + 1952) = nPageNo;
        return 1;
    }
    internal static unsafe int DataManagerGetPageNo(CDataManager* p)
    {
        return *(int*)((byte*)p + 1952);
    }

    internal static unsafe int DataManagerGetIconCount(CDataManager* p)
    {
        return *(int*)((byte*)p + 20);
    }
    /// <summary>
    /// Both operation codes, the export ratio and the flag at offset 1956 are always stored. The
    /// 64-bit maximum size changes only when nLogMaxOpe is 0: a null pointer stores 0, and any
    /// other pointer stores the value it points to. Otherwise the previous size stays in place.
    /// </summary>
    internal static unsafe int DataManagerSetLogOperation(CDataManager* p, int nLogMaxOpe, int nLogVerCngOpe, long* pnMaxSize, int nExportRatio)
    {
        *(int*)((byte*)p + 1960) = nLogMaxOpe;
        *(int*)((byte*)p + 1964) = nLogVerCngOpe;
        if (nLogMaxOpe == 0)
        {
            if (pnMaxSize != null)
            {
                *(long*)((byte*)p + 1968) = *pnMaxSize;
            }
            else
            {
                *(long*)((byte*)p + 1968) = 0L;
            }
        }
        *(int*)((byte*)p + 1980) = nExportRatio;
        *(int*)((byte*)p + 1956) = 1;
        return 1;
    }
    internal static unsafe int cjv(CDataManager* p, int nMajorVersion, int nMinorVersion)
    {
        return chh((CKMDataInfoList*)((byte*)p + 32), nMajorVersion, nMinorVersion);
    }
    /// <summary>
    /// The target info layout matches the manager's layout shifted by 64 bytes. For example, the
    /// manager's field at 1100 is compared with info+1036. The log level must be 0 to 4 and equal
    /// the first int of the info. Only levels 0 and 1 compare fields, and levels 2 to 4 return 0.
    /// </summary>
    internal static unsafe int DataManagerIsSameTarget(CDataManager* p, tagUTIL_LOGTARGETINFO* lti)
    {
        byte* mgr = (byte*)p;
        byte* info = (byte*)lti;
        int m_nLogLevel = *(int*)(mgr + 64);
        if (m_nLogLevel < 0 || m_nLogLevel >= 5)
        {
            return 0;
        }
        if (m_nLogLevel != *(int*)info)
        {
            return 0;
        }
        // Every check below runs even after a mismatch. The result starts at 1 and drops to 0 on
        // any difference.
        int result = 1;
        switch (m_nLogLevel)
        {
        // Level 0 compares two narrow strings, one wide string and two ints.
        case 0:
            if (!IsSameText((sbyte*)(mgr + 1108), (sbyte*)(info + 1044)))
            {
                result = 0;
            }
            if (!IsSameText((short*)(mgr + 68), (short*)(info + 4)))
            {
                result = 0;
            }
            if (*(int*)(mgr + 1100) != *(int*)(info + 1036))
            {
                result = 0;
            }
            if (*(int*)(mgr + 1104) != *(int*)(info + 1040))
            {
                result = 0;
            }
            if (!IsSameText((sbyte*)(mgr + 1364), (sbyte*)(info + 1300)))
            {
                result = 0;
            }
            return result;

        // Level 1 compares three wide strings and the same two ints.
        case 1:
            if (!IsSameText((short*)(mgr + 68), (short*)(info + 4)))
            {
                result = 0;
            }
            if (!IsSameText((short*)(mgr + 588), (short*)(info + 524)))
            {
                result = 0;
            }
            if (*(int*)(mgr + 1100) != *(int*)(info + 1036))
            {
                result = 0;
            }
            if (*(int*)(mgr + 1104) != *(int*)(info + 1040))
            {
                result = 0;
            }
            if (!IsSameText((short*)(mgr + 1382), (short*)(info + 1318)))
            {
                result = 0;
            }
            return result;

        default:
            return 0;
        }
    }

    /// <summary>
    /// Walks both strings together until the characters differ or a shared terminator is reached.
    /// So "ab" and "abc" differ, because the 0 is compared with 'c'.
    /// </summary>
    private static unsafe bool IsSameText(short* a, short* b)
    {
        while (*a == *b)
        {
            if (*a == 0)
            {
                return true;
            }
            a++;
            b++;
        }
        return false;
    }

    private static unsafe bool IsSameText(sbyte* a, sbyte* b)
    {
        while (*a == *b)
        {
            if (*a == 0)
            {
                return true;
            }
            a++;
            b++;
        }
        return false;
    }

    /// <summary>
    /// Checks only the log level range and the two ints at 1100 and 1104. Unlike
    /// DataManagerIsSameTarget, it does not require the info's level to match or compare any
    /// strings.
    /// </summary>
    internal static unsafe int ckh(CDataManager* p, tagUTIL_LOGTARGETINFO* lti)
    {
        int result = 1;
        int m_nLogLevel = *(int*)((byte*)p + 64);
        if (m_nLogLevel < 0 || m_nLogLevel >= 5)
        {
            return 0;
        }
        if (*(int*)((byte*)p + 1100) != *(int*)((byte*)lti + 1036))
        {
            result = 0;
        }
        if (*(int*)((byte*)p + 1104) != *(int*)((byte*)lti + 1040))
        {
            result = 0;
        }
        return result;
    }

    /// <summary>
    /// The divisor depends on the count: under 100 it is 10, under 300 it is 15, under 700 it is
    /// 20, and 25 otherwise. The result is clamped to 1..1000. For example, 50 gives 5, 5 gives 0
    /// and is raised to 1, 1000 gives 40, and 30000 gives 1200 and is capped at 1000. A negative
    /// count also becomes 1.
    /// </summary>
    internal static unsafe int DataManagerGetRecvLogStep(CDataManager* p, int nRecvLogCount)
    {
        int num;
        if (nRecvLogCount < 100)
        {
            num = nRecvLogCount / 10;
        }
        else
        {
            if (nRecvLogCount < 300)
            {
                num = nRecvLogCount / 15;
            }
            else
            {
                if (nRecvLogCount < 500)
                {
                    num = nRecvLogCount / 20;
                }
                else
                {
                    if (nRecvLogCount < 700)
                    {
                        num = nRecvLogCount / 20;
                    }
                    else
                    {
                        num = nRecvLogCount / 25;
                    }
                }
            }
        }
        int result;
        if (1 > num)
        {
            result = 1;
        }
        else
        {
            result = num;
            if (num >= 1000)
            {
                result = 1000;
            }
        }
        return result;
    }

    /// <summary>
    /// Returns 0 only when there is no main window. If the window handle at CWnd offset 32 is not a
    /// live window, nothing is sent but the method still returns 1.
    /// </summary>
    internal static unsafe int DataManagerNotifyUpdate(CDataManager* p, uint dwUpdateType)
    {
        CWnd* mainWnd = AfxGetMainWnd();
        if (mainWnd == null)
        {
            return 0;
        }

        if (IsWindow(*(int*)((byte*)mainWnd + 32)) == 1)
        {
            // Each of the top five bits sends its own message, in order from the highest bit down.
            // Several set bits produce several synchronous sends, and the lower 27 bits are
            // ignored.
            if ((dwUpdateType & 0x80000000u) != 0)
            {
                SendMessageW(*(int*)((byte*)AfxGetMainWnd() + 32), 2003u, 0u, 1007);
            }
            if ((dwUpdateType & 0x40000000u) != 0)
            {
                SendMessageW(*(int*)((byte*)AfxGetMainWnd() + 32), 2003u, 0u, 1008);
            }
            if ((dwUpdateType & 0x20000000u) != 0)
            {
                SendMessageW(*(int*)((byte*)AfxGetMainWnd() + 32), 2003u, 0u, 1009);
            }
            if ((dwUpdateType & 0x10000000u) != 0)
            {
                SendMessageW(*(int*)((byte*)AfxGetMainWnd() + 32), 2003u, 0u, 1013);
            }
            if ((dwUpdateType & 0x8000000u) != 0)
            {
                SendMessageW(*(int*)((byte*)AfxGetMainWnd() + 32), 2003u, 0u, 1014);
            }
        }
        return 1;
    }
    /// <summary>
    /// The method ignores both sizes and always reports 1.
    /// </summary>
    internal static int ckx(uint dwCurrentSize, uint dwTotalSize)
    {
        return 1;
    }

    /// <summary>
    /// Shrinks capacity to match the size. For example, size 3 with capacity 10 allocates 3 * 528
    /// bytes, copies the elements, frees the old buffer and sets capacity to 3. Size 0 frees the
    /// buffer and stores a null pointer. Nothing happens when size already equals capacity.
    /// </summary>
    internal static unsafe void KMDataInfoArrayFreeExtra(KMDataInfoArray* p)
    {
        int nSize = *(int*)((byte*)p + 8);
        if (nSize != *(int*)((byte*)p + 12))
        {
            tagUTIL_KMDATAINFO* ptr = null;
            if (nSize != 0)
            {
                ptr = (tagUTIL_KMDATAINFO*)NewArray((uint)(nSize * 528));
                uint numberOfElements = (uint)(*(int*)((byte*)p + 8) * 528);
                uint count = numberOfElements;
                void* source = (void*)(*(int*)((byte*)p + 4));
                var res = memcpy_s((void*)ptr, numberOfElements, source, count);
                // A memcpy_s result of 0 or 80 is accepted. A result of 12 raises a memory
                // exception, and any other result raises an invalid-argument exception.
                if (res != 0 && res != 80)
                {
                    if (res == 12)
                    {
                        AfxThrowMemoryException();
                    }
                    AfxThrowInvalidArgException();
                }
            }
            DeleteArray((void*)(*(int*)((byte*)p + 4)));
            *(int*)((byte*)p + 4) = (int)ptr;
            *(int*)((byte*)p + 12) = *(int*)((byte*)p + 8);
        }
    }
    internal static unsafe void KMDataInfoArraySerialize(KMDataInfoArray* p, CArchive* A_0)
    {
        // Bit 1 of the archive's mode field at offset 24 selects loading. When it is clear, the
        // array is stored.
        if ((*(int*)((byte*)A_0 + 24) & 1) == 0)
        {
            // The element count is written or read before the elements themselves. On load, the
            // array is resized to that count before SerializeKMDataInfoElements fills it.
            ArchiveWriteCount(A_0, (uint)(*(int*)((byte*)p + 8)));
        }
        else
        {
            uint nNewSize = ArchiveReadCount(A_0);
            KMDataInfoArraySetSize(p, (int)nNewSize, -1);
        }
        SerializeKMDataInfoElements(A_0, (tagUTIL_KMDATAINFO*)(*(int*)((byte*)p + 4)), *(int*)((byte*)p + 8));
    }
    /// <summary>
    /// Works the same way as KMDataInfoArrayFreeExtra, with 4-byte int elements. The byte count is
    /// nSize &lt;&lt; 2, so 5 elements take 20 bytes.
    /// </summary>
    internal static unsafe void IntArrayFreeExtra(IntArray* p)
    {
        int nSize = *(int*)((byte*)p + 8);
        if (nSize != *(int*)((byte*)p + 12))
        {
            int* ptr = null;
            if (nSize != 0)
            {
                ptr = (int*)NewArray((uint)(nSize << 2));
                uint numberOfElements = (uint)(*(int*)((byte*)p + 8) * 4);
                uint count = numberOfElements;
                void* source = (void*)(*(int*)((byte*)p + 4));
                var res = memcpy_s((void*)ptr, numberOfElements, source, count);
                if (res != 0 && res != 80)
                {
                    if (res == 12)
                    {
                        AfxThrowMemoryException();
                    }
                    AfxThrowInvalidArgException();
                }
            }
            DeleteArray((void*)(*(int*)((byte*)p + 4)));
            *(int*)((byte*)p + 4) = (int)ptr;
            *(int*)((byte*)p + 12) = *(int*)((byte*)p + 8);
        }
    }
    /// <summary>
    /// Copying an array onto itself does nothing. Otherwise the destination is resized to the
    /// source's count, and then the ints are copied one by one. If the count is nonzero and either
    /// buffer is null, an invalid-argument exception is raised.
    /// </summary>
    internal static unsafe void IntArrayCopy(IntArray* p, IntArray* src)
    {
        if ((nint)p != (nint)src)
        {
            IntArraySetSize(p, *(int*)((byte*)src + 8), -1);
            int num = *(int*)((byte*)src + 8);
            int* source = (int*)(*(int*)((byte*)src + 4));
            int* dest = (int*)(*(int*)((byte*)p + 4));
            if (num != 0)
            {
                if (dest == null || source == null)
                {
                    AfxThrowInvalidArgException();
                }
                do
                {
                    num--;
                    *dest = *source;
                    dest++;
                    source++;
                }
                while (num != 0);
            }
        }
    }
    /// <summary>
    /// Works the same way as KMDataInfoArrayFreeExtra, with 4240-byte elements.
    /// </summary>
    internal static unsafe void LogTypeInfoExArrayFreeExtra(LogTypeInfoExArray* p)
    {
        int nSize = *(int*)((byte*)p + 8);
        if (nSize != *(int*)((byte*)p + 12))
        {
            CLogTypeInfoEx* ptr = null;
            if (nSize != 0)
            {
                ptr = (CLogTypeInfoEx*)NewArray((uint)(nSize * 4240));
                uint numberOfElements = (uint)(*(int*)((byte*)p + 8) * 4240);
                uint count = numberOfElements;
                void* source = (void*)(*(int*)((byte*)p + 4));
                var res = memcpy_s((void*)ptr, numberOfElements, source, count);
                if (res != 0 && res != 80)
                {
                    if (res == 12)
                    {
                        AfxThrowMemoryException();
                    }
                    AfxThrowInvalidArgException();
                }
            }
            DeleteArray((void*)(*(int*)((byte*)p + 4)));
            *(int*)((byte*)p + 4) = (int)ptr;
            *(int*)((byte*)p + 12) = *(int*)((byte*)p + 8);
        }
    }
    /// <summary>
    /// The count and the elements are handled in the same order as in KMDataInfoArraySerialize: the
    /// count is written first, or read first and used to resize the array.
    /// </summary>
    internal static unsafe void LogTypeInfoExArraySerialize(LogTypeInfoExArray* p, CArchive* A_0)
    {
        if ((*(int*)((byte*)A_0 + 24) & 1) == 0)
        {
            ArchiveWriteCount(A_0, (uint)(*(int*)((byte*)p + 8)));
        }
        else
        {
            uint nNewSize = ArchiveReadCount(A_0);
            LogTypeInfoExArraySetSize(p, (int)nNewSize, -1);
        }
        SerializeLogTypeInfoExElements(A_0, (CLogTypeInfoEx*)(*(int*)((byte*)p + 4)), *(int*)((byte*)p + 8));
    }
    /// <summary>
    /// Data is written or read in chunks so that each byte count stays below 2^31: 4067203 * 528 =
    /// 2147483184. A null buffer with a nonzero count raises an invalid-argument exception.
    /// </summary>
    internal static unsafe void SerializeKMDataInfoElements(CArchive* ar, tagUTIL_KMDATAINFO* pElements, int nCount)
    {
        if (nCount != 0 && pElements == null)
        {
            AfxThrowInvalidArgException();
        }
        if ((*(int*)((byte*)ar + 24) & 1) == 0)
        {
            uint num = (uint)nCount;
            tagUTIL_KMDATAINFO* ptr = pElements;
            if (nCount != 0)
            {
                do
                {
                    uint num2 = ((num < 4067203u) ? num : 4067203u);
                    uint num3 = num2 * 528u;
                    ArchiveWrite(ar, (void*)ptr, num3);
                    num -= num2;
                    ptr = (tagUTIL_KMDATAINFO*)((byte*)ptr + num3);
                }
                while (num > 0);
            }
        }
        else
        {
            uint num4 = (uint)nCount;
            tagUTIL_KMDATAINFO* ptr2 = pElements;
            if (nCount != 0)
            {
                do
                {
                    uint num5 = ((num4 < 4067203u) ? num4 : 4067203u);
                    uint num6 = num5 * 528u;
                    // A short read means the archive ended early, so an archive exception is
                    // raised instead of leaving the elements partly filled.
                    if (ArchiveRead(ar, (void*)ptr2, num6) != num6)
                    {
                        AfxThrowArchiveException(3, 0);
                        return;
                    }
                    num4 -= num5;
                    ptr2 = (tagUTIL_KMDATAINFO*)((byte*)ptr2 + num6);
                }
                while (num4 > 0);
            }
        }
    }
    /// <summary>
    /// The index must be in 0..size-1, or an invalid-argument exception is raised. Element n starts
    /// at the buffer address plus n * 4240.
    /// </summary>
    internal static unsafe CLogTypeInfoEx* LogTypeInfoExArrayElementAt(LogTypeInfoExArray* p, int nIndex)
    {
        if (nIndex >= 0 && nIndex < *(int*)((byte*)p + 8))
        {
            return (CLogTypeInfoEx*)(nIndex * 4240 + *(int*)((byte*)p + 4));
        }
        AfxThrowInvalidArgException();
        return null;
    }
    /// <summary>
    /// A negative index throws. An index at or past the size grows the array to nIndex + 1
    /// elements, and then the element is assigned. For example, index 5 in a 3-element array makes
    /// the size 6.
    /// </summary>
    internal static unsafe void LogTypeInfoExArraySetAtGrow(LogTypeInfoExArray* p, int nIndex, CLogTypeInfoEx* newElement)
    {
        if (nIndex < 0)
        {
            AfxThrowInvalidArgException();
        }
        if (nIndex >= *(int*)((byte*)p + 8))
        {
            LogTypeInfoExArraySetSize(p, nIndex + 1, -1);
        }
        LogTypeInfoExAssign((CLogTypeInfoEx*)(nIndex * 4240 + *(int*)((byte*)p + 4)), newElement);
    }
    internal static unsafe void SerializeLogTypeInfoExElements(CArchive* ar, CLogTypeInfoEx* pElements, int nCount)
    {
        if (nCount != 0 && pElements == null)
        {
            AfxThrowInvalidArgException();
        }
        if ((*(int*)((byte*)ar + 24) & 1) == 0)
        {
            uint num = (uint)nCount;
            CLogTypeInfoEx* ptr = pElements;
            if (nCount != 0)
            {
                do
                {
                    // This is the same chunking as SerializeKMDataInfoElements, sized for 4240-byte elements: 506481 *
                    // 4240 stays within uint.
                    uint num2 = ((num < 506481u) ? num : 506481u);
                    uint num3 = num2 * 4240u;
                    ArchiveWrite(ar, (void*)ptr, num3);
                    num -= num2;
                    ptr = (CLogTypeInfoEx*)((byte*)ptr + num3);
                }
                while (num > 0);
            }
        }
        else
        {
            uint num4 = (uint)nCount;
            CLogTypeInfoEx* ptr2 = pElements;
            if (nCount != 0)
            {
                do
                {
                    uint num5 = ((num4 < 506481u) ? num4 : 506481u);
                    uint num6 = num5 * 4240u;
                    // A read that returns fewer bytes than requested raises an archive exception,
                    // as in SerializeKMDataInfoElements.
                    if (ArchiveRead(ar, (void*)ptr2, num6) != num6)
                    {
                        AfxThrowArchiveException(3, 0);
                        return;
                    }
                    num4 -= num5;
                    ptr2 = (CLogTypeInfoEx*)((byte*)ptr2 + num6);
                }
                while (num4 > 0);
            }
        }
    }
    /// <summary>
    /// Elements are single bytes, so element n is at the buffer address plus n. An out-of-range
    /// index raises an invalid-argument exception.
    /// </summary>
    internal static unsafe byte* ByteArrayElementAt(CByteArray* p, int nIndex)
    {
        if (nIndex >= 0 && nIndex < *(int*)((byte*)p + 8))
        {
            return (byte*)(*(int*)((byte*)p + 4)) + nIndex;
        }
        AfxThrowInvalidArgException();
        return null;
    }
    /// <summary>
    /// This one HRESULT becomes an MFC memory exception. Every other value becomes an OLE exception
    /// that carries the original code.
    /// </summary>
    internal static void AtlThrow(int hr)
    {
        if (hr == -2147024882)
        {
            AfxThrowMemoryException();
        }
        AfxThrowOleException(hr);
    }

    /// <summary>
    /// If the communication layer fails to uninitialize, error 9001 is reported and all device
    /// state is kept. On success, the handle, the flags and the server type (set back to -1) are
    /// reset. The notify window and two device globals are cleared.
    /// </summary>
    internal static unsafe int DeviceUninitialize(CDevice* p)
    {
        if (KMCom_Uninitialize() != 1)
        {
            ReportError(9001U, 0, 0);
            return 0;
        }
        *(int*)((byte*)p + 16) = 0;
        *(int*)((byte*)p + 8) = 0;
        *(int*)((byte*)p + 12) = -1;
        *(int*)((byte*)p + 4) = 0;
        *(int*)((byte*)p + 20) = 0;
        agm = 0;
        g_hWndDeviceNotify = null;
        agk = 0;
        return 1;
    }
    /// <summary>
    /// The notify window is stored in a global before the connect call is made. It stays in place
    /// after that call returns, until DeviceUninitialize clears it.
    /// </summary>
    internal static unsafe int DeviceConnect(CDevice* p, sbyte* pszDevAddr, sbyte* pszMacAddr, int nPortNo, int nLoginMode, sbyte* pszPassword, int* bCanceled, HWND__* hWndNotify)
    {
        g_hWndDeviceNotify = hWndNotify;
        return DeviceConnect(p, pszDevAddr, pszMacAddr, nPortNo, nLoginMode, pszPassword, bCanceled);
    }
    /// <summary>
    /// Returns 0 if the flag at offset 16 is not 1 or the handle is invalid. If no connection is
    /// active, which means the flag at 20 is not 1, it returns 1 without doing anything. The flag
    /// at 16 is left unchanged on every path.
    /// </summary>
    internal static unsafe int DeviceDisconnect(CDevice* p, int bLogout, int* pbSucceeded)
    {
        if (*(int*)((byte*)p + 16) != 1)
        {
            return 0;
        }
        if (*(int*)((byte*)p + 20) != 1)
        {
            return 1;
        }
        if (KMCom_IsEnabledHandle(*(int*)((byte*)p + 4)) != 1)
        {
            return 0;
        }

        // A logout is attempted only when bLogout is exactly 1. Server type 0 skips the logout,
        // and an unknown type returns 0 without disconnecting.
        if (bLogout == 1)
        {
            if (pbSucceeded != null)
            {
                *pbSucceeded = 1;
            }
            int nServerType = *(int*)((byte*)p + 12);
            if (nServerType != 0)
            {
                int num;
                switch (nServerType)
                {
                case 1:
                    num = KMCom_AdminLogin(*(int*)((byte*)p + 4), 0);
                    break;
                case 2:
                    num = KMCom_LogAdminLogin(*(int*)((byte*)p + 4), 0);
                    break;
                default:
                    return 0;
                }

                // A failed logout is reported and clears *pbSucceeded, but the disconnect below
                // still runs. Error codes 28404 to 28409 each map to their own report, and any
                // other code maps to 9017.
                if (num != 1)
                {
                    uint lastError = KMCom_GetLastError();
                    switch ((int)lastError - 28404)
                    {
                    case 0:
                        ReportError(9011U, lastError, 0, 0);
                        break;
                    case 1:
                        ReportError(9005U, lastError, 0, 0);
                        break;
                    case 2:
                        ReportError(9013U, lastError, 0, 0);
                        break;
                    case 3:
                        ReportError(9014U, lastError, 0, 0);
                        break;
                    case 4:
                        ReportError(9015U, lastError, 0, 0);
                        break;
                    case 5:
                        djv(9016U, 9111U, lastError, 0, 0);
                        break;
                    default:
                        ReportError(9017U, lastError, 0, 0);
                        break;
                    }
                    if (pbSucceeded != null)
                    {
                        *pbSucceeded = 0;
                    }
                }
            }
        }
        // If the disconnect fails, error 9018 is reported and the handle and flags are kept, so
        // the connection still looks active.
        if (KMCom_Disconnect(*(int*)((byte*)p + 4)) != 1)
        {
            uint lastError2 = KMCom_GetLastError();
            ReportError(9018U, lastError2, 0, 0);
            return 0;
        }
        *(int*)((byte*)p + 12) = -1;
        *(int*)((byte*)p + 4) = 0;
        *(int*)((byte*)p + 20) = 0;
        return 1;
    }
}
