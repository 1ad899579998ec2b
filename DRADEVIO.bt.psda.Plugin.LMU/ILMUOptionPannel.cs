/*
 * Contract for LMU option panels: attach to an LMUOption parent, validate settings, and save them
 * to file.
 */
using DRADEVIO.bt.psda.Plugin;
using System.Windows.Forms;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    public interface ILMUOptionPannel
    {
        void SetParent(LMUOption lmuOption);

        bool CheckSettings();

        // 設定ファイルを保存したいときに呼ばれる
        void DoSaveSettingsToFile();
    }
}
