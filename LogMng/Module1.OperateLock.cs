/*
 * Runs an idle lock whose COperateLockInfo is embedded at byte 116, so the info's password flag
 * and lock time are the lock's int fields 30 and 32 (116 + 4 = 4 × 30, 116 + 12 = 4 × 32). An idle
 * timer with event 80 fires after the lock time in seconds, and a one-second tick timer uses event
 * 81. OperateLockOnTimer answers each by sending the message ID at field 35 or 37 to the window at
 * field 34. Field 38 pauses idle restarts. Password hashes must be exactly 32 characters long.
 */
using ATL;

unsafe partial class Module1 {
    internal static unsafe AFX_MSGMAP* OperateLockGetMessageMap(COperateLock* p) =>
        OperateLockGetThisMessageMap();

    internal static unsafe void OperateLockDestroy(COperateLock* p) {
        OperateLockKillIdleTimer(p);
        WndDestroyWindow((CWnd*)(p));
    }

    /// <summary>
    /// Copies only the flag, the string and the lock time, with no null check on obj, and always
    /// returns 1.
    /// </summary>
    internal static unsafe int OperateLockGetLockInfo(COperateLock* p, COperateLockInfo* obj) {
        COperateLockInfo* info = (COperateLockInfo*)((byte*)(p)+116);
        *((int*)(obj) + 1) = *((int*)(info) + 1);
        StringAssign((ATL.CStringT*)((byte*)(obj)+8), (ATL.CStringT*)((byte*)(info)+8));
        *((int*)(obj) + 3) = *((int*)(info) + 3);
        return 1;
    }

    internal static unsafe int OperateLockSetLockInfo(COperateLock* p, COperateLockInfo* pObj) {
        if (pObj == null) {
            return 0;
        }
        COperateLockInfo* info = (COperateLockInfo*)((byte*)(p)+116);
        *((int*)(info) + 1) = *((int*)(pObj) + 1);
        StringAssign((ATL.CStringT*)((byte*)(info)+8), (ATL.CStringT*)((byte*)(pObj)+8));
        *((int*)(info) + 3) = *((int*)(pObj) + 3);
        // Field 30 is the password flag just copied in, so info with no password set stops the
        // idle timer.
        if (*((int*)(p)+30) != 1) {
            OperateLockKillIdleTimer(p);
        }
        return 1;
    }

    internal static unsafe int OperateLockIsEnabled(COperateLock* p) =>
        *((int*)(p) + 30);

    internal static unsafe int OperateLockIsTickTimerRunning(COperateLock* p) =>
        (*((int*)(p)+36) != 0) ? 1 : 0;

    internal static unsafe int OperateLockSetIdleTimer(COperateLock* p) {
        int hWnd = *((int*)(p) + 8);
        if (hWnd == 0 || IsWindow(hWnd) == 0) {
            return 0;
        }
        int nLockTime = *((int*)(p)+32);
        OperateLockKillIdleTimer(p);
        *((uint*)(p) + 33) = (uint)SetTimer(*((int*)(p) + 8), 80, (uint)(nLockTime * 1000), null);
        return 1;
    }

    /// <summary>
    /// Any kill also clears the pause at field 38, including the one inside
    /// OperateLockSetIdleTimer.
    /// </summary>
    internal static unsafe int OperateLockKillIdleTimer(COperateLock* p) {
        uint nIDEvent = *((uint*)(p) + 33);
        if (nIDEvent == 0) {
            return 1;
        }
        KillTimer(*((int*)(p) + 8), nIDEvent);
        *((uint*)(p) + 33) = 0;
        *((uint*)(p) + 38) = 0;
        return 1;
    }

    internal static unsafe int OperateLockRestartIdleTimer(COperateLock* p) {
        // While paused this returns 1 without restarting.
        if (*((int*)(p)+38) == 1) {
            return 1;
        }
        if (OperateLockKillIdleTimer(p) != 1) {
            return 0;
        }
        return (OperateLockSetIdleTimer(p) == 1) ? 1 : 0;
    }

    /// <summary>
    /// Returns 1 doing nothing when disabled. bReset 1 sets the idle timer and clears the pause, 0
    /// kills both timers and pauses, and any other value, such as 2, kills both and clears the
    /// pause.
    /// </summary>
    internal static unsafe int OperateLockResetTimers(COperateLock* p, int bReset) {
        if (*((int*)(p)+30) != 1) {
            return 1;
        }
        int bLockSetTimer;
        if (bReset == 1) {
            bLockSetTimer = OperateLockSetIdleTimer(p);
        } else {
            OperateLockKillIdleTimer(p);
            uint nIDEvent = *((uint*)(p)+36);
            if (nIDEvent == 0) {
                bLockSetTimer = 1;
            } else {
                KillTimer(*((int*)(p) + 8), nIDEvent);
                *((uint*)(p) + 36) = 0;
                bLockSetTimer = 1;
            }
            // The pause is set after the kill above because that kill clears field 38.
            if (bReset == 0) {
                *((uint*)(p) + 38) = 1;
                return bLockSetTimer;
            }
        }
        *((uint*)(p) + 38) = 0;
        return bLockSetTimer;
    }

