/*
 * Adapts an MfpImport reader to the host's device-import hook. Init keeps a seed Bean and
 * initializes the reader with the IsGeneric flag from the application context.
 * GetOldVersionDeviceList then builds one copy of the seed per reader item and lets the reader
 * fill it in. Init must run before GetOldVersionDeviceList, because the seed stays null until
 * then. The reader is created in the constructor and released in the finalizer.
 */
using System;
using System.Collections.Generic;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// デバイスリストの情報を手動作成するための機能のクラス
    /// </summary>
    public class DeviceImportHook : IDeviceImportHook
    {
        private LMUPlugin m_lmuPlugin = null;
        private Bean m_NewDeviceSeed = null;
        private MfpImport m_MfpImport;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="lmuPlugin">LMUPluginのインスタンス</param>
        public DeviceImportHook(LMUPlugin lmuPlugin)
        {
            m_lmuPlugin = lmuPlugin;
            m_MfpImport = new MfpImport();
        }

        ~DeviceImportHook()
        {
            m_MfpImport.Dispose();
        }

        /// <summary>
        /// 初期化
        /// </summary>
        /// <param name="AppContext">アプリケーションの情報</param>
        /// <param name="NewDeviceSeed">生成した新しい機器情報</param>
        public bool Init(Bean AppContext, Bean NewDeviceSeed)
        {
            m_NewDeviceSeed = NewDeviceSeed;
            bool bIsGeneric = AppContext.GetValueAsBoolean("IsGeneric");
            m_MfpImport.Initialize(bIsGeneric);
            return true;
        }

        /// <summary>
        /// 以前のバージョンのデバイスリストをBeanリストに詰めなおして返す。
        /// </summary>
        /// <returns>以前のバージョンのデバイスリストのリスト</returns>
        public List<Bean> GetOldVersionDeviceList()
        {
            List<Bean> BeanList = new List<Bean>();
            // With a count of zero or less, the empty list is returned without touching
            // m_NewDeviceSeed.
            if (m_MfpImport.GetItemCount() <= 0)
            {
                return BeanList;                
            }

            for (int i=0; i < m_MfpImport.GetItemCount(); i++)
            {
                // Each index gets its own Copy of the seed, so GetItemInfo fills a separate Bean
                // for item i.
                Bean newBean = m_NewDeviceSeed.Copy();
                m_MfpImport.GetItemInfo(i, newBean);
                BeanList.Add(newBean);
            }
            return BeanList;
        }

        /// <summary>
        /// 当プラグイン外で行った機器の登録結果を通知します。
        /// </summary>
        /// <param name="RegisteredDeviceList">登録されたデバイスのリスト</param>
        public bool NotifyRegisteredDevice(List<Bean> RegisteredDeviceList)
        {
            // Registration results are accepted without action, and true is returned whatever the
            // list holds.
            return true;
        }
    }
}
