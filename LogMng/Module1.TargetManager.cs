partial class Module1
{
    /// <summary>
    /// Byte offsets into a CTargetManager, read and written through Field. A nonzero value at
    /// TargetsReadyOffset gates most target queries below. The next four offsets hold the selected
    /// target index, the log maximum, the current log id, and the state that
    /// TargetManagerSetLogSettings clears.
    /// </summary>
    private const int TargetsReadyOffset = 3924;
    private const int CurrentTargetOffset = 3928;
    private const int LogMaxOffset = 3932;
    private const int CurrentLogIdOffset = 3944;
    private const int ConstructionStateOffset = 3948;
    /// <summary>
    /// DataManagerOffset is never dereferenced. DataManager adds it to the manager address to reach
    /// the data manager stored inside the manager.
    /// </summary>
    private const int DataManagerOffset = 48;
    /// <summary>
    /// The target records live in two arrays. Each pair of offsets gives the int holding that
    /// array's data address and its element count. TargetManagerGetTargetInfo treats the two arrays
    /// as one list: the first array, then the second.
    /// </summary>
    private const int FirstTargetsDataOffset = 8;
    private const int FirstTargetsCountOffset = 12;
    private const int SecondTargetsDataOffset = 28;
    private const int SecondTargetsCountOffset = 32;
    /// <summary>
    /// Offsets shared by every array helper in this class: the data address sits at 4 and the
    /// element count at 8 inside the array object.
    /// </summary>
    private const int ArrayDataOffset = 4;
    private const int ArraySizeOffset = 8;
    /// <summary>
    /// Bit 0 of the int at this archive offset picks the direction in every Serialize routine here.
    /// When it is clear, the routine writes; when it is set, it reads.
    /// </summary>
    private const int ArchiveModeOffset = 24;
    /// <summary>
    /// Offset of the window handle inside the object returned by AfxGetMainWnd. Each notification
    /// first checks that handle with IsWindow and sends only when the result is 1.
    /// </summary>
    private const int MainWndHandleOffset = 0x20;
    /// <summary>
    /// Byte stride of one CTargetInfo record. It is used for address arithmetic and matches the
    /// byte multiplier in SerializeTargetInfoElements.
    /// </summary>
    private const int TargetInfoSize = 1344;

    /// <summary>
    /// Reinterprets the 4 bytes at p plus offset as an int. Callers also read stored addresses
    /// through it and cast them back to pointers, so this layout holds addresses as 32-bit values.
    /// </summary>
    unsafe private static int* Field(void* p, int offset)
    {
        return (int*)((byte*)p + offset);
    }

    /// <summary>
    /// Returns an address inside the manager rather than reading one, so the data manager is stored
    /// inline at offset 48 and lives exactly as long as the manager.
    /// </summary>
    unsafe private static CDataManager* DataManager(CTargetManager* p)
    {
        return (CDataManager*)((byte*)p + DataManagerOffset);
    }

    /// <summary>
    /// Returns 0 and leaves *nCount untouched while the ready flag is 0. Otherwise the count is the
    /// sum of both arrays: 3 first and 2 second targets give 5.
    /// </summary>
    unsafe internal static int TargetManagerGetTargetCount(CTargetManager* p, int* nCount)
    {
        if (*Field(p, TargetsReadyOffset) == 0) {
            return 0;
        }

        int firstCount = *Field(p, FirstTargetsCountOffset);
        *nCount = firstCount;
        *nCount = *Field(p, SecondTargetsCountOffset) + firstCount;
        return 1;
    }

    /// <summary>
    /// The count is always 2 whenever the targets are ready. This matches TargetManagerGetTypeIcon, which returns icons
    /// only for types 0 and 1.
    /// </summary>
    unsafe internal static int TargetManagerGetTypeIconCount(CTargetManager* p, int* nCount)
    {
        if (*Field(p, TargetsReadyOffset) == 0) {
            return 0;
        }

        *nCount = 2;
        return 1;
    }

    /// <summary>
    /// Needs the ready flag. Only types 0 and 1 produce an icon, each loaded from the resource
    /// handle that AfxFindResourceHandle returns for its id.
    /// </summary>
    unsafe internal static HICON__* TargetManagerGetTypeIcon(CTargetManager* p, int nType)
    {
        if (*Field(p, TargetsReadyOffset) == 0) {
            return null;
        }
        // The unsigned cast sends negative types to null as well, since -1 becomes 4294967295.
        // Types 2 to 4 pass this check but match no case, so they also return null.
        if ((uint)nType > 4u) {
            return null;
        }
        switch (nType) {
            case 0:
                // The module state result is discarded; only the following load produces the
                // returned icon.
                AfxGetModuleState();
                return LoadIconW(AfxFindResourceHandle(144, 14), 144);
            case 1:
                AfxGetModuleState();
                return LoadIconW(AfxFindResourceHandle(145, 14), 145);
        }
        return null;
    }

    /// <summary>
    /// Reads the stored maximum without the ready check the other getters use, and reports success
    /// every time.
    /// </summary>
    unsafe internal static int TargetManagerGetLogMax(CTargetManager* p, int* nMax)
    {
        *nMax = *Field(p, LogMaxOffset);
        return 1;
    }

    unsafe internal static int TargetManagerSetLogSettings(CTargetManager* p, int nLogMaxOpe, int nLogVerCngOpe, long* pnMaxSize, int nExportRatio)
    {
        *Field(p, ConstructionStateOffset) = 0;
        return DataManagerSetLogOperation(DataManager(p), nLogMaxOpe, nLogVerCngOpe, pnMaxSize, nExportRatio);
    }

    unsafe internal static int TargetManagerReceiveLog(CTargetManager* p, CTargetInfo* ti, CDevice* pDev, int* bCanceled, ATL.CStringT* strStatus, ATL.CStringT* strInfo, int* nIconIndex, char* pszExportDir, char* pszJobLogSaveDir, tagUTIL_MFPINFO* mfpInfo, HWND__* hWndNotify)
    {
        // The shared globals are set first, so the overload without a window runs with this notify
        // window and with g_iLogFlush and g_iter both at zero.
        g_hWndNotify = hWndNotify;
        g_iLogFlush = 0;
        g_iter = 0;
        return TargetManagerReceiveLog(p, ti, pDev, bCanceled, strStatus, strInfo, nIconIndex, pszExportDir, pszJobLogSaveDir, mfpInfo);
    }

    unsafe internal static int ccp(CTargetManager* p, HWND__* hWndNotify)
    {
        // Same wrapper pattern as the ReceiveLog overload above, except that g_iLogFlush keeps
        // whatever value it already had.
        g_hWndNotify = hWndNotify;
        g_iter = 0;
        return ccp(p);
    }

    /// <summary>
    /// Returns -1 when the ready flag is 0 or both arrays are empty. Otherwise it returns the
    /// stored index as is, without checking it against the counts. Most queries below treat a
    /// negative result as "no target selected" and fail early.
    /// </summary>
    unsafe internal static int TargetManagerGetCurrentTarget(CTargetManager* p)
    {
        int result;

        if (*Field(p, TargetsReadyOffset) == 0) {
            result = -1;
        }
        else {
            if (*Field(p, SecondTargetsCountOffset) + *Field(p, FirstTargetsCountOffset) <= 0) {
                result = -1;
            }
            else {
                result = *Field(p, CurrentTargetOffset);
            }
        }

        return result;
    }

    unsafe internal static int TargetManagerSetCurrentTarget(CTargetManager* p, int nIndex)
    {
        if (*Field(p, TargetsReadyOffset) == 0) {
            return 0;
        }
        // Valid indexes run from 0 to the combined count minus one; with 3 and 2 targets, that is
        // 0 to 4.
        if (nIndex < 0 || nIndex >= *Field(p, SecondTargetsCountOffset) + *Field(p, FirstTargetsCountOffset)) {
            return 0;
        }

        *Field(p, CurrentLogIdOffset) = 0;
        // The log id is reset and then refilled from log index 0. This runs before
        // TargetManagerSelectTarget, so the target check and the id both come from the state in
        // place before the switch. With no prior target, or no valid log 0, the id stays 0.
        if (TargetManagerGetCurrentTarget(p) >= 0 && TargetManagerIsValidLogIndex(p, 0) != 0) {
            *Field(p, CurrentLogIdOffset) = (int)DataManagerGetLogId(DataManager(p), 0);
        }

        int selected;
        // Success depends only on TargetManagerSelectTarget. The log id written above stays even
        // when selection fails.
        if (TargetManagerSelectTarget(p, nIndex) == 0) {
            selected = 0;
        }
        else {
            selected = 1;
        }
        return selected;
    }


    /// <summary>
    /// Passes the stored index straight through, skipping the ready flag and -1 checks of
    /// TargetManagerGetCurrentTarget.
    /// </summary>
    unsafe internal static int cce(CTargetManager* p, LogTypeInfoArray* aLogTypeInfo)
    {
        return cce(p, *Field(p, CurrentTargetOffset), aLogTypeInfo);
    }


    /// <summary>
    /// Only negative ids are rejected, and nothing changes when they are; zero is accepted.
    /// </summary>
    unsafe internal static int TargetManagerSetCurrentLogId(CTargetManager* p, int nLogID)
    {
        int result;
        if (nLogID < 0) {
            result = 0;
        }
        else {
            *Field(p, CurrentLogIdOffset) = nLogID;
            // The id is stored before cjd is called with it and 0. The main window is told only
            // after both steps.
            cjd(DataManager(p), nLogID, 0);
            /* Check if HWND is valid */
            if (IsWindow(*Field(AfxGetMainWnd(), MainWndHandleOffset)) == 1) {
                // SendMessageW is synchronous, so the main window handles code 1010 before this
                // method returns 1.
                SendMessageW(*Field(AfxGetMainWnd(), MainWndHandleOffset), 2003u, 0u, 1010);
            }
            result = 1;
        }
        return result;
    }

    unsafe internal static int TargetManagerGetCurrentLogId(CTargetManager* p)
    {
        int logId = *Field(p, CurrentLogIdOffset);
        return logId;
    }

    unsafe internal static int TargetManagerGetCurrentLogIdLowWord(CTargetManager* p)
    {
        // Keeps only the low 16 bits: id 70000 (0x11170) gives 4464 (0x1170).
        return *Field(p, CurrentLogIdOffset) & 65535;
    }

    unsafe internal static int TargetManagerGetCurrentTargetInfo(CTargetManager* p, CTargetInfo* objTargetInfo)
    {
        int result;
        // Needs a selected target. After that, the 0 or 1 result only reflects whether
        // TargetManagerGetTargetInfo copied a record.
        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = 0;
        }
        else {
            int found = TargetManagerGetTargetInfo(p, *Field(p, CurrentTargetOffset), objTargetInfo);
            int success;
            if (found == 0) {
                success = 0;
            }
            else {
                success = 1;
            }
            result = success;
        }
        return result;
    }


    /// <summary>
    /// Writes objTargetInfo into the selected target's record and then notifies the main window
    /// with code 1009.
    /// </summary>
    unsafe internal static int TargetManagerSetCurrentTargetInfo(CTargetManager* p, CTargetInfo* objTargetInfo)
    {
        int result;
        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = 0;
        }
        else {
            // TargetManagerSetTargetInfo also returns 1 for an index outside the combined range.
            // The 1009 notification can therefore follow even when no record was written.
            int stored = TargetManagerSetTargetInfo(p, *Field(p, CurrentTargetOffset), objTargetInfo);
            if (stored == 0) {
                result = 0;
            }
            else {
                if (IsWindow(*Field(AfxGetMainWnd(), MainWndHandleOffset)) == 1) {
                    SendMessageW(*Field(AfxGetMainWnd(), MainWndHandleOffset), 2003u, 0u, 1009);
                }
                result = 1;
            }
        }
        return result;
    }

    /// <summary>
    /// *nCount is written only while a target is selected; on failure it keeps its old value.
    /// </summary>
    unsafe internal static int TargetManagerGetLogTypeCount(CTargetManager* p, int* nCount)
    {
        int result;
        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = 0;
        }
        else {
            int count = DataManagerGetLogTypeCount(DataManager(p));
            *nCount = count;
            result = 1;
        }
        return result;
    }

    unsafe internal static int TargetManagerGetLogTypeName(CTargetManager* p, int nLogType, ATL.CStringT* strName)
    {
        int typeCount;
        int result;
        // With no target the type count is taken as 0. Every nLogType then fails the range check
        // below without the data manager being asked.
        if (TargetManagerGetCurrentTarget(p) >= 0) {
            typeCount = DataManagerGetLogTypeCount(DataManager(p));
        }
        else {
            typeCount = 0;
        }
        if (nLogType < 0 || nLogType >= typeCount) {
            result = 0;
        }
        else {
            // The trailing 0, 0, 0 differ from the menu variant's bMenuString, 0, 1. Only the data
            // manager gives these arguments meaning.
            result = DataManagerGetLogTypeName(DataManager(p), nLogType, strName, 0, 0, 0);
        }
        return result;
    }

    /// <summary>
    /// Same check as TargetManagerGetLogTypeName, but the final flag asks the data manager for the menu form of the name.
    /// </summary>
    unsafe internal static int TargetManagerGetLogTypeMenuString(CTargetManager* p, int nLogType, ATL.CStringT* strMenu, int bMenuString)
    {
        int typeCount;
        if (TargetManagerGetCurrentTarget(p) >= 0) {
            typeCount = DataManagerGetLogTypeCount(DataManager(p));
        }
        else {
            typeCount = 0;
        }

        int result;
        if (nLogType < 0 || nLogType >= typeCount) {
            result = 0;
        }
        else {
            result = DataManagerGetLogTypeName(DataManager(p), nLogType, strMenu, bMenuString, 0, 1);
        }
        return result;
    }

    /// <summary>
    /// Same target and type-range guard as TargetManagerGetLogTypeName. tmFrom and tmTo are filled
    /// only by the data manager, and its answer is normalized to 0 or 1.
    /// </summary>
    unsafe internal static int TargetManagerGetLogTypePeriod(CTargetManager* p, int nLogType, int* tmFrom, int* tmTo)
    {
        int typeCount;
        if (TargetManagerGetCurrentTarget(p) >= 0) {
            typeCount = DataManagerGetLogTypeCount(DataManager(p));
        }
        else {
            typeCount = 0;
        }

        int result;
        if (nLogType < 0 || nLogType >= typeCount) {
            result = 0;
        }
        else {
            int found = DataManagerGetLogTypePeriod(DataManager(p), nLogType, tmFrom, tmTo);
            if (found == 0) {
                result = 0;
            }
            else {
                result = 1;
            }
        }
        return result;
    }

    /// <summary>
    /// Returns null when no target is selected or the type is out of range. Otherwise it returns
    /// whatever icon the data manager gives back.
    /// </summary>
    unsafe internal static HICON__* TargetManagerGetLogTypeIcon(CTargetManager* p, int nLogType)
    {
        int typeCount;
        if (TargetManagerGetCurrentTarget(p) >= 0) {
            typeCount = DataManagerGetLogTypeCount(DataManager(p));
        }
        else {
            typeCount = 0;
        }

        HICON__* result;
        if (nLogType < 0 || nLogType >= typeCount) {
            result = null;
        }
        else {
            result = DataManagerGetLogTypeIcon(DataManager(p), nLogType);
        }
        return result;
    }

    unsafe internal static int TargetManagerGetLogItemCount(CTargetManager* p, int nLogType, int* nCount)
    {
        int typeCount;
        if (TargetManagerGetCurrentTarget(p) >= 0) {
            typeCount = DataManagerGetLogTypeCount(DataManager(p));
        }
        else {
            typeCount = 0;
        }

        int result;
        if (nLogType < 0 || nLogType >= typeCount) {
            result = 0;
        }
        else {
            // *nCount is written only after the type index passes the range check.
            int itemCount = DataManagerGetLogItemCount(DataManager(p), nLogType);
            *nCount = itemCount;
            result = 1;
        }
        return result;
    }

    unsafe internal static int TargetManagerGetLogItemName(CTargetManager* p, int nLogType, int nLogItemID, ATL.CStringT* strName, int bAccel)
    {
        int typeCount;
        if (TargetManagerGetCurrentTarget(p) >= 0) {
            typeCount = DataManagerGetLogTypeCount(DataManager(p));
        }
        else {
            typeCount = 0;
        }

        int result;
        // The item id is validated against this specific type. TargetManagerGetLogItemString
        // passes -1 as the type instead.
        if (nLogType >= 0 && nLogType < typeCount && TargetManagerIsValidLogItemId(p, nLogItemID, nLogType) != 0) {
            result = DataManagerGetLogItemName(DataManager(p), nLogType, nLogItemID, strName, bAccel);
        }
        else {
            result = 0;
        }

        return result;
    }

    unsafe internal static int cdp(CTargetManager* p, int* nCount)
    {
        int result;
        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = 0;
        }
        else {
            // Forwards nCount and the fixed arguments 0, -1, 0 and uint.MaxValue to cjc and
            // returns its result. *nCount is passed through rather than written here.
            result = cjc(DataManager(p), nCount, 0, -1, 0, uint.MaxValue);
        }
        return result;
    }

    unsafe internal static int cdq(CTargetManager* p, int* nCount)
    {
        int result;
        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = 0;
        }
        else {
            // Whenever a target is selected, the cix result is stored in *nCount and success 1 is
            // returned.
            int count = cix(DataManager(p));
            *nCount = count;
            result = 1;
        }
        return result;
    }

    /// <summary>
    /// The record count comes from DataManagerGetTotalLogCount and is reported only while a target
    /// is selected.
    /// </summary>
    unsafe internal static int TargetManagerGetRecordCount(CTargetManager* p, int* nCount)
    {
        int result;
        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = 0;
        }
        else {
            int count = DataManagerGetTotalLogCount(DataManager(p));
            *nCount = count;
            result = 1;
        }
        return result;
    }

    unsafe internal static int TargetManagerGetLogItemString(CTargetManager* p, int nLogIndex, int nLogItemID, char** ppszString)
    {
        int result;
        // The output pointer is checked first, so a null ppszString fails even when the target and
        // both indexes are valid.
        if (ppszString == null) {
            result = 0;
        }
        else {
            if (TargetManagerGetCurrentTarget(p) < 0) {
                result = 0;
            }
            else {
                // Both the log index and the item id must pass their checks before the data
                // manager is asked for the string.
                if (TargetManagerIsValidLogIndex(p, nLogIndex) == 0 || TargetManagerIsValidLogItemId(p, nLogItemID, -1) == 0) {
                    result = 0;
                }
                else {
                    result = DataManagerGetLogItemString(DataManager(p), nLogIndex, nLogItemID, ppszString);
                }
            }
        }

        return result;
    }

    /// <summary>
    /// Returns success without checking that a target is selected, unlike TargetManagerGetStatusIcon, which does check
    /// before indexing icons.
    /// </summary>
    unsafe internal static int TargetManagerGetStatusIconCount(CTargetManager* p, int* nCount)
    {
        int count = DataManagerGetIconCount(DataManager(p));
        *nCount = count;
        return 1;
    }

    /// <summary>
    /// Unlike TargetManagerGetStatusIconCount, this method requires a selected target before it
    /// indexes the icons.
    /// </summary>
    unsafe internal static HICON__* TargetManagerGetStatusIcon(CTargetManager* p, int nIconIndex)
    {
        HICON__* result;
        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = null;
        }
        else {
            int iconCount = DataManagerGetIconCount(DataManager(p));
            // Valid indexes run from 0 to the icon count minus one. Anything outside that range
            // returns null instead of reaching the data manager.
            if (nIconIndex >= 0 && nIconIndex < iconCount) {
                result = DataManagerGetStatusIcon(DataManager(p), nIconIndex);
            }
            else {
                result = null;
            }
        }
        return result;
    }

    unsafe internal static int TargetManagerGetStatusIconIndex(CTargetManager* p, sbyte* pszStaus, int* nIconIndex)
    {
        int result;
        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = 0;
        }
        else {
            // *nIconIndex is left untouched on both failure paths; only success writes it.
            if (pszStaus == null) {
                result = 0;
            }
            else {
                int iconIndex = DataManagerGetStatusIconIndex(DataManager(p), pszStaus);
                *nIconIndex = iconIndex;
                result = 1;
            }
        }
        return result;
    }

    unsafe internal static int TargetManagerGetLogId(CTargetManager* p, int nLogIndex, int* nLogID)
    {
        int result;
        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = 0;
        }
        else {
            if (TargetManagerIsValidLogIndex(p, nLogIndex) == 0) {
                result = 0;
            }
            else {
                // The data manager's id is narrowed to int before it is stored in *nLogID.
                int logId = (int)DataManagerGetLogId(DataManager(p), nLogIndex);
                *nLogID = logId;
                result = 1;
            }
        }
        return result;
    }

    /// <summary>
    /// Same guards as TargetManagerGetLogId: a selected target and a valid log index, with *nIndent
    /// written only on success.
    /// </summary>
    unsafe internal static int TargetManagerGetLogIndent(CTargetManager* p, int nLogIndex, int* nIndent)
    {
        int result;
        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = 0;
        }
        else {
            if (TargetManagerIsValidLogIndex(p, nLogIndex) == 0) {
                result = 0;
            }
            else {
                int indent = DataManagerGetLogIndent(DataManager(p), nLogIndex);
                *nIndent = indent;
                result = 1;
            }
        }
        return result;
    }

    unsafe internal static int cec(CTargetManager* p)
    {
        // Forwards the data manager to chu without any target check and returns chu's result
        // unchanged.
        return chu(DataManager(p));
    }

    unsafe internal static int TargetManagerGetPageNo(CTargetManager* p, int* nPageNo)
    {
        int result;
        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = 0;
        }
        else {
            int pageNo = DataManagerGetPageNo(DataManager(p));
            *nPageNo = pageNo;
            result = 1;
        }
        return result;
    }

    /// <summary>
    /// *nTotal is written even when the method returns 0. Callers therefore see a zero or negative
    /// total alongside the failure.
    /// </summary>
    unsafe internal static int TargetManagerGetPageCount(CTargetManager* p, int* nTotal)
    {
        int result;

        if (TargetManagerGetCurrentTarget(p) < 0) {
            result = 0;
        }
        else {
            int total = DataManagerGetPageCount(DataManager(p));
            *nTotal = total;
            if (total > 0) {
                result = 1;
            }
            else {
                result = 0;
            }
        }
        return result;
    }

    /// <summary>
    /// Treats the two arrays as one list. With 3 first and 2 second targets, index 1 copies
    /// first-array record 1, and index 4 copies second-array record 4 - 3 = 1. Indexes outside the
    /// combined range return 0 quietly.
    /// </summary>
    unsafe internal static int TargetManagerGetTargetInfo(CTargetManager* p, int nIndex, CTargetInfo* objTargetInfo)
    {
        if (nIndex < 0) {
            return 0;
        }
        int firstCount = *Field(p, FirstTargetsCountOffset);
        if (nIndex >= *Field(p, SecondTargetsCountOffset) + firstCount) {
            return 0;
        }
        if (nIndex < firstCount) {
            if (nIndex < *Field(p, FirstTargetsCountOffset)) {
                // The record address is the index times 1344 plus the first array's data address.
                // TargetInfoAssign copies the stored record into objTargetInfo.
                TargetInfoAssign(objTargetInfo, (CTargetInfo*)(nIndex * TargetInfoSize + *Field(p, FirstTargetsDataOffset)));
                return 1;
            }
            // This is reached only when re-reading the first count no longer finds nIndex below
            // it.
            AfxThrowInvalidArgException();
        }
        int secondIndex = nIndex - firstCount;
        // A second-array index out of range throws rather than returning 0, unlike the
        // combined-range checks above.
        if (secondIndex < 0 || secondIndex >= *Field(p, SecondTargetsCountOffset)) {
            AfxThrowInvalidArgException();
            return 0;
        }
        TargetInfoAssign(objTargetInfo, (CTargetInfo*)(secondIndex * TargetInfoSize + *Field(p, SecondTargetsDataOffset)));
        return 1;
    }

    /// <summary>
    /// Mirror of TargetManagerGetTargetInfo that copies objTargetInfo into the stored record at the same combined index.
    /// </summary>
    unsafe internal static int TargetManagerSetTargetInfo(CTargetManager* p, int nIndex, CTargetInfo* objTargetInfo)
    {
        // Out-of-range indexes report 1 with nothing written, where the getter reports 0.
        if (nIndex < 0) {
            return 1;
        }
        int firstCount = *Field(p, FirstTargetsCountOffset);
        if (nIndex >= *Field(p, SecondTargetsCountOffset) + firstCount) {
            return 1;
        }
        if (nIndex < firstCount) {
            if (nIndex < *Field(p, FirstTargetsCountOffset)) {
                // The argument order is reversed from the getter: here the stored record is the
                // destination and objTargetInfo the source.
                TargetInfoAssign((CTargetInfo*)(nIndex * TargetInfoSize + *Field(p, FirstTargetsDataOffset)), objTargetInfo);
                return 1;
            }
            AfxThrowInvalidArgException();
        }
        int secondIndex = nIndex - firstCount;
        if (secondIndex < 0 || secondIndex >= *Field(p, SecondTargetsCountOffset)) {
            AfxThrowInvalidArgException();
            return 0;
        }
        TargetInfoAssign((CTargetInfo*)(secondIndex * TargetInfoSize + *Field(p, SecondTargetsDataOffset)), objTargetInfo);
        return 1;
    }

    /// <summary>
    /// Bits 31 down to 27 each map to one code, 1007, 1008, 1009, 1013 and 1014, sent in that
    /// order. For example, 0xA0000000 sets bits 31 and 29 and sends 1007, then 1009. Lower bits are
    /// ignored, and the result is 1 even when the window check fails.
    /// </summary>
    unsafe internal static int TargetManagerNotifyUpdate(CTargetManager* p, uint dwUpdateType)
    {
        /* Check if HWND is valid */
        if (IsWindow(*Field(AfxGetMainWnd(), MainWndHandleOffset)) == 1) {
            if ((dwUpdateType & 2147483648u) != 0u) {
                SendMessageW(*Field(AfxGetMainWnd(), MainWndHandleOffset), 2003u, 0u, 1007);
            }
            if ((dwUpdateType & 1073741824u) != 0u) {
                SendMessageW(*Field(AfxGetMainWnd(), MainWndHandleOffset), 2003u, 0u, 1008);
            }
            if ((dwUpdateType & 536870912u) != 0u) {
                SendMessageW(*Field(AfxGetMainWnd(), MainWndHandleOffset), 2003u, 0u, 1009);
            }
            if ((dwUpdateType & 268435456u) != 0u) {
                SendMessageW(*Field(AfxGetMainWnd(), MainWndHandleOffset), 2003u, 0u, 1013);
            }
            if ((dwUpdateType & 134217728u) != 0u) {
                SendMessageW(*Field(AfxGetMainWnd(), MainWndHandleOffset), 2003u, 0u, 1014);
            }
        }
        return 1;
    }

    unsafe internal static int ShowHelpContext(uint uiID)
    {
        // Reads the int at offset 4 of the module state and sets bit 17 in the id before handing
        // it on; uiID 5 becomes 131077.
        LogMngAppShowHelp(*Field(AfxGetModuleState(), 4), 15u, uiID | 131072u);
        return 1;
    }

    /// <summary>
    /// Writing stores the element count, then the elements. Reading first reads the count, resizes
    /// the array to it, and then fills the elements. The data address and size are read after the
    /// resize, so the element call works on the resized buffer.
    /// </summary>
    unsafe internal static void IntArraySerialize(IntArray* p, CArchive* A_0)
    {
        if ((*Field(A_0, ArchiveModeOffset) & 1) == 0)
        {
            ArchiveWriteCount(A_0, (uint)*Field(p, ArraySizeOffset));
        }
        else
        {
            uint count = ArchiveReadCount(A_0);
            // The unsigned count is cast to int, so any stored count above int.MaxValue arrives
            // here as a negative size.
            IntArraySetSize(p, (int)count, -1);
        }
        SerializeIntElements(A_0, (int*)*Field(p, ArrayDataOffset), *Field(p, ArraySizeOffset));
    }

    /// <summary>
    /// Shifts the 4-byte slots after the removed range down over it and shrinks the size. For size
    /// 10, nIndex 2 and nCount 3, slots 5 to 9 move to 2 to 6 and the size becomes 7.
    /// </summary>
    unsafe internal static void LogItemInfoArrayPtrArrayRemoveAt(LogItemInfoArrayPtrArray* p, int nIndex, int nCount)
    {
        int end = nIndex + nCount;
        if (nIndex >= 0 && nCount >= 0)
        {
            int size = *Field(p, ArraySizeOffset);
            // If nIndex + nCount wrapped past int.MaxValue, the sum is negative and smaller than
            // both operands. The two extra comparisons catch that case.
            if (end <= size && end >= nIndex && end >= nCount)
            {
                int moveCount = size - end;
                // When the removed range reaches the end, as with nIndex 7 and nCount 3 in a
                // size-10 array, nothing needs moving and only the size shrinks.
                if (moveCount != 0)
                {
                    int data = *Field(p, ArrayDataOffset);
                    void* pSrc = (void*)(end * 4 + data);
                    void* pDest = (void*)(nIndex * 4 + data);
                    uint cxLen = (uint)(moveCount * 4);
                    // memmove_s copes with the overlapping source and destination. Error 12 raises
                    // a memory exception, 0 and 80 continue, and any other code raises an
                    // invalid-argument exception.
                    int error = memmove_s(pDest, cxLen, pSrc, cxLen);
                    if (error == 12)
                    {
                        AfxThrowMemoryException();
                    }
                    else if (error != 0 && error != 80)
                    {
                        AfxThrowInvalidArgException();
                    }
                }
                *Field(p, ArraySizeOffset) -= nCount;
                return;
            }
        }
        // Every failed check ends here, before anything in the array changes.
        AfxThrowInvalidArgException();
    }

    /// <summary>
    /// Uses the same count-then-elements scheme as IntArraySerialize. The elements moved are the
    /// raw 4-byte pointer values, not the arrays they point to.
    /// </summary>
    unsafe internal static void LogItemInfoArrayPtrArraySerialize(LogItemInfoArrayPtrArray* p, CArchive* A_0)
    {
        if ((*Field(A_0, ArchiveModeOffset) & 1) == 0)
        {
            ArchiveWriteCount(A_0, (uint)*Field(p, ArraySizeOffset));
        }
        else
        {
            uint count = ArchiveReadCount(A_0);
            LogItemInfoArrayPtrArraySetSize(p, (int)count, -1);
        }
        SerializeLogItemInfoArrayPtrElements(A_0, (LogItemInfoArray**)*Field(p, ArrayDataOffset), *Field(p, ArraySizeOffset));
    }

    unsafe internal static tagUTIL_SORTINFO* SortInfoArrayElementAt(SortInfoArray* p, int nIndex)
    {
        // Elements are 8 bytes apart. An index outside 0 to size minus one throws instead of
        // returning an address.
        if (nIndex >= 0 && nIndex < *Field(p, ArraySizeOffset))
        {
            return (tagUTIL_SORTINFO*)(nIndex * 8 + *Field(p, ArrayDataOffset));
        }
        AfxThrowInvalidArgException();
        return null;
    }

    unsafe internal static void SortInfoArraySerialize(SortInfoArray* p, CArchive* A_0)
    {
        if ((*Field(A_0, ArchiveModeOffset) & 1) == 0)
        {
            ArchiveWriteCount(A_0, (uint)*Field(p, ArraySizeOffset));
        }
        else
        {
            uint count = ArchiveReadCount(A_0);
            SortInfoArraySetSize(p, (int)count, -1);
        }
        SerializeSortInfoElements(A_0, (tagUTIL_SORTINFO*)*Field(p, ArrayDataOffset), *Field(p, ArraySizeOffset));
    }

    /// <summary>
    /// Returns the old size as the new element's index: size 4 grows to 5 and the copy lands in
    /// slot 4. The data address is read after TargetInfoArraySetSize, so the copy goes into the
    /// buffer in place after the resize.
    /// </summary>
    unsafe internal static int TargetInfoArrayAdd(TargetInfoArray* p, CTargetInfo* newElement)
    {
        int nSize = *Field(p, ArraySizeOffset);
        if (nSize < 0)
        {
            AfxThrowInvalidArgException();
        }
        TargetInfoArraySetSize(p, nSize + 1, -1);
        TargetInfoAssign((CTargetInfo*)(nSize * TargetInfoSize + *Field(p, ArrayDataOffset)), newElement);
        return nSize;
    }

    unsafe internal static void TargetInfoArraySerialize(TargetInfoArray* p, CArchive* A_0)
    {
        if ((*Field(A_0, ArchiveModeOffset) & 1) == 0)
        {
            ArchiveWriteCount(A_0, (uint)*Field(p, ArraySizeOffset));
        }
        else
        {
            uint count = ArchiveReadCount(A_0);
            // As in the other Serialize routines, the resize happens before the element call reads
            // the data address and size.
            TargetInfoArraySetSize(p, (int)count, -1);
        }
        SerializeTargetInfoElements(A_0, (CTargetInfo*)*Field(p, ArrayDataOffset), *Field(p, ArraySizeOffset));
    }

    unsafe internal static tagUTIL_LOGITEMINFO* LogItemInfoArrayElementAt(LogItemInfoArray* p, int nIndex)
    {
        // Elements are 20 bytes apart, and the same range check and throw apply as in the other
        // ElementAt helpers.
        if (nIndex >= 0 && nIndex < *Field(p, ArraySizeOffset))
        {
            return (tagUTIL_LOGITEMINFO*)(nIndex * 20 + *Field(p, ArrayDataOffset));
        }
        AfxThrowInvalidArgException();
        return null;
    }

    unsafe internal static void LogItemInfoArraySerialize(LogItemInfoArray* p, CArchive* A_0)
    {
        if ((*Field(A_0, ArchiveModeOffset) & 1) == 0)
        {
            ArchiveWriteCount(A_0, (uint)*Field(p, ArraySizeOffset));
        }
        else
        {
            uint count = ArchiveReadCount(A_0);
            LogItemInfoArraySetSize(p, (int)count, -1);
        }
        SerializeLogItemInfoElements(A_0, (tagUTIL_LOGITEMINFO*)*Field(p, ArrayDataOffset), *Field(p, ArraySizeOffset));
    }

    unsafe internal static void LogTypeInfoArraySerialize(LogTypeInfoArray* p, CArchive* A_0)
    {
        if ((*Field(A_0, ArchiveModeOffset) & 1) == 0)
        {
            ArchiveWriteCount(A_0, (uint)*Field(p, ArraySizeOffset));
        }
        else
        {
            uint count = ArchiveReadCount(A_0);
            LogTypeInfoArraySetSize(p, (int)count, -1);
        }
        SerializeLogTypeInfoElements(A_0, (tagUTIL_LOGTYPEINFO*)*Field(p, ArrayDataOffset), *Field(p, ArraySizeOffset));
    }

    unsafe internal static int* IntArrayElementAt(IntArray* p, int nIndex)
    {
        if (nIndex >= 0 && nIndex < *Field(p, ArraySizeOffset))
        {
            // Elements are 4 bytes apart; index 3 lies 12 bytes past the data address.
            return (int*)(nIndex * 4 + *Field(p, ArrayDataOffset));
        }
        AfxThrowInvalidArgException();
        return null;
    }

    /// <summary>
    /// Moves the raw element bytes in chunks of at most 536870911 elements. That makes 2147483644
    /// bytes per call, the largest multiple of 4 not above int.MaxValue. For example, 600000000
    /// elements go in two calls: 536870911, then 63129089.
    /// </summary>
    unsafe internal static void SerializeIntElements(CArchive* ar, int* pElements, int nCount)
    {
        // A null buffer is accepted only with a count of 0, and a count of 0 skips both loops.
        if (nCount != 0 && pElements == null)
        {
            AfxThrowInvalidArgException();
        }
        if ((*Field(ar, ArchiveModeOffset) & 1) == 0)
        {
            uint remaining = (uint)nCount;
            int* ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 536870911u)
                        chunk = 536870911u;
                    else
                        chunk = remaining;
                    ArchiveWrite(ar, ptr, chunk * 4u);
                    remaining -= chunk;
                    ptr = (int*)((byte*)ptr + chunk * 4u);
                }
                while (remaining > 0u);
            }
        }
        else
        {
            uint remaining = (uint)nCount;
            int* ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 536870911u)
                        chunk = 536870911u;
                    else
                        chunk = remaining;
                    uint bytes = chunk * 4u;
                    // A short read raises an archive exception with code 3 and stops. Elements
                    // already read stay in the buffer.
                    if (ArchiveRead(ar, ptr, bytes) != bytes)
                    {
                        AfxThrowArchiveException(3, 0);
                        return;
                    }
                    remaining -= chunk;
                    ptr = (int*)((byte*)ptr + bytes);
                }
                while (remaining > 0u);
            }
        }
    }

    /// <summary>
    /// Copies the pointer values as raw 4-byte words with the same 536870911-element chunk cap as
    /// SerializeIntElements. Loading restores addresses, not the arrays behind them.
    /// </summary>
    unsafe internal static void SerializeLogItemInfoArrayPtrElements(CArchive* ar, LogItemInfoArray** pElements, int nCount)
    {
        if (nCount != 0 && pElements == null)
        {
            AfxThrowInvalidArgException();
        }
        if ((*Field(ar, ArchiveModeOffset) & 1) == 0)
        {
            uint remaining = (uint)nCount;
            LogItemInfoArray** ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 536870911u)
                        chunk = 536870911u;
                    else
                        chunk = remaining;
                    ArchiveWrite(ar, ptr, chunk * 4u);
                    remaining -= chunk;
                    ptr = (LogItemInfoArray**)((byte*)ptr + chunk * 4u);
                }
                while (remaining > 0u);
            }
        }
        else
        {
            uint remaining = (uint)nCount;
            LogItemInfoArray** ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 536870911u)
                        chunk = 536870911u;
                    else
                        chunk = remaining;
                    uint bytes = chunk * 4u;
                    if (ArchiveRead(ar, ptr, bytes) != bytes)
                    {
                        AfxThrowArchiveException(3, 0);
                        return;
                    }
                    remaining -= chunk;
                    ptr = (LogItemInfoArray**)((byte*)ptr + bytes);
                }
                while (remaining > 0u);
            }
        }
    }


    /// <summary>
    /// With 8-byte elements the cap halves to 268435455 elements, 2147483640 bytes per call.
    /// </summary>
    unsafe internal static void SerializeSortInfoElements(CArchive* ar, tagUTIL_SORTINFO* pElements, int nCount)
    {
        if (nCount != 0 && pElements == null)
        {
            AfxThrowInvalidArgException();
        }
        if ((*Field(ar, ArchiveModeOffset) & 1) == 0)
        {
            uint remaining = (uint)nCount;
            tagUTIL_SORTINFO* ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 268435455u)
                        chunk = 268435455u;
                    else
                        chunk = remaining;
                    ArchiveWrite(ar, ptr, chunk * 8u);
                    remaining -= chunk;
                    ptr = (tagUTIL_SORTINFO*)((byte*)ptr + chunk * 8u);
                }
                while (remaining > 0u);
            }
        }
        else
        {
            uint remaining = (uint)nCount;
            tagUTIL_SORTINFO* ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 268435455u)
                        chunk = 268435455u;
                    else
                        chunk = remaining;
                    uint bytes = chunk * 8u;
                    // A short read throws the same code-3 archive exception as the other readers.
                    if (ArchiveRead(ar, ptr, bytes) != bytes)
                    {
                        AfxThrowArchiveException(3, 0);
                        return;
                    }
                    remaining -= chunk;
                    ptr = (tagUTIL_SORTINFO*)((byte*)ptr + bytes);
                }
                while (remaining > 0u);
            }
        }
    }

    unsafe internal static CTargetInfo* TargetInfoArrayElementAt(TargetInfoArray* p, int nIndex)
    {
        // Stride is 1344 bytes per record, matching TargetInfoSize.
        if (nIndex >= 0 && nIndex < *Field(p, ArraySizeOffset))
        {
            return (CTargetInfo*)(nIndex * TargetInfoSize + *Field(p, ArrayDataOffset));
        }
        AfxThrowInvalidArgException();
        return null;
    }

    /// <summary>
    /// Grows only when nIndex is past the end, and then to exactly nIndex + 1. Size 2 with nIndex 5
    /// gives size 6, and slots 2 to 4 hold whatever TargetInfoArraySetSize puts there. Negative
    /// indexes throw.
    /// </summary>
    unsafe internal static void TargetInfoArraySetAtGrow(TargetInfoArray* p, int nIndex, CTargetInfo* newElement)
    {
        if (nIndex < 0)
        {
            AfxThrowInvalidArgException();
        }
        if (nIndex >= *Field(p, ArraySizeOffset))
        {
            TargetInfoArraySetSize(p, nIndex + 1, -1);
        }
        // The data address is read after any growth, so the copy targets the current buffer.
        TargetInfoAssign((CTargetInfo*)(nIndex * TargetInfoSize + *Field(p, ArrayDataOffset)), newElement);
    }

    /// <summary>
    /// For 1344-byte records, 1597830 records make 2147483520 bytes per call. One more record would
    /// exceed int.MaxValue.
    /// </summary>
    unsafe internal static void SerializeTargetInfoElements(CArchive* ar, CTargetInfo* pElements, int nCount)
    {
        if (nCount != 0 && pElements == null)
        {
            AfxThrowInvalidArgException();
        }
        if ((*Field(ar, ArchiveModeOffset) & 1) == 0)
        {
            uint remaining = (uint)nCount;
            CTargetInfo* ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 1597830u)
                        chunk = 1597830u;
                    else
                        chunk = remaining;
                    uint bytes = chunk * 1344u;
                    ArchiveWrite(ar, ptr, bytes);
                    remaining -= chunk;
                    ptr = (CTargetInfo*)((byte*)ptr + bytes);
                }
                while (remaining > 0u);
            }
        }
        else
        {
            uint remaining = (uint)nCount;
            CTargetInfo* ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 1597830u)
                        chunk = 1597830u;
                    else
                        chunk = remaining;
                    uint cxLen = chunk * 1344u;
                    // A short read throws and stops; records already read stay in the buffer.
                    if (ArchiveRead(ar, ptr, cxLen) != cxLen)
                    {
                        AfxThrowArchiveException(3, 0);
                        return;
                    }
                    remaining -= chunk;
                    ptr = (CTargetInfo*)((byte*)ptr + cxLen);
                }
                while (remaining > 0u);
            }
        }
    }

    /// <summary>
    /// For 20-byte records the cap is 107374182 per call, 2147483640 bytes. One more record would
    /// exceed int.MaxValue.
    /// </summary>
    unsafe internal static void SerializeLogItemInfoElements(CArchive* ar, tagUTIL_LOGITEMINFO* pElements, int nCount)
    {
        if (nCount != 0 && pElements == null)
        {
            AfxThrowInvalidArgException();
        }
        if ((*Field(ar, ArchiveModeOffset) & 1) == 0)
        {
            uint remaining = (uint)nCount;
            tagUTIL_LOGITEMINFO* ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 107374182u)
                        chunk = 107374182u;
                    else
                        chunk = remaining;
                    uint bytes = chunk * 20u;
                    ArchiveWrite(ar, ptr, bytes);
                    remaining -= chunk;
                    ptr = (tagUTIL_LOGITEMINFO*)((byte*)ptr + bytes);
                }
                while (remaining > 0u);
            }
        }
        else
        {
            uint remaining = (uint)nCount;
            tagUTIL_LOGITEMINFO* ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 107374182u)
                        chunk = 107374182u;
                    else
                        chunk = remaining;
                    uint cxLen = chunk * 20u;
                    if (ArchiveRead(ar, ptr, cxLen) != cxLen)
                    {
                        AfxThrowArchiveException(3, 0);
                        return;
                    }
                    remaining -= chunk;
                    ptr = (tagUTIL_LOGITEMINFO*)((byte*)ptr + cxLen);
                }
                while (remaining > 0u);
            }
        }
    }

    unsafe internal static tagUTIL_LOGTYPEINFO* LogTypeInfoArrayElementAt(LogTypeInfoArray* p, int nIndex)
    {
        if (nIndex >= 0 && nIndex < *Field(p, ArraySizeOffset))
        {
            // Records are 4128 bytes apart, the same size SerializeLogTypeInfoElements multiplies
            // by.
            return (tagUTIL_LOGTYPEINFO*)(nIndex * 4128 + *Field(p, ArrayDataOffset));
        }
        AfxThrowInvalidArgException();
        return null;
    }

    /// <summary>
    /// For 4128-byte records the cap is 520223 per call, 2147480544 bytes. A 520224th record would
    /// exceed int.MaxValue.
    /// </summary>
    unsafe internal static void SerializeLogTypeInfoElements(CArchive* ar, tagUTIL_LOGTYPEINFO* pElements, int nCount)
    {
        if (nCount != 0 && pElements == null)
        {
            AfxThrowInvalidArgException();
        }
        if ((*Field(ar, ArchiveModeOffset) & 1) == 0)
        {
            uint remaining = (uint)nCount;
            tagUTIL_LOGTYPEINFO* ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 520223u)
                        chunk = 520223u;
                    else
                        chunk = remaining;
                    uint bytes = chunk * 4128u;
                    ArchiveWrite(ar, ptr, bytes);
                    remaining -= chunk;
                    ptr = (tagUTIL_LOGTYPEINFO*)((byte*)ptr + bytes);
                }
                while (remaining > 0u);
            }
        }
        else
        {
            uint remaining = (uint)nCount;
            tagUTIL_LOGTYPEINFO* ptr = pElements;
            if ((uint)nCount > 0u)
            {
                do
                {
                    uint chunk;
                    if (remaining >= 520223u)
                        chunk = 520223u;
                    else
                        chunk = remaining;
                    uint cxLen = chunk * 4128u;
                    if (ArchiveRead(ar, ptr, cxLen) != cxLen)
                    {
                        AfxThrowArchiveException(3, 0);
                        return;
                    }
                    remaining -= chunk;
                    ptr = (tagUTIL_LOGTYPEINFO*)((byte*)ptr + cxLen);
                }
                while (remaining > 0u);
            }
        }
    }

    /// <summary>
    /// Empty body: neither argument is read or released.
    /// </summary>
    unsafe internal static void delete(void* A_0, void* A_1)
    {
    }
}
