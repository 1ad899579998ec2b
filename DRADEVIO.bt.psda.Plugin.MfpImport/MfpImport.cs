/*
 * Exposes a native MFP information list to managed code as indexed items. The constructor
 * allocates and constructs the native list in unmanaged memory, then resets its header. Initialize
 * passes a generic flag to the native object before entries are read. GetItemCount and GetItemInfo
 * then read entries by index and copy their fields into a Bean. Dispose releases the native list
 * through DestroyMfpInfoList.
 */
using System;
using System.Runtime.InteropServices;

using DRADEVIO.bt.psda.Core.DataContainer;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;

namespace DRADEVIO.bt.psda.Plugin
{
    /// <summary>
    /// MFP設定ファイルを解析してパラメータを抽出するクラス
    /// </summary>
    public unsafe partial class MfpImport : IDisposable
    {
        //MFP情報パース用のRefOBJ
        protected CMfpInfoList* m_pMfpInfoList;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public MfpImport()
        {
            CMfpInfoList* pNew = (CMfpInfoList*)OperatorNew(20u);
            // Tracks whether Construct finished, so that the finally block frees the raw
            // allocation if it throws.
            bool bConstructed = false;
            try
            {
                m_pMfpInfoList = (pNew != null) ? CMfpInfoList.Construct(pNew) : null;
                bConstructed = true;
            }
            finally
            {
                if (!bConstructed)
                {
                    OperatorDelete(pNew);
                }
            }

            //MFP情報リストを初期化する
            ((MfpInfoListHeader*)m_pMfpInfoList)->Init(0, -1);
        }

        /// <summary>
        /// C++側のオブジェクトの初期化
        /// </summary>
        public bool Initialize(bool bGeneric)
        {
            // The bool becomes 1 or 0 for the native call, and the method returns true whatever
            // that call does.
            m_pMfpInfoList->Initialize(bGeneric ? 1 : 0);
            return true;
        }

        /// <summary>
        /// 解析した設定ファイルの一覧数を取得する
        /// </summary>
        public int GetItemCount()
        {
            return m_pMfpInfoList->m_nMfpInfoNum;
        }

        /// <summary>
        /// 指定されたインデックス（GetItemCount()で取得した値内である必要がある）のMFP設定ファイル内容を解析したものを返す
        /// ここでのMFP設定ファイルとはconfig_## ## ## ## ## ##_v3.xmlやconfig_## ## ## ## ## ##.xmlのこと
        /// </summary>
        public bool GetItemInfo(int nIndex, Bean bean)
        {
            // Indexes at or past the count return false. Negative indexes pass this check and
            // reach the throw below, so with a count of 3, index 3 returns false and index -1
            // throws.
            if (nIndex >= GetItemCount())
            {
                return false;
            }

            if ((nIndex >= 0) && (nIndex < m_pMfpInfoList->m_nMfpInfoNum))
            {
                // Mfp情報の取得
                tagUTIL_MFPINFO* pUtilMfpInfo = &(((tagUTIL_MFPINFO*)(m_pMfpInfoList->m_pMfpInfo))[nIndex]);

                // 機器の登録名を取得する
                bean.SetValue("RegistrationName", Marshal.PtrToStringAnsi(new IntPtr(&(pUtilMfpInfo->tcRegistName))));

                // 機器のIPアドレスを取得する
                bean.SetValue("HostAddress", Marshal.PtrToStringAnsi(new IntPtr(&(pUtilMfpInfo->tcHostAddress))));

                // The flag must equal exactly 1. For any other value, neither password key is set
                // here.
                if (pUtilMfpInfo->lAdministratorPasswordSaved == 1)
                {
                    bean.SetValue("IsAdminPasswordSaved", true);

                    //Adminパスワード取得
                    bean.SetValue("AdministratorPassword", Marshal.PtrToStringAnsi(new IntPtr(&(pUtilMfpInfo->tcAdministratorPassword))));
                }

                //SocketのTcpPortを取得する
                bean.SetValue("TcpSocketPort", pUtilMfpInfo->lTcpSocketPort);
                //SocketのTcpSslPortを取得する
                bean.SetValue("TcpSocketSslPort", pUtilMfpInfo->lTcpSocketSslPort);

                return true;
            }
            // Only negative indexes get here, because the earlier check already rejected indexes
            // that are too large.
            AfxThrowInvalidArgException();
            return false;
        }

        protected virtual void Dispose(bool disposing)
        {
            // The native list is released only when disposing is true. A call with false does
            // nothing here.
            if (disposing)
            {
                DestroyMfpInfoList();
            }
        }
        public void Dispose()
        {
            Dispose(true);
            // Cleanup has already run, so finalization is skipped.
            GC.SuppressFinalize(this);
        }
    }
}
