/*
 * Handles device deletion for the plugin. Init stores the device list. ConfirmDelete asks the user
 * whether to go on when any selected device still has RecvLog* files in its log directory. Deleted
 * removes each selected device's log directory and its settings file. Devices are selected by
 * matching their "Key" value against the given keys. Init must be called first, since both other
 * methods walk m_DeviceList. Failures are shown in message boxes and reported by returning false.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Collections.Specialized;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;
using System.Windows.Forms;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// デバイスリスト削除時のLMU固有の情報削除を行うための機能のクラス
    /// </summary>
    public class LMUDeviceDeleteHook : IDeviceDeleteHook
    {

        private LMUPlugin m_lmuPlugin = null;
        /// <summary>
        /// Set by Init; ConfirmDelete and Deleted both iterate it, so it must be set before they
        /// run.
        /// </summary>
        private List<Bean> m_DeviceList = null;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="lmuPlugin">LMUPluginのインスタンス</param>
        public LMUDeviceDeleteHook(LMUPlugin lmuPlugin)
        {
            m_lmuPlugin = lmuPlugin;
        }

        /// <summary>
        /// 初期化
        /// </summary>
        /// <param name="AppContext">アプリケーションの情報</param>
        /// <param name="DeviceList">対象デバイスリスト</param>
        public bool Init(Bean AppContext, List<Bean> DeviceList)
        {
            m_DeviceList = DeviceList;              
            return true;
        }

        /// <summary>
        /// 指定された機器情報の処理を続行するか問い合わせるための関数。
        /// </summary>
        /// <param name="Key">キーのリスト</param>
        /// <returns>指定された機器情報の処理の続行/中止</returns>
        public bool ConfirmDelete(StringCollection Key)
        {
            // 継続受信データがあるか下記ファイルが存在するかで判定
            // <<作業用フォルダ>>\LMU\下の<<指定のコード>>\RecvLog*
            bool isTarget = false;
            foreach (Bean device in m_DeviceList)
            {
                bool isTargetConnectInfo = false; ;
                // A device is selected when its Key string equals any entry of Key, compared
                // exactly and case-sensitively by ==.
                foreach (string key in Key)
                {
                    if(key == device.GetValueAsString("Key"))
                    {
                        isTargetConnectInfo = true;
                        break;
                    }
                }
                if (!isTargetConnectInfo)
                {
                    continue;
                }
                string machineDir = m_lmuPlugin.GetInternalLogSaveDirSub(device);
                // A selected device without a log directory has no logs to lose, so it is skipped
                // rather than ending the search.
                if (!System.IO.Directory.Exists(machineDir))
                {
                    continue;
                }
                string filename = "RecvLog*";
                string[] path = Directory.GetFiles(machineDir, filename, SearchOption.TopDirectoryOnly);
                // One matching file in any selected device is enough to ask the user, so the
                // search stops at the first.
                if (path.Length != 0)
                {
                    isTarget = true;
                    break;
                }
            }

            // When no selected device holds logs, deletion goes ahead without a prompt; this
            // includes an empty key list or device list.
            if (!isTarget)
            {
                return true;
            }

            // 作業フォルダにファイルが存在する機器がある場合
            DialogResult result = MessageBox.Show(                
                Message.DeleteHook_ConfirmDelete, 
                Application.ProductName, 
                MessageBoxButtons.YesNo, 
                MessageBoxIcon.Asterisk);

            // Yes lets the deletion continue, and No cancels it for the whole key list.
            if (result == DialogResult.Yes)
            {
                return true;
            }
            else
            {
                return false;
            }

        }

        /// <summary>
        /// 指定された機器固有の情報を削除するための関数。
        /// </summary>
        /// <param name="Key">キーのリスト</param>
        public bool Deleted(StringCollection Key)
        {
            //<<作業フォルダ>>\LMU\下の<<指定のコード>>ディレクトリを全削除
            //<<作業フォルダ>>\LMU\Settings\下の<<指定のコード>>プロファイル(.ini)があれば削除
            foreach (Bean device in m_DeviceList)
            {
                bool isTargetConnectInfo = false; ;
                foreach (string key in Key)
                {
                    device.GetValueAsString("Key");
                    if (key == device.GetValueAsString("Key"))
                    {
                        isTargetConnectInfo = true;
                        break;
                    }
                }
                if (!isTargetConnectInfo)
                {
                    continue;
                }
                // 継続ログ保存ディレクトリ削除
                string machineDir = m_lmuPlugin.GetInternalLogSaveDirSub(device);
                // The recursive delete removes the directory with everything under it; a directory
                // that is already gone is simply passed over.
                if (System.IO.Directory.Exists(machineDir))
                {
                    try
                    {
                        System.IO.Directory.Delete(machineDir, true);
                    }
                    catch (System.SystemException)
                    {
                        MessageBox.Show(Message.DeleteHook_Failed_Delete, 
                            Application.ProductName, 
                            MessageBoxButtons.OK, 
                            MessageBoxIcon.Exclamation);
                        // Returning here stops the loop, so earlier devices are already removed
                        // while later ones are left untouched.
                        return false;
                    }
                }

                // デバイスに対応した設定ファイル削除
                try
                {
                    // A missing file is not an error for File.Delete. A missing parent folder or
                    // an inaccessible file throws and is caught below.
                    File.Delete(m_lmuPlugin.GetInternalDeviceSettingFileName(device));
                }
                catch (System.SystemException)
                {
                    MessageBox.Show(Message.DeleteHook_Failed_Delete, 
                        Application.ProductName, 
                        MessageBoxButtons.OK, 
                        MessageBoxIcon.Exclamation);
                    return false;
                }
            }
            // True only when both steps succeeded for every selected device.
            return true;
        }
    }
}