    internal static unsafe int OperateLockSetTickTimer(COperateLock* p) {
        int hWnd = *((int*)(p) + 8);
        if (hWnd == 0 || IsWindow(hWnd) == 0) {
            return 0;
        }
        uint nIDEvent = *((uint*)(p) + 36);
        if (nIDEvent != 0) {
            KillTimer(*((int*)(p) + 8), nIDEvent);
            *((uint*)(p) + 36) = 0;
        }
        *((uint*)(p) + 36) = (uint)SetTimer(*((int*)(p) + 8), 81, 1000, null);
        return 1;
    }

    internal static unsafe int OperateLockKillTickTimer(COperateLock* p) {
        uint nIDEvent = *((uint*)(p) + 36);
        if (nIDEvent == 0) {
            return 1;
        }
        KillTimer(*((int*)(p) + 8), nIDEvent);
        *((uint*)(p) + 36) = 0;
        return 1;
    }

    /// <summary>
    /// The idle timer is killed before notifying, so it fires once. The tick timer keeps firing
    /// every second, and other IDs only reach WndDefault.
    /// </summary>
    internal static unsafe void OperateLockOnTimer(COperateLock* p, uint nIDEvent) {
        if (nIDEvent != 80) {
            if (nIDEvent == 81 && IsWindow(*((int*)(p) + 34)) != 0) {
                SendMessageW(
                    *((int*)(p) + 34),
                    *((uint*)(p) + 37),
                    0,
                    0
                );
            }
        }
        else {
            OperateLockKillIdleTimer(p);
            if (IsWindow(*((int*)(p) + 34)) != 0) {
                SendMessageW(
                    *((int*)(p) + 34),
                    *((uint*)(p) + 35),
                    0,
                    0
                );
            }
        }
        WndDefault((CWnd*)(p));
    }

    internal static unsafe int OperateLockInfoSetPassword(COperateLockInfo* p, sbyte* pszPasswdHash) {
        if (pszPasswdHash == null) {
            return 0;
        }
        if (*((int*)(p) + 1) == 1) {
            return 0;
        }
        sbyte* ptr = pszPasswdHash;
        if (*pszPasswdHash != 0) {
            do {
                ptr = (sbyte*)((byte*)(ptr) + 1);
            } while (*ptr != 0);
        }
        // Counts bytes up to the terminator, so 31 or 33 characters return 0. A password can only
        // be set while none is set.
        if ((int)((byte*)(ptr)-(byte*)(pszPasswdHash)) != 32) {
            return 0;
        }
        StringAssign((ATL.CStringT*)((byte*)(p) + 8), pszPasswdHash);
        *((int*)(p) + 1) = 1;
        return 1;
    }

    internal static unsafe int OperateLockInfoClearPassword(COperateLockInfo* p) {
        // Returns 0 when no password is set. Otherwise the flag is cleared before the string is
        // emptied.
        if (*((int*)(p) + 1) != 1) {
            return 0;
        }
        *((int*)(p) + 1) = 0;
        SimpleStringEmpty((ATL.CSimpleStringT*)((byte*)(p) + 8));
        return 1;
    }

    internal static unsafe int OperateLockInfoIsPasswordSet(COperateLockInfo* p) =>
        *((int*)(p) + 1);

    internal static unsafe int OperateLockInfoSetLockTime(COperateLockInfo* p, int nLockTime) {
        // Zero or negative values return 0 and keep the old time.
        if (nLockTime <= 0) {
            return 0;
        }
        *((int*)(p) + 3) = nLockTime;
        return 1;
    }

    internal static unsafe int OperateLockInfoGetLockTime(COperateLockInfo* p) =>
        *((int*)(p) + 3);

    internal static unsafe int OperateLockInfoChangePassword(COperateLockInfo* p, sbyte* pszNewPasswdHash) {
        // Only replaces an existing password, under the same 32-character rule, and leaves the
        // flag as it is.
        if (*((int*)(p) + 1) != 1) {
            return 0;
        }
        if (pszNewPasswdHash == null) {
            return 0;
        }
        sbyte* ptr = pszNewPasswdHash;
        if (*pszNewPasswdHash != 0) {
            do {
                ptr = (sbyte*)((byte*)(ptr) + 1);
            } while (*ptr != 0);
        }
        if ((int)((byte*)(ptr)-(byte*)(pszNewPasswdHash)) != 32) {
            return 0;
        }
        StringAssign((ATL.CStringT*)((byte*)(p) + 8), pszNewPasswdHash);
        return 1;
    }
}
