/*
 * Decides whether every device in a list has received logs. For each device it asks the plugin for
 * the device's log directory. It then requires that the directory exists and holds at least one
 * top-level file matching RecvLog*.
 */
using System.Collections.Generic;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using System.IO;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// ファイル出力開始時に、対象デバイスがLMU利用可能デバイスであるか否かを判定する機能のクラス
    /// </summary>
    public class IsTargetDeviceLMUViewer : IIsTargetDeviceHook
    {

        private LMUPlugin m_lmuPlugin = null;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="lmuPlugin">LMUPluginのインスタンス</param>
        public IsTargetDeviceLMUViewer(LMUPlugin lmuPlugin)
        {
            m_lmuPlugin = lmuPlugin;
        }

        /// <summary>
        /// 対象デバイスがLMU継続受信ログデータ保存ディレクトリ下にRecvLog○○開始のファイルが存在するか判定
        /// </summary>
        /// <param name="DeviceList">対象デバイスのBean構造情報</param>
        public bool IsTarget(List<Bean> DeviceList)
        {
            // All or nothing: the first device with no directory or no match ends the check with
            // false.
            foreach (Bean device in DeviceList)
            {
                string machineDir = m_lmuPlugin.GetInternalLogSaveDirSub(device);
                if (!System.IO.Directory.Exists(machineDir))
                {
                    return false;
                }
                string filename = "RecvLog*";
                string[] path = Directory.GetFiles(machineDir, filename, SearchOption.TopDirectoryOnly);
                if (path.Length == 0)
                {
                    return false;
                }
            }

            // Reached when each device passed, and also when the list is empty.
            return true;
        }

    }
}
