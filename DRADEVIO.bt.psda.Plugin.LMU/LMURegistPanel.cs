/*
 * Reads and writes a device's job-log settings (whether logs are collected, the action taken when
 * the device's HDD is full, and a non-support exclusion flag) using one of two back ends. The back
 * end is chosen per device by matching its sysObjectID against patterns in SrchMIB.conf. On Load
 * the panel fetches the current settings into its radio buttons and check boxes and, on the
 * OpenAPI path, takes a snapshot of them. UpdateTargetData later sends only what changed and
 * copies credentials into the Bean. The OpenAPI path authenticates, then runs BackgroundWorkers
 * while the UI thread pumps messages and polls shared completion flags to drive a Progress window.
 * The TCP path calls KMComFulWrapper directly and hands its errors to the host through
 * GetErrorMessage and GetErrorControl.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.IO;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Plugin.LMU.OpenAPI;


namespace DRADEVIO.bt.psda.Plugin.LMU
{
    public partial class LMURegistPanel : UserControl, Core.PluginAppInterface.pluginInterface.IDeviceRegistPanel
    {
        /// <summary>
        /// Numbers appended in parentheses to failure messages that share one text, so the cases
        /// stay distinguishable; e.g. an InvalidSolutionKey failure shows the generic text followed
        /// by " (20000)".
        /// </summary>
        private const int ERRCODE_DISP_INVALID_SOLUTIONKEY = 20000;
        private const int ERRCODE_DISP_EXIST_BLACKLIST = 20001;
        private const int ERRCODE_DISP_HDD_NOT_INSTALLED = 20002;

        #region 属性のget/set
        /// <summary>
        /// Error text for the host dialog, set only by FuncTcpEnd and reset to null at the start of
        /// each FuncTcpEnd call; the OpenAPI path shows message boxes instead and never writes it.
        /// </summary>
        private String m_sErrMsg;
        /// <summary>
        /// エラー対象
        /// </summary>
        private Control m_ErrControl;

        /// <summary>
        /// LMUPlugin取得、設定
        /// </summary>
        private LMUPlugin m_lmuPlugin;

        /// <summary>
        /// Device record given by SetTargetData; Load, AuthProcOpenAPI and the non-support flag
        /// writes read it, so it must be set before the panel loads.
        /// </summary>
        private Bean m_target;

        /// <summary>
        /// KMComFulWrapperを初期化済みか否かを表す値を取得・設定
        /// </summary>
        private bool m_bInitKMComFulWrapper;

        /// <summary>
        /// 出力不能時の処理の内容
        /// </summary>
        private int m_nOperation;

        /// <summary>
        /// 本パネルが選択されているか
        /// </summary>
        private bool m_bSelected;

        /// <summary>
        /// 本パネルが1度でも選択されたかどうか
        /// </summary>
        private bool m_bOnce;

        /// <summary>
        /// TCP path only: true when the wrapper reported a saved password, meaning m_sAdminPass
        /// still has to be written into the Bean; it is cleared after each write, so the copy
        /// happens once.
        /// </summary>
        private bool m_bUpdatePassword;
        /// <summary>
        /// Whether the administrator password is to be kept; AuthProcOpenAPI resets it to false on
        /// entry and fills it from the Bean or the dialog only after authentication succeeds.
        /// </summary>
        private bool m_bAdminPassSaved;
        /// <summary>
        /// Administrator password in effect after the last successful authentication or TCP read;
        /// empty until then.
        /// </summary>
        private String m_sAdminPass;

        /// <summary>
        /// One-shot requests for UpdatePassOpenAPIDev, copied from the matching saved flags after a
        /// successful OpenAPI read or write and cleared once written; a password the user chose not
        /// to save therefore never arms them.
        /// </summary>
        private bool m_bUpdateAdminPass;
        private bool m_bUpdateOpenApiPass;

        // OKしっぱなしデフォルト値保存エリア
        private ControlState m_ctrlDef;

        // OpenAPIAuthウィンドウからの戻り値
        private String m_sOpenAPILoginName;
        /// <summary>
        /// Password paired with m_sOpenAPILoginName; set only after authentication succeeds and
        /// packed into each worker's argument.
        /// </summary>
        private String m_sOpenAPIPass;
        private bool m_bOpenAPIPassSaved;

        /// <summary>
        /// Parent form captured at Load; its handle is disabled while the Progress window is shown
        /// and is passed as owner to the TCP wrapper calls, so UpdateTargetData relies on Load
        /// having run first.
        /// </summary>
        private Form m_formPar;
        /// <summary>
        /// OpenAPI session configured by SetMfpInfo and Initialize inside AuthProcOpenAPI and then
        /// used from the worker threads for every device request.
        /// </summary>
        private JobLogManager m_JobLogMng;
        /// <summary>
        /// Progress window, newly created in Load and in UpdateTargetData; it is also the owner of
        /// the authentication dialogs.
        /// </summary>
        private Progress m_prog;
        /// <summary>
        /// Set to false before each RunWorkerAsync and set to true by the matching
        /// RunWorkerCompleted handler; every polling loop spins until it turns true.
        /// </summary>
        private bool m_bCompleteTh;
        /// <summary>
        /// Raised by a ProgressChanged handler and cleared by the polling loop after it moves the
        /// bar; if several reports arrive between two polls, only the last m_nCompletePer is seen.
        /// </summary>
        private bool m_bCompleteOneTh;
        private int m_nCompletePer;
        /// <summary>
        /// Result of the last bgWkTestAuth run, read by the authentication loop once m_bCompleteTh
        /// is true.
        /// </summary>
        private LogManageErrorCode m_LmuErrCodeTh;
        private bool m_bSuccessTh;
        /// <summary>
        /// Output operation read by bgWkGetDevInfo: 1 selects Overwrite and 2 selects Stop in
        /// GetDevProcOpenAPI. The TCP wrapper uses 0 and 1 for the same two choices.
        /// </summary>
        private int m_nOperationTh;
        /// <summary>
        /// True only when the job application is installed and listed and the device's update flag
        /// is on.
        /// </summary>
        private bool m_bLogRecvEnabledTh;
        /// <summary>
        /// Radio states copied on the UI thread by SetDevProcOpenAPI, so bgWkSetDevInfo_DoWork
        /// never has to read controls from its worker thread.
        /// </summary>
        private bool m_bRadioOverwriteTh;
        private bool m_bRadioStopTh;
        private bool m_bRadioEnableTh;
        private bool m_bRadioDisableTh;
        /// <summary>
        /// Progress steps in tens: index i is i*10 percent, so m_nAryProgPer[4] is 40 and
        /// m_nAryProgPer[10] is 100.
        /// </summary>
        private int[] m_nAryProgPer = new int[] { 0, 10, 20, 30, 40, 50, 60, 70, 80, 90, 100 };
        /// <summary>
        /// Detailed failure reason set by AuthProcOpenAPI or a worker and turned into message text
        /// by Load or UpdateTargetData; FuncOpenAPIStart, FuncOpenAPIEnd and both device workers
        /// reset it to None first, so a reason from an earlier run is not shown again.
        /// </summary>
        private THREAD_ERR m_eErrCodeThrd = THREAD_ERR.None;
        /// <summary>
        /// None means no specific reason, and the generic message is used. HddNotInstalled has its
        /// own text only in UpdateTargetData; Load's switch sends it to the default case.
        /// </summary>
        public enum THREAD_ERR
        {
            JobLogCreating = 0,
            InvalidJobLogVersion = 1,
            InvalidFuncVer = 2,
            InvalidSolutionKey = 3,
            ExistBlackList = 4,
            HddNotInstalled = 5,
            None = 6
        }
        #endregion

        #region DLLインポート
        /// <summary>
        /// ユーザからの入力受付を可能又は不可にすることをシステムに指示
        /// </summary>
        /// <param name="Handle">入力を可能または不可にするウィンドウのハンドル</param>
        /// <param name="bEnable">入力を可能にするかどうか</param>
        /// <returns>規定</returns>
        private static bool EnableWindow(IntPtr Handle, bool bEnable)
        {
            // Managed body (user32 is not there under Mono); returns whether the window was
            // disabled before, as the Windows function does.
            Control control = Control.FromHandle(Handle);
            // Control.FromHandle resolves only windows created by WinForms in this process; any
            // other handle returns false and nothing is changed.
            if (control == null)
            {
                return false;
            }
            bool bWasDisabled = !control.Enabled;
            control.Enabled = bEnable;
            return bWasDisabled;
        }

        #endregion
        #region コンストラクタ
        /// <summary>
        /// Starts with no operation read (m_nOperation -1), a fresh JobLogManager and an empty
        /// ControlState; the controls exist only after the final InitializeComponent call.
        /// </summary>
        public LMURegistPanel(LMUPlugin lmuPlugin)
        {
            m_lmuPlugin = lmuPlugin;
            m_bInitKMComFulWrapper = false;
            m_nOperation = -1;
            m_bOnce = false;
            m_bSelected = false;
            m_bUpdatePassword = false;
            m_bUpdateAdminPass = false;
            m_bUpdateOpenApiPass = false;
            m_formPar = null;
            m_prog = null;
            m_JobLogMng = new JobLogManager();
            m_ctrlDef = new ControlState();
            m_bCompleteTh = false;
            m_bCompleteOneTh = false;
            m_LmuErrCodeTh = LogManageErrorCode.Success;
            m_bSuccessTh = false;
            m_nOperationTh = 0;
            m_bLogRecvEnabledTh = false;
            m_bRadioOverwriteTh = false;
            m_bRadioStopTh = false;
            m_bRadioEnableTh = false;
            m_bRadioDisableTh = false;

            InitializeComponent();
        }
        #endregion

        #region Bean設定
        /// <summary>
        /// Only stores the reference. The panel later reads and writes this same Bean, so this must
        /// be called before Load.
        /// </summary>
        public void SetTargetData(Bean target)
        {
            m_target = target;
        }
        #endregion

        #region Loadイベント発生時処理
        /// <summary>
        /// パネルがロードされたとき
        /// </summary>
        private void LMURegistPanel_Load(object sender, EventArgs e)
        {
            m_formPar = this.ParentForm;
            // The target check box stays locked until the settings are known. The OpenAPI branch
            // unlocks it only if Enable ends up checked; the TCP branch unlocks it through
            // radioButtonEnable_CheckedChanged.
            checkBoxTarget.Enabled = false;

            //-- OpenAPI通信
            if (IsOpenAPIDev(m_target))
            {
                //-- Progress
                m_prog = new Progress();

                //-- 入力受付を不可に設定
                EnableWindow(m_formPar.Handle, false);

                //-- Progress
                m_prog.SetPos(m_nAryProgPer[0]);
                // Showing the window with the parent as owner and refreshing both lets them paint
                // before the blocking calls that follow.
                m_prog.Show(m_formPar);
                m_prog.Refresh();
                m_formPar.Refresh();

                //-- 未サポートコンテンツの除外設定を取得
                checkBoxNonSupport.Checked = m_lmuPlugin.GetSaveJobLogFlag(m_target);

                //-- OpenAPI通信でログ蓄積の有効/無効などを取得、監視先管理テーブルからパスワードを取得
                bool bSuccess = FuncOpenAPIStart();
                // Runs whether or not the fetch succeeded, so the bar always reaches 100 before it
                // closes. A cancel in an authentication dialog makes FuncOpenAPIStart return true,
                // so no error dialog appears for it.
                m_prog.MoveSmooth(m_nAryProgPer[10]);
                if (!bSuccess)
                {
                    // A recorded reason picks the text; the solution-key and blacklist cases share
                    // the generic text and add their code, e.g. "... (20001)" for a blacklist
                    // problem.
                    if (m_eErrCodeThrd != THREAD_ERR.None)
                    {
                        String strErrMsg = String.Empty;
                        String strErrCode = String.Empty;
                        switch (m_eErrCodeThrd)
                        {
                            case THREAD_ERR.InvalidJobLogVersion:   //ログバージョン不一致
                                strErrMsg = Message.V12_RegistPanel_Invalid_JobLogVersion;
                                break;
                            case THREAD_ERR.JobLogCreating:         //ログファイル生成中
                                strErrMsg = Message.V122_RegistPanel_JobLogCreating;
                                break;
                            case THREAD_ERR.InvalidFuncVer:         //機能バージョン不足
                                strErrMsg = Message.V122_RegistPanel_InvalidMfp;
                                break;
                            case THREAD_ERR.InvalidSolutionKey:     //ソリューションキー不正
                                strErrMsg = Message.V12_RegistPanel_FailedGetSetting;
                                strErrCode = String.Format(" ({0})", ERRCODE_DISP_INVALID_SOLUTIONKEY);
                                strErrMsg += strErrCode;
                                break;
                            case THREAD_ERR.ExistBlackList:         //ブラックリスト問題あり
                                strErrMsg = Message.V12_RegistPanel_FailedGetSetting;
                                strErrCode = String.Format(" ({0})", ERRCODE_DISP_EXIST_BLACKLIST);
                                strErrMsg += strErrCode;
                                break;
                            default:
                                strErrMsg = Message.V12_RegistPanel_FailedGetSetting;
                                break;
                        }
                        MessageBox.Show(strErrMsg, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    }
                    else
                    {
                        MessageBox.Show(Message.V12_RegistPanel_FailedGetSetting,
                                        Application.ProductName,
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Exclamation);
                    }
                }

                //-- 対象機器チェック状態を取得
                checkBoxTarget.Checked = m_target.GetValueAsBoolean("IsLMUTargetDevice");

                //-- 対象機器チェックボックスを操作可能かを設定
                checkBoxTarget.Enabled = radioButtonEnable.Checked;

                // The parent is re-enabled and the progress closed on success and failure alike.
                // The snapshot that follows is taken only after every control is filled, so
                // FuncOpenAPIEnd can detect what the user changed and ReturnControlDefault can
                // undo a failed save.
                EnableWindow(m_formPar.Handle, true);
                m_prog.Close();

                //-- dockCtrlのキャンセル、OKボタンで変更有/無判断用にコントロールの状態を保存
                SaveControlDefault();
            }
            else
            {
                //-- ログを蓄積するを初期値にする
                radioButtonEnable.Enabled = true;
                // TCP devices always start with logging enabled. Checking Enable raises
                // radioButtonEnable_CheckedChanged, which clears Disable and unlocks the target
                // check box; Disable is then locked so it cannot be chosen.
                radioButtonEnable.Checked = true;
                radioButtonDisable.Checked = false;
                radioButtonDisable.Enabled = false;

                //-- TD.20945.V5.0.Txxxx
                // ログ転送対象決定用に状態を保持 2015/04/22
                checkBoxTarget.Checked = m_target.GetValueAsBoolean("IsLMUTargetDevice");
                checkBoxNonSupport.Checked = false;
                checkBoxNonSupport.Enabled = false; //V14より未サポートコンテンツの除外非対応

                //-- OpenAPI以外なら従来の（TCP通信版）FuncStart処理
                FuncTcpStart();
            }

            //-- 本パネルが一度でも選択されたか
            m_bOnce = true;
        }
        #endregion

        #region 更新処理
        /// <summary>
        /// ダイアログのOKボタンが押された時
        /// </summary>
        public bool UpdateTargetData(Bean target, bool isClosing)
        {
            //OpenAPI通信
            if (IsOpenAPIDev(target))
            {
                //-- Progress
                m_prog = new Progress();

                // bCancel reports a cancel in an authentication dialog; it suppresses the error
                // message below, but the controls are still reverted.
                bool bResult = false;
                bool bCancel = false;
                bResult = FuncOpenAPIEnd(target, isClosing, ref bCancel);
                m_prog.MoveSmooth(m_nAryProgPer[10]);
                if (!bResult)
                {
                    // Any failure restores the controls saved at Load, so the panel shows the
                    // device's last known state rather than the rejected edits.
                    ReturnControlDefault();
                    if (!bCancel)
                    {
                        if (m_eErrCodeThrd != THREAD_ERR.None)
                        {
                            String strErrMsg = String.Empty;
                            String strErrCode = String.Empty;
                            switch (m_eErrCodeThrd)
                            {
                                case THREAD_ERR.InvalidJobLogVersion:   //ログバージョン不一致
                                    strErrMsg = Message.V12_RegistPanel_Invalid_JobLogVersion;
                                    break;
                                case THREAD_ERR.JobLogCreating:         //ログファイル生成中
                                    strErrMsg = Message.V122_RegistPanel_JobLogCreating;
                                    break;
                                case THREAD_ERR.InvalidFuncVer:         //機能バージョン不足
                                    strErrMsg = Message.V122_RegistPanel_InvalidMfp;
                                    break;
                                case THREAD_ERR.InvalidSolutionKey:     //ソリューションキー不正
                                    strErrMsg = Message.V12_RegistPanel_FailedSetting;
                                    strErrCode = String.Format(" ({0})", ERRCODE_DISP_INVALID_SOLUTIONKEY);
                                    strErrMsg += strErrCode;
                                    break;
                                case THREAD_ERR.ExistBlackList:         //ブラックリスト問題あり
                                    strErrMsg = Message.V12_RegistPanel_FailedSetting;
                                    strErrCode = String.Format(" ({0})", ERRCODE_DISP_EXIST_BLACKLIST);
                                    strErrMsg += strErrCode;
                                    break;
                                // HddNotInstalled is named only here; it reuses the
                                // unsupported-device text and appends " (20002)".
                                case THREAD_ERR.HddNotInstalled:        //HDD未搭載
                                    strErrMsg = Message.V122_RegistPanel_InvalidMfp;
                                    strErrCode = String.Format(" ({0})", ERRCODE_DISP_HDD_NOT_INSTALLED);
                                    strErrMsg += strErrCode;
                                    break;
                                default:
                                    strErrMsg = Message.V12_RegistPanel_FailedSetting;
                                    break;
                            }
                            MessageBox.Show(strErrMsg,
                                        Application.ProductName,
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Exclamation);
                        }
                        else
                        {
                            MessageBox.Show(Message.V12_RegistPanel_FailedSetting,
                                        Application.ProductName,
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Exclamation);
                        }
                    }
                }

                // Always runs, including when FuncOpenAPIEnd returned before disabling the form;
                // enabling an already enabled form changes nothing.
                EnableWindow(m_formPar.Handle, true);
                m_prog.Close();

                return bResult;
            }
            else
            {
                // TCP devices report failures through GetErrorMessage and GetErrorControl instead
                // of a message box.
                return FuncTcpEnd(target, isClosing);
            }
        }
        #endregion

        #region OpenAPIでの情報取得
        /// <summary>
        /// OpenAPI通信で情報を取得（FuncStart）
        /// </summary>
        /// <returns>取得情報の成功/失敗</returns>
        private bool FuncOpenAPIStart()
        {
            bool bCancel = false;

            //-- Proc_1
            m_prog.MoveSmooth(m_nAryProgPer[1]);
            m_eErrCodeThrd = THREAD_ERR.None;
            // On an authentication failure the cancel flag becomes the return value: a user cancel
            // counts as success, so Load shows nothing, while a connection or credential failure
            // returns false.
            if (!AuthProcOpenAPI(ref bCancel))
            {
                // -ここを通った時点で、SSL通信失敗or認証失敗（認証拒否はbCancel=true）
                return bCancel;
            }

            //-- Proc_4/5
            m_prog.MoveSmooth(m_nAryProgPer[4]);
            // Fills the radio buttons from the device; on failure they are left as they were and
            // the caller shows the error.
            if (!GetDevProcOpenAPI())
            {
                return false;
            }

            //-- 管理者パスワード情報の更新
            m_bUpdateAdminPass = m_bAdminPassSaved;

            //-- OpenAPIパスワード情報の更新
            m_bUpdateOpenApiPass = m_bOpenAPIPassSaved;

            return true;
        }

        /// <summary>
        /// OpenAPI通信で情報を取得（FuncEnd）
        /// </summary>
        /// <returns>情報設定の成功/失敗</returns>
        private bool FuncOpenAPIEnd(Bean target, bool isClosing, ref bool bCancel)
        {
            //-- 閉じる時
            m_eErrCodeThrd = THREAD_ERR.None;
            // Called without closing, nothing is sent to the device: only the credentials gathered
            // at Load are copied into the Bean, and the call succeeds.
            if (!isClosing)
            {
                UpdatePassOpenAPIDev(target);
                return true;
            }

            //-- 本パネルが一度以上選択された時
            if (!m_bOnce)
            {
                // m_bOnce is false if Load never ran or an earlier save already completed, so
                // repeated calls after a successful save do nothing.
                return true;
            }

            // 対象機器にチェック
            target.SetValue("IsLMUTargetDevice", checkBoxTarget.Checked);
            // Pending credentials are copied before the change check, so they reach the Bean even
            // when nothing else changed.
            UpdatePassOpenAPIDev(target);

            // キャンセル、OKボタンで変更有/無判定
            if ((m_ctrlDef.Get(ControlState.INDEX.rdoOver) == radioButtonOverwrite.Checked)
                 && (m_ctrlDef.Get(ControlState.INDEX.rdoStop) == radioButtonStop.Checked)
                 && (m_ctrlDef.Get(ControlState.INDEX.rdoEnable) == radioButtonEnable.Checked)
                 && (m_ctrlDef.Get(ControlState.INDEX.rdoDisable) == radioButtonDisable.Checked))
            {
                // With all four radio buttons as loaded, the device is not contacted: only the
                // non-support flag is written if it changed, then the Bean is stored. Toggling
                // just that check box, for example, takes this branch.
                if (checkBoxNonSupport.Checked != m_ctrlDef.Get(ControlState.INDEX.chkNonSup))
                {
                    string sWrite = checkBoxNonSupport.Checked ? "true" : "false";
                    if (!m_lmuPlugin.SetSaveJobLogFlag(m_target, sWrite))
                    {
                        return false;
                    }
                }

                m_lmuPlugin.SetDeviceInfo(target);
                // Clearing m_bOnce makes later calls stop at the m_bOnce check until the panel
                // loads again.
                m_bOnce = false;
                return true;
            }

            //-- Progress
            EnableWindow(m_formPar.Handle, false);
            m_prog.Show(m_formPar);
            m_prog.Refresh();
            m_formPar.Refresh();

            //-- Proc_1
            m_prog.MoveSmooth(m_nAryProgPer[1]);
            // Authentication runs again on save, starting from the credentials in m_target; the
            // dialogs appear only where no password is saved or one is rejected.
            if (!AuthProcOpenAPI(ref bCancel))
            {
                // -ここを通った時点で、SSL通信失敗or認証失敗（認証拒否はbCancel=true）
                return false;
            }

            //-- Proc_4/5
            m_prog.MoveSmooth(m_nAryProgPer[4]);
            // The worker compares the radio snapshot with the ControlState saved at Load, so only
            // buttons that changed trigger device actions.
            if (!SetDevProcOpenAPI())
            {
                return false;
            }

            // 未サポートコンテンツの除外設定書き込み
            m_prog.MoveSmooth(m_nAryProgPer[9]);
            // Written after the device settings, so a failure here returns false after the device
            // write has already happened, and UpdateTargetData then reverts the controls.
            if (checkBoxNonSupport.Checked != m_ctrlDef.Get(ControlState.INDEX.chkNonSup))
            {
                string sWrite = checkBoxNonSupport.Checked ? "true" : "false";
                if (!m_lmuPlugin.SetSaveJobLogFlag(m_target, sWrite))
                {
                    return false;
                }
            }

            //-- 管理者パスワード情報の更新
            m_bUpdateAdminPass = m_bAdminPassSaved;

            //-- OpenAPIパスワード情報の更新
            m_bUpdateOpenApiPass = m_bOpenAPIPassSaved;

            // Copied again because the second authentication may have produced new credentials,
            // and the update flags were re-armed just above.
            UpdatePassOpenAPIDev(target);
            m_lmuPlugin.SetDeviceInfo(target);

            m_bOnce = false;
            return true;
        }

        /// <summary>
        /// OpenAPI通信でデバイス情報を取得するProc処理
        /// <para> OpenAPIログインのみで実施可能なデバイス情報取得処理を実行 </para>
        /// <para> デバイス情報の取得、コントロールに反映 </para>
        /// </summary>
        /// <returns>OpenAPI通信での情報取得の成功時はtrue、失敗時はfalse</returns>
        private bool GetDevProcOpenAPI()
        {
            m_bCompleteTh = false;

            //-- background_1
            PackPassword pack = new PackPassword();
            pack.Set(m_sOpenAPILoginName, m_sOpenAPIPass, m_sAdminPass);
            // Runs asynchronously and is then polled. The loop pumps messages with DoEvents so
            // RunWorkerCompleted and ProgressChanged, which are raised on the UI thread, can run;
            // without the pumping m_bCompleteTh would never become true.
            bgWkGetDevInfo.RunWorkerAsync(pack);
            int nPos = 0;
            int nCounter = 0;
            int nNext = m_nAryProgPer[7];
            while (!m_bCompleteTh)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(50);

                nCounter++;
                // About every 500 ms (10 polls of 50 ms) the bar moves up by one, capped at nNext.
                // E.g. starting at 40 with a cap of 70, after 15 s it reads 70 and stays there
                // until the worker reports.
                if (nCounter == 10)
                {
                    nPos = m_prog.GetPos();
                    nPos = Math.Min(nPos + 1, nNext);
                    m_prog.SetPos(nPos);
                    nCounter = 0;
                }
                // The worker's single report makes the bar glide to 70 whatever value it carried,
                // and the cap rises to 90 for the rest of the run.
                if (m_bCompleteOneTh)
                {
                    m_prog.MoveSmooth(m_nAryProgPer[7]);
                    m_bCompleteOneTh = false;
                    nNext = m_nAryProgPer[9];
                }
            }
            if (!m_bSuccessTh)
            {
                return false;
            }

            //-- Proc_9
            m_prog.MoveSmooth(m_nAryProgPer[9]);
            // The device encodes Overwrite as 1 and Stop as 2; any other value leaves both radio
            // buttons unchanged.
            if (m_nOperationTh == 1)
            {
                radioButtonOverwrite.Checked = true;
            }
            else if (m_nOperationTh == 2)
            {
                radioButtonStop.Checked = true;
            }

            // The target check box is usable only while logging is enabled, the same rule the
            // radio handlers keep.
            if (m_bLogRecvEnabledTh)
            {
                radioButtonEnable.Checked = true;
                checkBoxTarget.Enabled = true;
            }
            else
            {
                radioButtonDisable.Checked = true;
                checkBoxTarget.Enabled = false;
            }

            return true;
        }

        /// <summary>
        /// OpenAPI通信でデバイス情報を設定するProc処理
        /// <para> OpenAPIログインのみで実施可能なデバイス情報設定処理を実行 </para>
        /// </summary>
        /// <returns>OpenAPI通信での情報設定の成功時はtrue、失敗時はfalse</returns>
        private bool SetDevProcOpenAPI()
        {
            //-- background_2
            PackPassword pack = new PackPassword();
            pack.Set(m_sOpenAPILoginName, m_sOpenAPIPass, m_sAdminPass);

            //--- スレッドに渡すデータ（情報取得処理の後にコントロールの状態が変わることがあるため）
            m_bRadioOverwriteTh = radioButtonOverwrite.Checked;
            m_bRadioStopTh = radioButtonStop.Checked;
            m_bRadioEnableTh = radioButtonEnable.Checked;
            m_bRadioDisableTh = radioButtonDisable.Checked;

            //---
            m_bCompleteTh = false;
            // Uses the same polling scheme as GetDevProcOpenAPI, starting with a cap of 50.
            bgWkSetDevInfo.RunWorkerAsync(pack);
            int nPos = 0;
            int nCounter = 0;
            int nNext = m_nAryProgPer[5];
            while (!m_bCompleteTh)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(50);

                nCounter++;
                if (nCounter == 10)
                {
                    nPos = m_prog.GetPos();
                    nPos = Math.Min(nPos + 1, nNext);
                    m_prog.SetPos(nPos);
                    nCounter = 0;
                }
                // The worker reports 50, 60, 70 and 80. Each report moves the bar to that value
                // and sets the cap ten above it; e.g. after 60 the bar may creep to 70 while the
                // application is being set.
                if (m_bCompleteOneTh)
                {
                    m_prog.MoveSmooth(m_nCompletePer);
                    m_bCompleteOneTh = false;
                    nNext = m_nCompletePer + 10;
                }
            }
            if (!m_bSuccessTh)
            {
                return false;
            }

            return true;
        }

        private void UpdatePassOpenAPIDev(Bean target)
        {
            // Credentials are written only when the matching one-shot flag is set, and the flag is
            // then cleared, so a second call adds nothing; the OpenAPI sub-Bean is read, edited
            // and stored back under the same key.
            Bean stOpenApi = target.GetValueAsBean("OpenAPI");

            //-- 管理者パスワード情報の更新
            if (m_bUpdateAdminPass)
            {
                target.SetValue("AdministratorPassword", m_sAdminPass);
                target.SetValue("IsAdminPasswordSaved", m_bAdminPassSaved);
                m_bUpdateAdminPass = false;
            }

            //-- OpenAPIパスワード情報の更新
            if (m_bUpdateOpenApiPass)
            {
                stOpenApi.SetValue("OpenApiLoginName", m_sOpenAPILoginName);
                stOpenApi.SetValue("OpenApiPassword", m_sOpenAPIPass);
                stOpenApi.SetValue("IsOpenApiPasswordSaved", m_bOpenAPIPassSaved);
                m_bUpdateOpenApiPass = false;
            }

            // OpenAPIのBeanページ情報更新
            target.SetValue("OpenAPI", stOpenApi);
        }
        #endregion

        #region ダイアログ制御
        /// <summary>
        /// ダイアログクローズ時、コントロールを開いた時の状態に戻す
        /// </summary>
        private void ReturnControlDefault()
        {
            // Restores the radio states, the enabled state of Disable and the enabled state of the
            // target check box from the Load snapshot; the check marks of the two check boxes stay
            // as the user left them.
            radioButtonOverwrite.Checked = m_ctrlDef.Get(ControlState.INDEX.rdoOver);
            radioButtonStop.Checked = m_ctrlDef.Get(ControlState.INDEX.rdoStop);
            radioButtonEnable.Checked = m_ctrlDef.Get(ControlState.INDEX.rdoEnable);
            radioButtonDisable.Checked = m_ctrlDef.Get(ControlState.INDEX.rdoDisable);
            radioButtonDisable.Enabled = m_ctrlDef.Get(ControlState.INDEX.rdoDisableUse);
            checkBoxTarget.Enabled = m_ctrlDef.Get(ControlState.INDEX.chkTargetUse);
        }

        /// <summary>
        /// ダイアログクローズ時、コントロールの状態を保存する
        /// </summary>
        private void SaveControlDefault()
        {
            // Captures nine values. Only the OpenAPI Load path calls it, so on TCP devices the
            // snapshot is never filled from the controls; bgWkSetDevInfo_DoWork also reads it from
            // its worker thread during a save.
            m_ctrlDef.Set(ControlState.INDEX.rdoOver, radioButtonOverwrite.Checked);
            m_ctrlDef.Set(ControlState.INDEX.rdoStop, radioButtonStop.Checked);
            m_ctrlDef.Set(ControlState.INDEX.rdoEnable, radioButtonEnable.Checked);
            m_ctrlDef.Set(ControlState.INDEX.rdoDisable, radioButtonDisable.Checked);
            m_ctrlDef.Set(ControlState.INDEX.rdoDisableUse, radioButtonDisable.Enabled);
            m_ctrlDef.Set(ControlState.INDEX.chkTarget, checkBoxTarget.Checked);
            m_ctrlDef.Set(ControlState.INDEX.chkTargetUse, checkBoxTarget.Enabled);
            m_ctrlDef.Set(ControlState.INDEX.chkNonSup, checkBoxNonSupport.Checked);
            m_ctrlDef.Set(ControlState.INDEX.chkNonSupUse, checkBoxNonSupport.Enabled);
        }
        #endregion

        #region 認証関連
        /// <summary>
        /// OpenAPI通信で認証処理を行う
        /// ローカルログイン時は管理者パスワード認証要求
        /// ドメイン／ネットワークログイン時はOpenAPIログイン情報認証要求
        /// </summary>
        /// <param name="bCancel">パスワードを入力しキャンセルを押したとき</param>
        /// <returns>認証の成功/失敗</returns>
        private bool AuthProcOpenAPI(ref bool bCancel)
        {
            //-- パス情報初期化
            m_bAdminPassSaved = false;
            // All outputs are cleared first, so after any failure the fields hold empty values
            // rather than the previous run's credentials.
            m_sAdminPass = "";
            m_bOpenAPIPassSaved = false;
            m_sOpenAPILoginName = "";
            m_sOpenAPIPass = "";
            bCancel = false;

            //-- 監視先管理テーブル取得
            String sRegName = m_target.GetValueAsString("RegistrationName");
            String sSysName = m_target.GetValueAsString("sysName");
            String sModelName = m_target.GetValueAsString("ModelName");
            String sHostAddr = m_target.GetValueAsString("HostAddress");

            //-- 管理者パスワードはそのまま使用
            String sAdminPass = m_target.GetValueAsString("AdministratorPassword");
            // Administrator credentials come straight from the Bean; a saved password skips the
            // first prompt.
            bool bAdminPassSaved = m_target.GetValueAsBoolean("IsAdminPasswordSaved");

            //-- OpenAPIログイン情報テーブル取得
            Bean stOpenApi = m_target.GetValueAsBean("OpenAPI");
            bool bOpenApiPassSaved = stOpenApi.GetValueAsBoolean("IsOpenApiPasswordSaved");
            String sOpenApiPass = stOpenApi.GetValueAsString("OpenApiPassword");
            StringBuilder builOpenApiPass = new StringBuilder(sOpenApiPass, 1024);
            String sOpenApiLoginName = stOpenApi.GetValueAsString("OpenApiLoginName");
            bool bSslOn = stOpenApi.GetValueAsBoolean("SslOn");
            int nOpenApiPort = stOpenApi.GetValueAsInteger("OpenApiPort");
            int nOpenApiSslPort = stOpenApi.GetValueAsInteger("OpenApiSslPort");

            //-- タイムアウト設定取得
            int nTimeout = this.GetTimeout() * 1000;
            // Both ini values are in seconds; e.g. the defaults 20 and 30 become 20000 and 30000
            // ms.
            int nTimeoutDevCap = this.GetTimeoutDevCap() * 1000;

            //-- SSL設定取得、SSL通信有効/無効チェック
            int nReportedNonSslPort = 0;
            int nReportedSslPort = 0;
            bool bUseSsl = false;
            int nUseOpenApiPort = 0;
            bool bLogVerUpMfp = false;
            // If the device answers the config query, its reported SSL setting picks the port and
            // the plain-port fallback is turned off. Otherwise SSL on the Bean's SSL port is
            // forced, and bLogVerUpMfp allows one retry on the plain port if that port is not
            // listening.
            if (m_JobLogMng.GetOpenApiConfig(sHostAddr, nTimeoutDevCap, ref bUseSsl, ref nReportedNonSslPort, ref nReportedSslPort))
            {
                // -LogVersionUP機の対象ポート選択処理
                nUseOpenApiPort = (!bUseSsl) ? nReportedNonSslPort : nReportedSslPort;
                bLogVerUpMfp = false;
            }
            else
            {
                // -LogVersionUP機以外
                bUseSsl = true;
                nUseOpenApiPort = nOpenApiSslPort;
                bLogVerUpMfp = true;
            }

            //-- OpenAPIログインクラスにMFP情報を設定
            m_prog.MoveSmooth(m_nAryProgPer[2]);
            if (!m_JobLogMng.SetMfpInfo(sHostAddr, nUseOpenApiPort, bUseSsl, nTimeout))
            {
                return false;
            }

            //-- 初期化
            LogManageErrorCode eOutError = m_JobLogMng.Initialize();
            // Failures up to here leave bCancel false, so the caller shows an error; only
            // InvalidFuncVer from Initialize records a specific reason.
            if (eOutError != LogManageErrorCode.Success)
            {
                // 不明なエラーはここでは扱わない
                if (eOutError == LogManageErrorCode.InvalidFuncVer)
                {
                    m_eErrCodeThrd = THREAD_ERR.InvalidFuncVer;
                }

                return false;
            }

            //-- 管理者パスワード認証回数
            //-- OpenAPIパスワード認証回数
            int nRetryAdminPass = 0;
            int nRetryOpenApiPass = 0;

            // Without a saved password the administrator dialog appears before any request; a
            // cancel there returns false with bCancel set to true.
            if (!bAdminPassSaved)
            {
                //--　管理者パスワード認証要求
                String sLoginName = "";
                bCancel = false;
                
                if (!OpenAuthWindow(0, sRegName, sModelName, sHostAddr, sSysName, ref sAdminPass, ref bAdminPassSaved, ref sLoginName, ref bCancel))
                {
                    return false;
                }
                
                m_formPar.Refresh();
                m_prog.Refresh();
            }
            // Attempt counters: the administrator count becomes 1 once a password exists, and the
            // OpenAPI count starts at 1 only if that password was saved. They decide when the
            // incorrect-password message shows and when retries stop at 2.
            nRetryAdminPass++;
            if (bOpenApiPassSaved)
            {
                nRetryOpenApiPass++;
            }

            PackPassword pack = new PackPassword();
            bool bAuthEnd = false;
            // Each pass runs bgWkTestAuth with the current credentials and waits for it; the
            // result decides whether to prompt, switch port, finish or fail. While waiting, the
            // bar moves up by one about every 500 ms but never past 40.
            while (!bAuthEnd)
            {
                //-- OpenAPI通信で認証を行う（認証要求結果のエラーに応じた処理）
                pack.Set(sOpenApiLoginName, sOpenApiPass, sAdminPass);
                m_bCompleteTh = false;
                bgWkTestAuth.RunWorkerAsync(pack);
                int nPos = m_prog.GetPos();
                int nCounter = 0;
                while (!m_bCompleteTh)
                {
                    Application.DoEvents();
                    System.Threading.Thread.Sleep(50);

                    nCounter++;
                    if (nCounter == 10)
                    {
                        nPos = Math.Min(nPos + 1, m_nAryProgPer[4]);
                        m_prog.SetPos(nPos);
                        nCounter = 0;
                    }
                }
                LogManageErrorCode eAuthResult = m_LmuErrCodeTh;
                switch (eAuthResult)
                {
                    case LogManageErrorCode.SuccessSSLValidationErr:
                    case LogManageErrorCode.LoginNameErr:
                    {
                        // An SSL validation error is handled like a login-name error only when the
                        // login name or the password is at least 9 UTF-8 bytes; e.g. a 5-byte name
                        // with a 3-byte password fails at once without a prompt.
                        if (eAuthResult == LogManageErrorCode.SuccessSSLValidationErr)
                        {
                            //-- ログイン名、パスワードのバイト数を判定
                            Encoding uniEnc = System.Text.Encoding.GetEncoding("UTF-8");
                            int loginNumByte = uniEnc.GetByteCount(sOpenApiLoginName);
                            int passNumByte = uniEnc.GetByteCount(sOpenApiPass);

                            if ((loginNumByte < 9) && (passNumByte < 9))
                            {
                                return false;
                            }
                        }

                        //-- ログイン名が無効エラーの場合
                        if (nRetryOpenApiPass > 0)
                        {
                            //- 初回は表示しない
                            MessageBox.Show(Message.V12_OpenAPIAuth_OwnGen_IncorrectNameOrPass, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        }

                        //-- 認証失敗(規定回数でストップ)
                        if (nRetryOpenApiPass == 2)
                        {
                            // Trace with no saved OpenAPI password: the first error shows no
                            // message, prompts and sets the count to 1; the second shows the
                            // message, prompts and sets it to 2; the third shows the message and
                            // fails. A saved password starts at 1, so only one prompt is offered.
                            return false;
                        }

                        //OpenAPIログイン情報取得、ダイアログ表示
                        sOpenApiPass = "";
                        sOpenApiLoginName = "";
                        bCancel = false;
                        if (!OpenAuthWindow(1, sRegName, sModelName, sHostAddr, sSysName, ref sOpenApiPass, ref bOpenApiPassSaved, ref sOpenApiLoginName, ref bCancel))
                        {
                            return false;
                        }
                        m_formPar.Refresh();
                        m_prog.Refresh();
                        nRetryOpenApiPass++;
                        break;
                    }
                    case LogManageErrorCode.LoginMethodNotCorrect:
                    {
                        // The administrator count is already 1 on the first pass, so the message
                        // shows on the first rejection; after one re-prompt the count is 2 and the
                        // next rejection ends the loop.
                        if (nRetryAdminPass > 0)
                        {
                            //- 初回は表示しない
                            MessageBox.Show(Message.V12_AdminPass_IncorrectPass, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        }

                        //-----認証失敗(規定回数でストップ)
                        if (nRetryAdminPass == 2)
                        {
                            return false;
                        }

                        //-- 管理者パスワードを入力してもらって認証要求再開
                        String sLoginName = "";
                        sAdminPass = "";
                        bCancel = false;
                        if (!OpenAuthWindow(0, sRegName, sModelName, sHostAddr, sSysName, ref sAdminPass, ref bAdminPassSaved, ref sLoginName, ref bCancel))
                        {
                            return false;
                        }
                        m_formPar.Refresh();
                        m_prog.Refresh();
                        nRetryAdminPass++;
                        break;
                    }
                    // The switch to the Bean's plain port happens at most once: bLogVerUpMfp is
                    // cleared after it, so a second PortNotListening returns false.
                    case LogManageErrorCode.PortNotListening:
                        {
                            // - LogVersionUP機種以外限定
                            if (!bLogVerUpMfp)
                            {
                                return false;
                            }

                            // SSL(無)ポートを使用して再認証を実行
                            nUseOpenApiPort = nOpenApiPort;
                            bUseSsl = false;
                            if (!m_JobLogMng.SetMfpInfo(sHostAddr, nUseOpenApiPort, bUseSsl, nTimeout))
                            {
                                return false;
                            }

                            eOutError = m_JobLogMng.Initialize();
                            if (eOutError != LogManageErrorCode.Success)
                            {
                                // 不明なエラーはここでは扱わない
                                if (eOutError == LogManageErrorCode.InvalidFuncVer)
                                {
                                    m_eErrCodeThrd = THREAD_ERR.InvalidFuncVer;
                                }

                                return false;
                            }

                            // 認証判定のフラグをクリア
                            bLogVerUpMfp = false;

                            // 認証ループを継続
                            break;
                        }
                    case LogManageErrorCode.Success:
                    {
                        // （正常）認証ループを抜ける
                        bAuthEnd = true;
                        break;
                    }
                    // Any other result, including JobLogCreating from the worker, ends
                    // authentication with bCancel false.
                    default:
                        //------何かしらの理由でエラーが起こったときは途中で止まる
                        return false;
                }
            }

            // Results reach the fields only after a successful loop; the callers then arm the
            // update flags from the saved states.
            m_bAdminPassSaved = bAdminPassSaved;
            m_sAdminPass = sAdminPass;
            m_sOpenAPILoginName = sOpenApiLoginName;
            m_bOpenAPIPassSaved = bOpenApiPassSaved;
            m_sOpenAPIPass = sOpenApiPass;

            return true;
        }

        /// <summary>
        /// 認証画面の表示
        /// </summary>
        /// <param name="nType">ダイアログウィンドウのType。0:管理者パスワード認証　1:OpenAPI認証</param>
        /// <param name="sRegName">システム名</param>
        /// <param name="sModelName">機器名</param>
        /// <param name="sHostAddr">IPアドレス</param>
        /// <param name="sSysName">システム名</param>
        /// <param name="sPass">管理者パス</param>
        /// <param name="bSaved">パス保存チェック有無</param>
        /// <returns>認証成功:True　ユーザーキャンセル、CLOSE:False</returns>
        private bool OpenAuthWindow(int nType, string sRegName, string sModelName, string sHostAddr, string sSysName, ref string sPass, ref bool bSaved, ref string sLoginName, ref bool bCancel)
        {
            bool bSuccessFlag = false;

            // A type other than 0 or 1 returns false without setting bCancel, so callers treat it
            // as an error and not as a cancel.
            if ((nType != 0) && (nType != 1))
            {
                return false;    //意図しないNGをハネる
            }

            if (nType == 0)
            {
                //管理者パスワード認証ダイアログ表示
                AdminPass dlgAdminPass = new AdminPass();
                dlgAdminPass.SetInfo(sRegName, sModelName, sHostAddr, sSysName, "", "", false);
                // The dialog is owned by the Progress window, which stays usable while the parent
                // form is disabled.
                if (dlgAdminPass.ShowDialog(m_prog) == DialogResult.OK)
                {
                    bSaved = false;
                    // Outputs are cleared before GetInfo so nothing from the previous attempt
                    // remains; on cancel the caller's values are left as they were.
                    sPass = "";
                    dlgAdminPass.GetInfo(ref sPass, ref bSaved);
                    bSuccessFlag = true;
                }
                else
                {
                    //ユーザーキャンセル
                    bCancel = true;
                }
            }
            else
            {
                //OpenAPIログイン情報取得、ダイアログ表示
                OpenAPIAuth dlgOpenAPIAuth = new OpenAPIAuth();
                dlgOpenAPIAuth.SetInfo(sRegName, sModelName, sHostAddr, sSysName, "", "", "", false);
                if (dlgOpenAPIAuth.ShowDialog(m_prog) == DialogResult.OK)
                {
                    sLoginName = "";
                    sPass = "";
                    bSaved = false;
                    dlgOpenAPIAuth.GetInfo(ref sLoginName, ref sPass, ref bSaved);
                    bSuccessFlag = true;
                }
                else
                {
                    //ユーザーキャンセル
                    bCancel = true;
                }
            }
            return bSuccessFlag;
        }
        #endregion

        #region ログバージョンリストに指定バージョンは含まれているか
        /// <summary>
        /// ログバージョンリストに指定バージョンは含まれているか
        /// LogMng.ini（JobLog.Version.xx = X.XX）を参照する
        /// </summary>
        /// <param name="nMajor">チェック対象番目バージョン。xx部</param>
        /// <param name="nMinor">チェック対象番目バージョン。xx部</param>
        /// <returns></returns>
        private bool IsSupportedJobLogVersion(int nMajor, int nMinor)
        {
            //-- LogMng.ini読み込み
            String sTarget = Path.Combine(Path.GetDirectoryName(GetType().Module.FullyQualifiedName), "LogMng.ini");
            // LogMng.ini is looked up beside this module; without it no version is supported, so
            // both device workers fail with InvalidJobLogVersion.
            if (!File.Exists(sTarget))
            {
                return false;
            }

            ProfIO.SetFileName(sTarget);

            //-- LogMng.ini（JobLog.Version.xx = X.XX）を全取得
            bool bLoop = true;
            int index = 1;
            List<String> vstrLogVer = new List<String>();
            while (bLoop)
            {
                //-- LogMng.iniからログバージョンを1行取得 Get Items from INI File
                String sVersion = "";
                // Keys are numbered from 01 upward (JobLog.Version.01, JobLog.Version.02, ...) and
                // reading stops at the first missing key, so a gap in the numbering hides every
                // later entry.
                String sKey = String.Format("{0}.{1:D2}", "JobLog.Version", index);
                if (!ProfIO.Read("JOBLOGVERSION", sKey, ref sVersion))
                {
                    bLoop = false;
                    break;
                }

                //-- 次番号ログバージョン
                vstrLogVer.Add(sVersion);
                index++;
            }

            //-- 取得したモデル情報を全検索
            foreach (String sLogVer in vstrLogVer)
            {
                //-- "x.xx"の文字列をSplit
                String[] sRoughVer = sLogVer.Split('.');
                // Each value must split into exactly two parts on '.'; e.g. "2.10" gives major 2
                // and minor 10, while "2" or "2.1.0" is skipped. The parts are compared as
                // numbers, so "2.01" and "2.1" are the same version.
                if (sRoughVer.Length != 2)
                {
                    continue;   //文字列２個以外で取得なら読み飛ばす
                }

                //-- 取得文字列Trim
                int nLogVersionMajor = 0;
                int nLogVersionMinor = 0;
                sRoughVer[0].Trim();
                sRoughVer[1].Trim();
                // A part that is not an integer skips only that entry, not the whole check.
                try
                {
                    //-- 文字列 To int
                    nLogVersionMajor = Convert.ToInt32(sRoughVer[0]);
                    nLogVersionMinor = Convert.ToInt32(sRoughVer[1]);
                }
                catch (Exception)
                {
                    continue;   //数値でなければ読み飛ばす
                }

                //-- リストの最後までバージョンが一致しなければfalse
                if ((nMajor == nLogVersionMajor) && (nMinor == nLogVersionMinor))
                {
                    return true;
                }
            }

            //-- ファイルエラーや全モデルと合致せず
            return false;
        }
        #endregion

        #region 通信関連
        /// <summary>
        /// OpenAPI通信からタイムアウト時間を取得
        /// </summary>
        /// <returns>タイムアウト時間</returns>
        private int GetTimeout()
        {
            // Seconds. 20 applies both when LogMng.ini is missing and when the key is absent,
            // since it is also the default passed to GetPrivateProfileInt.
            int nTimeout = 20;

            //-- LogMng.ini読み込み
            String sTarget = Path.Combine(Path.GetDirectoryName(GetType().Module.FullyQualifiedName), "LogMng.ini");
            if (!File.Exists(sTarget))
            {
                return nTimeout;
            }

            //-- LogMng.iniからタイムアウト値取得 Get items from INIFile
            Int32 nVal = IniFileIO.GetPrivateProfileInt("OpenAPI", "OpenAPI.Timeout.AppRequest", nTimeout, sTarget);
            nTimeout = nVal;
            return nTimeout;
        }

        /// <summary>
        /// OpenAPI通信の情報取得処理終了までのタイムアウト時間を取得
        /// </summary>
        /// <returns>タイムアウト時間</returns>
        private int GetTimeoutDevCap()
        {
            // ファイルが無ければ変更しない
            int nTimeout = 30;

            //-- LogMng.ini読み込み
            String sTarget = Path.Combine(Path.GetDirectoryName(GetType().Module.FullyQualifiedName), "LogMng.ini");
            // Same lookup as GetTimeout with a default of 30 seconds; AuthProcOpenAPI uses it only
            // for the config query.
            if (!File.Exists(sTarget))
            {
                return nTimeout;
            }

            //-- LogMng.iniからタイムアウト値取得 Get items from INIFile
            Int32 nVal = IniFileIO.GetPrivateProfileInt("OpenAPI", "OpenAPI.Timeout.GetDevCapability", nTimeout, sTarget);
            nTimeout = nVal;
            return nTimeout;
        }
        #endregion
        #region 通信振分けのためのサーチMIBconfチェック
        /// <summary>
        /// SrchMIB.confを使用して、OpenAPIとTCPを判別
        /// SrchMIB.confに記載のない場合は、TCPで実施
        /// </summary>
        /// <param name="target"></param>
        /// <returns>OpenAPI通信対象機種-true</returns>
        private bool IsOpenAPIDev(Bean target)
        {
            //-- OpenAPI通信を使用する判定
            bool bOpenApi = false;
            bool bCloseApi = false;

            // SrchMIB.conf sits beside this module. If it is missing or any read throws, the
            // device is sent down the TCP path.
            String sTarget = Path.Combine(Path.GetDirectoryName(this.GetType().Module.FullyQualifiedName), "SrchMIB.conf");
            String strToken = "OIDOpenAPI=";
            String strCloseToken = "OIDOpenAPIExclude=";
            String sSysOID = target.GetValueAsString("sysObjectID");

            String sVal = "";
            String strDest = "";

            strDest = sSysOID.Trim();

            if (!File.Exists(sTarget))
            {
                return false;
            }

            try
            {
                //-- サーチMIBからトークンを判定
                using (StreamReader streamReader = new StreamReader(sTarget))
                {
                    //-- init
                    string line = "";

                    // First pass: stops at the first OIDOpenAPI= line whose pattern matches. Lines
                    // starting with # and blank lines are skipped.
                    while ((line = streamReader.ReadLine()) != null)
                    {
                        //Trim
                        line = line.Trim();

                        //不要な行はスキップ
                        if (line.StartsWith("#") || line == "" || line.IndexOf(strToken) == -1)
                        {
                            continue;
                        }

                        //検索トークン以外の文字列を削除
                        sVal = line.Remove(0, (strToken.Length));

                        //検索対象とする文字を判定
                        if (RegSearch(sVal, strDest))
                        {
                            bOpenApi = true;
                            break;
                        }

                    }//while(1)
                }

                //-- SrchMIB.conf内のOpenAPIExcludeをすべてチェック
                using (StreamReader streamReader = new StreamReader(sTarget))
                {
                    //-- init
                    string line = "";

                    // Second pass over the same file for OIDOpenAPIExclude= lines. The two tokens
                    // differ right after OIDOpenAPI, so neither pass picks up the other's lines,
                    // and a match here overrides a match in the first pass.
                    while ((line = streamReader.ReadLine()) != null)
                    {
                        //Trim
                        line = line.Trim();

                        //不要な行はスキップ
                        if (line.StartsWith("#") || line == "" || line.IndexOf(strCloseToken) == -1)
                        {
                            continue;
                        }

                        //検索トークン以外の文字列を削除
                        sVal = line.Remove(0, (strCloseToken.Length));

                        //検索対象とする文字を判定
                        if (RegSearch(sVal, strDest))
                        {
                            bCloseApi = true;
                            break;
                        }

                    }//while(1)
                }//using

            }//try
            catch (Exception)
            {
                return false;
            }
            if (bOpenApi && bCloseApi)
            {
                //対象ではあるが非対象でもあるときは非対象に倒す
                bOpenApi = false;
            }

            return bOpenApi;
        }

        /// <summary>
        /// SrchMIBconfの正規表現文字列と引数（sDest）の一致を確認
        /// *（アスタリスク）は1桁以上の数字に置き換え
        /// ^で始まる文字列の場合は前方一致（.をエスケープし、末尾に数字と.の並びを許容）
        /// それ以外は完全一致
        /// </summary>
        private bool RegSearch(String sSrc, String sDest)
        {
            String sRegex = sSrc.Replace("*", "[0-9]{1,}");
            if (sRegex.StartsWith("^"))
            {
                sRegex = sRegex.Replace(".", @"\.");    //　 Escape
                sRegex = "^" + sRegex;
                sRegex += "[0-9.]*";
            }
            else
            {
                sRegex = "^" + sRegex;
                sRegex += "$";
            }

            return Regex.IsMatch(sDest, sRegex);
        }
        #endregion
        #region （TCP通信）ラジオボタン表示変更処理
        /// <summary>
        /// Keeps the target check box usable only while logging is enabled and unchecks the other
        /// button; each handler acts only when its own button becomes checked, so clearing the
        /// other button causes no further change.
        /// </summary>
        private void radioButtonEnable_CheckedChanged(object sender, EventArgs e)
        {
            if (radioButtonEnable.Checked)
            {
                radioButtonDisable.Checked = false;
                checkBoxTarget.Enabled = true;
            }
        }

        private void radioButtonDisable_CheckedChanged(object sender, EventArgs e)
        {
            if (radioButtonDisable.Checked)
            {
                radioButtonEnable.Checked = false;
                checkBoxTarget.Enabled = false;
            }
        }
        #endregion
        #region TCP通信
        /// <summary>
        /// TCP通信で情報を取得（FuncStart）
        /// </summary>
        /// <returns>情報取得の成功/失敗</returns>
        private bool FuncTcpStart()
        {
            int iOperation = 0;
            int iError = 0;

            //-- language
            string fullLanguageName = null;
            string basicLanguageName = null;
            // Splits the plugin language into a specific and a neutral name; e.g. "fr-FR" gives
            // "fr-FR" and "fr", while a neutral language such as "fr" leaves the full name null.
            System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo(m_lmuPlugin.Language);
            if (((int)(ci.CultureTypes & System.Globalization.CultureTypes.SpecificCultures)) > 0)
            {
                fullLanguageName = ci.Name;
                ci = ci.Parent;
            }
            if (((int)(ci.CultureTypes & System.Globalization.CultureTypes.NeutralCultures)) > 0)
            {
                basicLanguageName = ci.Name;
            }

            //-- call API
            string tPath = System.IO.Path.Combine(m_lmuPlugin.DocumentFolder, "Settings\\ComInfo.ini");
            // A zero return means the wrapper did not start. The panel records that, which later
            // sends FuncTcpEnd to its error branch if the user changes the operation.
            int iRet = KMComFulWrapper.KMCF_Initialize(Application.ProductName,
                                                       tPath,
                                                       fullLanguageName,
                                                       basicLanguageName);
            if (iRet == 0)
            {
                m_bInitKMComFulWrapper = false;
                MessageBox.Show(Message.RegistPanel_FailedGetHDDFull,
                                Application.ProductName,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation);

                //-- return
                return m_bSelected;
            }
            m_bInitKMComFulWrapper = true;

            //-- get param
            string sRegName = m_target.GetValueAsString("RegistrationName");
            string sSysName = m_target.GetValueAsString("sysName");
            string sModelName = m_target.GetValueAsString("ModelName");
            string sHostAddr = m_target.GetValueAsString("HostAddress");
            string sMac = m_target.GetValueAsString("MacAddress").ToUpper();
            // The password goes in a 1024-character buffer so the wrapper can write a password
            // back into it; it is read out with ToString on success.
            StringBuilder builPass = new StringBuilder(m_target.GetValueAsString("AdministratorPassword"), 1024);
            bool tBool = (!m_target.GetValueAsBoolean("IsAdminPasswordSaved")) ? false : true;
            int iAdminPassFlag = (tBool ? 1 : 0);
            int tTcpPort = m_target.GetValueAsInteger("TcpSocketPort");
            int tTcpSslPort = m_target.GetValueAsInteger("TcpSocketSslPort");

            //-- call API
            iRet = KMComFulWrapper.KMCF_GetOperationofHDDFull(m_formPar.Handle,
                                                              sHostAddr,
                                                              sMac,
                                                              sRegName,
                                                              sSysName,
                                                              sModelName,
                                                              builPass,
                                                              builPass.MaxCapacity,
                                                              ref iAdminPassFlag,
                                                              tTcpPort,
                                                              tTcpSslPort,
                                                              ref iOperation,
                                                              ref iError);
            // On failure no message is shown here when iError is nonzero; with iError 0, the
            // wrapper's error code chooses between the log-version text and the generic one.
            if (iRet == 0)
            {
                //-- failed
                m_bSelected = false;
                if (iError == 0)
                {
                    uint tErrCode = KMComFulWrapper.KMCF_GetErrCode();
                    if ((tErrCode == 220u) || (tErrCode == 9110u))
                    {
                        MessageBox.Show(Message.RegistPanel_InvalidLogVersion,
                                        Application.ProductName,
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Exclamation);
                    }
                    else
                    {
                        MessageBox.Show(Message.RegistPanel_FailedGetHDDFull,
                                        Application.ProductName,
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Exclamation);
                    }
                }
            }
            else
            {
                //-- success
                m_bSelected = true;
                m_nOperation = iOperation;
                // The wrapper encodes Overwrite as 0 and anything else as Stop; m_nOperation keeps
                // the raw value so FuncTcpEnd can detect a change.
                if (iOperation == 0)
                {
                    radioButtonOverwrite.Checked = true;
                }
                else
                {
                    radioButtonStop.Checked = true;
                }
                // A nonzero password flag means the password is saved; it arms m_bUpdatePassword
                // so the next UpdateTargetData writes it into the Bean.
                m_bUpdatePassword = (iAdminPassFlag == 0) ? false : true;
                m_bAdminPassSaved = (iAdminPassFlag == 0) ? false : true;
                m_sAdminPass = builPass.ToString();
            }

            //-- success/failed
            return m_bSelected;
        }

        /// <summary>
        /// TCP通信で情報を取得（FuncEnd）
        /// </summary>
        /// <returns>情報設定の成功/失敗</returns>
        private bool FuncTcpEnd(Bean target, bool isClosing)
        {
            int iDevOperation = 0;
            int iOperation = 0;
            int iError = 0;

            //-- init
            m_sErrMsg = null;
            m_ErrControl = null;

            // The target check mark goes into the Bean on every call, before any early return.
            target.SetValue("IsLMUTargetDevice", checkBoxTarget.Checked);

            //-- close
            if (!isClosing)
            {
                //-- successed later

                //-- change target
                if (m_bUpdatePassword)
                {
                    target.SetValue("AdministratorPassword", m_sAdminPass);
                    target.SetValue("IsAdminPasswordSaved", m_bAdminPassSaved);
                    m_bUpdatePassword = false;
                }
                return true;
            }

            //-- not one time
            if (!m_bOnce)
            {
                //-- not opened
                //-- success
                return true;
            }

            //-- get operation
            if (!((radioButtonOverwrite.Checked) || (radioButtonStop.Checked)))
            {
                //-- call bean
                if (m_bUpdatePassword)
                {
                    target.SetValue("AdministratorPassword", ((m_bAdminPassSaved) ? m_sAdminPass : ""));
                    target.SetValue("IsAdminPasswordSaved", m_bAdminPassSaved);
                    m_bUpdatePassword = false;
                }

                // Neither operation selected, e.g. after a failed read at Load: the device is not
                // contacted, the password is stored only if saved, the Bean is stored and the
                // wrapper released.
                m_lmuPlugin.SetDeviceInfo(target);

                //-- call free
                KMComFulWrapper.KMCF_Uninitialize();
                m_bInitKMComFulWrapper = false;
                m_bOnce = false;
                //-- success
                return true;
            }
            else
            {
                //-- get operation
                if (radioButtonOverwrite.Checked)
                {
                    // The selection is converted to the wrapper's encoding: 0 for Overwrite, 1 for
                    // Stop.
                    iDevOperation = 0;
                }
                else
                {
                    iDevOperation = 1;
                }
            }

            //-- judge operation
            if (m_nOperation == iDevOperation)
            {
                //-- successed later

                //-- call bean
                if (m_bUpdatePassword)
                {
                    target.SetValue("AdministratorPassword", ((m_bAdminPassSaved) ? m_sAdminPass : ""));
                    target.SetValue("IsAdminPasswordSaved", m_bAdminPassSaved);
                    m_bUpdatePassword = false;
                }

                // Unchanged operation: the same clean-up without a device call. m_nOperation
                // starts at -1, so after a failed read any selection counts as a change.
                m_lmuPlugin.SetDeviceInfo(target);

                //-- call free
                KMComFulWrapper.KMCF_Uninitialize();
                m_bInitKMComFulWrapper = false;
                m_bOnce = false;

                //-- success
                return true;
            }

            //-- fault
            if (!m_bInitKMComFulWrapper)
            {
                // A change cannot be sent because the wrapper never started. The error text and
                // group box are set for the caller, and the radio buttons revert to the value read
                // at Load, or both are cleared if nothing was read.
                m_sErrMsg = Message.RegistPanel_FailedSetHDDFull;
                m_ErrControl = groupBoxHDDFull;

                //-- change operation
                if (m_bSelected)
                {
                    radioButtonOverwrite.Checked = (m_nOperation == 0);
                    radioButtonStop.Checked = (m_nOperation == 1);
                }
                else
                {
                    radioButtonOverwrite.Checked = false;
                    radioButtonStop.Checked = false;
                }

                //-- failed
                return false;
            }

            //-- call bean
            if (m_bUpdatePassword)
            {
                // The pending password is written first, because the parameters below are read
                // back from the Bean.
                target.SetValue("AdministratorPassword", m_sAdminPass);
                target.SetValue("IsAdminPasswordSaved", m_bAdminPassSaved);
                m_bUpdatePassword = false;
            }

            //-- get param
            string sRegName = target.GetValueAsString("RegistrationName");
            string sSysName = target.GetValueAsString("sysName");
            string sModelName = target.GetValueAsString("ModelName");
            string sHostAddr = target.GetValueAsString("HostAddress");
            string sMac = target.GetValueAsString("MacAddress").ToUpper();
            StringBuilder builPass = new StringBuilder(target.GetValueAsString("AdministratorPassword"), 1024);
            bool tBool = (!m_target.GetValueAsBoolean("IsAdminPasswordSaved")) ? false : true;
            int iAdminPassFlag = (tBool ? 1 : 0);
            int tTcpPort = target.GetValueAsInteger("TcpSocketPort");
            int tTcpSslPort = target.GetValueAsInteger("TcpSocketSslPort");

            //-- call API
            int iRet = KMComFulWrapper.KMCF_SetOperationofHDDFull(m_formPar.Handle,
                                                                  sHostAddr,
                                                                  sMac,
                                                                  sRegName,
                                                                  sSysName,
                                                                  sModelName,
                                                                  builPass,
                                                                  builPass.MaxCapacity,
                                                                  ref iAdminPassFlag,
                                                                  tTcpPort,
                                                                  tTcpSslPort,
                                                                  iDevOperation,
                                                                  ref iOperation,
                                                                  ref iError);
            // Error text is set only when the wrapper returns iOperation 0, and iError 1 selects
            // the no-HDD text. The wrapper stays initialized after a failure, so a later call can
            // try again.
            if (iRet == 0)
            {
                //-- failed
                if (iOperation == 0)
                {
                    if (iError == 1)
                    {
                        m_sErrMsg = Message.RegistPanel_FailedSetHDDFull_NoHDD;
                    }
                    else
                    {
                        uint tErrCode = KMComFulWrapper.KMCF_GetErrCode();
                        if ((tErrCode == 220u) || (tErrCode == 9110u))
                        {
                            m_sErrMsg = Message.RegistPanel_InvalidLogVersion;
                        }
                        else
                        {
                            m_sErrMsg = Message.RegistPanel_FailedSetHDDFull;
                        }
                    }
                    m_ErrControl = groupBoxHDDFull;
                }

                //-- change operation
                if (m_bSelected)
                {
                    radioButtonOverwrite.Checked = (m_nOperation == 0);
                    radioButtonStop.Checked = (m_nOperation == 1);
                }
                else
                {
                    radioButtonOverwrite.Checked = false;
                    radioButtonStop.Checked = false;
                }

                //-- failed
                return false;
            }

            //-- change password
            if (iAdminPassFlag != 0)
            {
                // Reached only with a nonzero flag, so the password from the buffer is stored as
                // saved.
                m_bAdminPassSaved = (iAdminPassFlag == 0) ? false : true;
                m_sAdminPass = (iAdminPassFlag == 0) ? "" : builPass.ToString();
                target.SetValue("AdministratorPassword", ((m_bAdminPassSaved) ? m_sAdminPass : ""));
                target.SetValue("IsAdminPasswordSaved", (iAdminPassFlag == 0) ? false : true);
            }

            m_lmuPlugin.SetDeviceInfo(target);

            //-- call free
            KMComFulWrapper.KMCF_Uninitialize();
            // Every successful exit releases the wrapper and clears m_bOnce, so a further
            // UpdateTargetData returns true without doing anything until the panel loads again.
            m_bInitKMComFulWrapper = false;
            m_bOnce = false;

            //-- success
            return true;
        }
        #endregion

        #region エラー情報取得
        /// <summary>
        /// エラーメッセージ取得
        /// </summary>
        /// <returns>エラーメッセージ</returns>
        public String GetErrorMessage()
        {
            // Reflects the last TCP save: null after a successful one, and left untouched by the
            // OpenAPI path.
            return m_sErrMsg;
        }

        /// <summary>
        /// エラー対象の取得
        /// </summary>
        /// <returns>エラー対象</returns>
        public Control GetErrorControl()
        {
            // Group box the host should point at for the last TCP error, or null.
            return m_ErrControl;
        }

        #endregion

        #region 非同期処理
        /// <summary>
        /// 認証状態確認をバックグラウンド処理として実行
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bgWkTestAuth_DoWork(object sender, DoWorkEventArgs e)
        {
            //-- init var.　Prepare an argument！
            X509Certificate stCertificate = new X509Certificate();
            // Runs on a worker thread. It reads credentials only from the PackPassword argument
            // and returns its outcome through e.Result, which the completed handler copies into
            // m_LmuErrCodeTh.
            PackPassword stPack = (PackPassword)e.Argument;
            String sLoginName = "";
            String sPass = "";
            String sAdminPass = "";
            stPack.Get(ref sLoginName, ref sPass, ref sAdminPass);

            //-- pre progress 
            bool isFileCreating = false;
            // If the device reports a log file still being built, authentication is skipped and
            // JobLogCreating is returned, which AuthProcOpenAPI treats as a failure. A failing
            // check falls through to the real authentication.
            if (m_JobLogMng.IsLogFileCreating(sLoginName, sPass, ref isFileCreating, ref stCertificate) == LogManageErrorCode.Success)
            {
                if (isFileCreating)
                {
                    m_eErrCodeThrd = THREAD_ERR.JobLogCreating;
                    e.Result = LogManageErrorCode.JobLogCreating;
                    return;
                }
            }

            e.Result = m_JobLogMng.TestAuthentication(sLoginName, sPass, sAdminPass, ref stCertificate);
        }

        /// <summary>
        /// 認証状態確認処理の完了イベント
        /// 処理結果を意味変換して戻す
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bgWkTestAuth_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // The code is stored before the completion flag is raised, so the polling loop reads
            // the result of this run.
            m_LmuErrCodeTh = (LogManageErrorCode)e.Result;
            m_bCompleteTh = true;
        }

        /// <summary>
        /// OpenAPI通信でデバイス情報を取得するバックグラウンド処理
        /// LogVersionとソリューション情報を取得し、
        /// 管理画面に反映させるための設定取得を行う
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bgWkGetDevInfo_DoWork(object sender, DoWorkEventArgs e)
        {
            //-- init var.　Prepare an argument！
            PackPassword stPack = (PackPassword)e.Argument;
            String sLoginName = "";
            String sPass = "";
            String sAdminPass = "";
            stPack.Get(ref sLoginName, ref sPass, ref sAdminPass);
            bool bInstalled = false;
            bool bListed = false;
            bool isUpdate = false;
            int nOutputOperation = 0;
            bool bJpOverlay = false;
            bool bOrderConfirmOverlay = false;
            bool bBrowserOverlay = false;
            int nLogMajorVer = -1;
            int nLogMinorVer = -1;

            //-- ログフォーマットチェック
            m_eErrCodeThrd = THREAD_ERR.None;
            // Checks run in order and the first failure ends the worker with false: reading the
            // log version, checking it against LogMng.ini, searching for the application, then
            // reading the device settings.
            if (m_JobLogMng.GetJobLogVersion(sLoginName, sPass, ref nLogMajorVer, ref nLogMinorVer) != LogManageErrorCode.Success)
            {
                e.Result = false;
                return;
            }
            if (!IsSupportedJobLogVersion(nLogMajorVer, nLogMinorVer))
            {
                m_eErrCodeThrd = THREAD_ERR.InvalidJobLogVersion;
                e.Result = false;
                return;
            }

            //-- Validity and existence confirmation of a target application
            if (m_JobLogMng.SearchJobApp(sLoginName, sPass, ref bInstalled, ref bListed) != LogManageErrorCode.Success)
            {
                e.Result = false;
                return;
            }

            // The only progress report; GetDevProcOpenAPI ignores the value and moves the bar to
            // 70 itself.
            bgWkGetDevInfo.ReportProgress(70);

            //-- 機器設定取得
            if (m_JobLogMng.GetDeviceSetting(sLoginName, sPass, sAdminPass, ref isUpdate, ref nOutputOperation, ref bJpOverlay, ref bOrderConfirmOverlay, ref bBrowserOverlay) != LogManageErrorCode.Success)
            {
                e.Result = false;
                return;
            }

            m_nOperationTh = nOutputOperation;
            // Logging counts as enabled only when all three are true; e.g. installed and listed
            // with the update flag off shows Disable.
            if ((bInstalled == true) && (bListed == true) && (isUpdate == true))
            {
                m_bLogRecvEnabledTh = true;
            }
            else
            {
                m_bLogRecvEnabledTh = false;
            }

            e.Result = true;
            return;
        }

        /// <summary>
        /// バックグラウンド処理の経過報告
        /// バックグラウンド処理完了結果でプログレスバー数値設定
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bgWkGetDevInfo_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // Runs on the UI thread; the polling loop consumes the flag and the percentage.
            m_bCompleteOneTh = true;
            m_nCompletePer = e.ProgressPercentage;
        }

        /// <summary>
        /// OpenAPI通信でデバイス情報を取得するバックグラウンド処理終了のイベント
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bgWkGetDevInfo_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if ((Boolean)e.Result)
            {
                m_bSuccessTh = true;
            }
            else
            {
                m_bSuccessTh = false;
            }
            // Raised last, after m_bSuccessTh, so the polling loop never reads a result from an
            // earlier run.
            m_bCompleteTh = true;
        }

        /// <summary>
        /// OpenAPI通信でデバイス情報を設定するバックグラウンド処理
        /// 取得していたLogVersion、ソリューション情報を、
        /// 管理画面で設定した通りにMFP情報に反映させる
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bgWkSetDevInfo_DoWork(object sender, DoWorkEventArgs e)
        {
            //-- init var.　Prepare an argument！
            bool bControlUpdate = false;
            int nOutputOperation = 0;
            bool bJpOverlay = false;
            bool bOrderConfirmOverlay = false;
            bool bBrowserOverlay = false;
            PackPassword stPack = (PackPassword)e.Argument;
            String sLoginName = "";
            String sPass = "";
            String sAdminPass = "";
            stPack.Get(ref sLoginName, ref sPass, ref sAdminPass);
            LogManageErrorCode eOut;
            int nLogMajorVer = -1;
            int nLogMinorVer = -1;

            //-- ログフォーマットチェック
            m_eErrCodeThrd = THREAD_ERR.None;
            // Same version gate as the get worker, run again because the device may have changed
            // since Load.
            eOut = m_JobLogMng.GetJobLogVersion(sLoginName, sPass, ref nLogMajorVer, ref nLogMinorVer);
            if (eOut != LogManageErrorCode.Success)
            {
                e.Result = false;
                return;
            }
            if (!IsSupportedJobLogVersion(nLogMajorVer, nLogMinorVer))
            {
                m_eErrCodeThrd = THREAD_ERR.InvalidJobLogVersion;
                e.Result = false;
                return;
            }

            //-- 現在の機器設定取得
            eOut = m_JobLogMng.GetDeviceSetting(sLoginName, sPass, sAdminPass, ref bControlUpdate, ref nOutputOperation, ref bJpOverlay, ref bOrderConfirmOverlay, ref bBrowserOverlay);
            // Current device values are read first, so the three overlay flags, which the panel
            // does not edit, are written back unchanged.
            if (eOut != LogManageErrorCode.Success)
            {
                e.Result = false;
                return;
            }

            bgWkSetDevInfo.ReportProgress(50);

            //-- operation exchange. スレッドに渡したラジオボタンの状態で設定値を変更
            if (!m_ctrlDef.Get(ControlState.INDEX.rdoOver) && m_bRadioOverwriteTh)
            {
                // Only a button that was off at Load and is on now counts as a change; e.g. Stop
                // loaded and Overwrite chosen sets operation 1, while an untouched selection keeps
                // the device's value.
                nOutputOperation = 1;
            }

            if (!m_ctrlDef.Get(ControlState.INDEX.rdoStop) && m_bRadioStopTh)
            {
                nOutputOperation = 2;
            }

            if (!m_ctrlDef.Get(ControlState.INDEX.rdoEnable) && m_bRadioEnableTh)
            {
                //-- on
                bool bInstalled = false;
                bool bListed = false;
                // Enabling: an application that is installed but not listed is deleted first, then
                // the application is set and the update flag turned on. Three SetApplication codes
                // map to specific reasons; any other failure stays generic.
                eOut = m_JobLogMng.SearchJobApp(sLoginName, sPass, ref bInstalled, ref bListed);
                if (eOut == LogManageErrorCode.Success)
                {
                    bgWkSetDevInfo.ReportProgress(60);

                    //-- Failed to install process (install, wait, delete)
                    if ((bInstalled) && (!bListed))
                    {
                        eOut = m_JobLogMng.DeleteApplications(sLoginName, sPass, sAdminPass);
                        if (eOut != LogManageErrorCode.Success)
                        {
                            e.Result = false;
                            return;
                        }
                    }

                    bgWkSetDevInfo.ReportProgress(70);

                    //-- initialize
                    eOut = m_JobLogMng.SetApplication(sLoginName, sPass, sAdminPass);
                    if (eOut != LogManageErrorCode.Success)
                    {
                        switch (eOut)
                        {
                            case LogManageErrorCode.InvalidSolutionKey:
                                m_eErrCodeThrd = THREAD_ERR.InvalidSolutionKey;
                                break;
                            case LogManageErrorCode.ExistBlackList:
                                m_eErrCodeThrd = THREAD_ERR.ExistBlackList;
                                break;
                            case LogManageErrorCode.HddNotInstalled:
                                m_eErrCodeThrd = THREAD_ERR.HddNotInstalled;
                                break;
                        }
                        e.Result = false;
                        return;
                    }
                    bControlUpdate = true;
                }
                else
                {
                    e.Result = false;
                    return;
                }
            }

            if (!m_ctrlDef.Get(ControlState.INDEX.rdoDisable) && m_bRadioDisableTh)
            {
                //-- off
                bool bInstalled = false;
                bool bListed = false;
                // Disabling deletes the application only when it is both installed and listed,
                // then turns the update flag off even if nothing was deleted.
                eOut = m_JobLogMng.SearchJobApp(sLoginName, sPass, ref bInstalled, ref bListed);
                if (eOut == LogManageErrorCode.Success)
                {
                    bgWkSetDevInfo.ReportProgress(60);

                    //-- インストール済みかつ登録済みならアプリを削除
                    if (bInstalled)
                    {
                        if (bListed)
                        {
                            eOut = m_JobLogMng.DeleteApplications(sLoginName, sPass, sAdminPass);
                            if (eOut != LogManageErrorCode.Success)
                            {
                                e.Result = false;
                                return;
                            }
                        }
                    }
                }
                else
                {
                    e.Result = false;
                    return;
                }
                bControlUpdate = false;
            }
            // Reported whether or not either branch ran, so the bar always reaches 80 before the
            // final write.
            bgWkSetDevInfo.ReportProgress(80);

            //-- 機器設定書き込み
            eOut = m_JobLogMng.SetDeviceSetting(sLoginName, sPass, sAdminPass, bControlUpdate, nOutputOperation, bJpOverlay, bOrderConfirmOverlay, bBrowserOverlay);
            // All values are written in one call; a HddNotInstalled result here records its own
            // reason.
            if (eOut != LogManageErrorCode.Success)
            {
                if (eOut == LogManageErrorCode.HddNotInstalled)
                {
                    m_eErrCodeThrd = THREAD_ERR.HddNotInstalled;
                }
                e.Result = false;
                return;
            }

            e.Result = true;
            return;
        }

        /// <summary>
        /// OpenAPI通信でデバイス情報を設定するバックグラウンド処理が経過を報告
        /// バックグラウンド処理の完了結果でプログレスバー数値設定
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bgWkSetDevInfo_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // Unlike in the get worker, the percentage matters here: SetDevProcOpenAPI moves the
            // bar to it.
            m_bCompleteOneTh = true;
            m_nCompletePer = e.ProgressPercentage;
        }

        /// <summary>
        /// OpenAPI通信でデバイス情報を設定するバックグラウンド処理の終了イベント
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bgWkSetDevInfo_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            m_bSuccessTh = (Boolean)e.Result;
            m_bCompleteTh = true;
        }
        #endregion

        #region Dispose
        /// <summary>
        /// ユーザが使うResourceのDispose
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Only the designer container is disposed here; it holds the tool tip.
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region [Designer Housekeeping Data]

        /// <summary>
        /// Designer use only.
        /// </summary>
        private System.ComponentModel.IContainer components = null;   //Designer use only.

        private System.Windows.Forms.RadioButton radioButtonOverwrite;
        private System.Windows.Forms.RadioButton radioButtonStop;
        private System.Windows.Forms.GroupBox groupBoxHDDFull;
        private System.Windows.Forms.GroupBox groupBoxRecv;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Label labelHDDFull;
        private System.Windows.Forms.RadioButton radioButtonDisable;
        private System.Windows.Forms.RadioButton radioButtonEnable;
        private System.Windows.Forms.GroupBox groupBoxOthers;
        private System.Windows.Forms.CheckBox checkBoxNonSupport;
        private System.Windows.Forms.CheckBox checkBoxTarget;
        /// <summary>
        /// Wired in InitializeComponent; only the get and set workers report progress, so
        /// bgWkTestAuth has no ProgressChanged handler.
        /// </summary>
        private System.ComponentModel.BackgroundWorker bgWkTestAuth;
        private System.ComponentModel.BackgroundWorker bgWkGetDevInfo;
        private System.ComponentModel.BackgroundWorker bgWkSetDevInfo;
        #endregion

        /// <summary>
        /// Designer Support Routine.
        /// This routine contains the designer supported code, use the code editor to modify it.  
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LMURegistPanel));
            this.radioButtonOverwrite = new System.Windows.Forms.RadioButton();
            this.radioButtonStop = new System.Windows.Forms.RadioButton();
            this.groupBoxHDDFull = new System.Windows.Forms.GroupBox();
            this.labelHDDFull = new System.Windows.Forms.Label();
            this.groupBoxRecv = new System.Windows.Forms.GroupBox();
            this.radioButtonDisable = new System.Windows.Forms.RadioButton();
            this.radioButtonEnable = new System.Windows.Forms.RadioButton();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.checkBoxNonSupport = new System.Windows.Forms.CheckBox();
            this.checkBoxTarget = new System.Windows.Forms.CheckBox();
            this.groupBoxOthers = new System.Windows.Forms.GroupBox();
            this.bgWkTestAuth = new System.ComponentModel.BackgroundWorker();
            this.bgWkGetDevInfo = new System.ComponentModel.BackgroundWorker();
            this.bgWkSetDevInfo = new System.ComponentModel.BackgroundWorker();
            this.groupBoxHDDFull.SuspendLayout();
            this.groupBoxRecv.SuspendLayout();
            this.groupBoxOthers.SuspendLayout();
            this.SuspendLayout();
            // 
            // radioButtonOverwrite
            // 
            this.radioButtonOverwrite.AccessibleDescription = null;
            this.radioButtonOverwrite.AccessibleName = null;
            resources.ApplyResources(this.radioButtonOverwrite, "radioButtonOverwrite");
            this.radioButtonOverwrite.BackgroundImage = null;
            this.radioButtonOverwrite.Font = null;
            this.radioButtonOverwrite.Name = "radioButtonOverwrite";
            this.radioButtonOverwrite.TabStop = true;
            this.toolTip1.SetToolTip(this.radioButtonOverwrite, resources.GetString("radioButtonOverwrite.ToolTip"));
            this.radioButtonOverwrite.UseVisualStyleBackColor = true;
            // 
            // radioButtonStop
            // 
            this.radioButtonStop.AccessibleDescription = null;
            this.radioButtonStop.AccessibleName = null;
            resources.ApplyResources(this.radioButtonStop, "radioButtonStop");
            this.radioButtonStop.BackgroundImage = null;
            this.radioButtonStop.Font = null;
            this.radioButtonStop.Name = "radioButtonStop";
            this.radioButtonStop.TabStop = true;
            this.toolTip1.SetToolTip(this.radioButtonStop, resources.GetString("radioButtonStop.ToolTip"));
            this.radioButtonStop.UseVisualStyleBackColor = true;
            // 
            // groupBoxHDDFull
            // 
            this.groupBoxHDDFull.AccessibleDescription = null;
            this.groupBoxHDDFull.AccessibleName = null;
            resources.ApplyResources(this.groupBoxHDDFull, "groupBoxHDDFull");
            this.groupBoxHDDFull.BackgroundImage = null;
            this.groupBoxHDDFull.Controls.Add(this.labelHDDFull);
            this.groupBoxHDDFull.Controls.Add(this.radioButtonStop);
            this.groupBoxHDDFull.Controls.Add(this.radioButtonOverwrite);
            this.groupBoxHDDFull.Font = null;
            this.groupBoxHDDFull.Name = "groupBoxHDDFull";
            this.groupBoxHDDFull.TabStop = false;
            this.toolTip1.SetToolTip(this.groupBoxHDDFull, resources.GetString("groupBoxHDDFull.ToolTip"));
            // 
            // labelHDDFull
            // 
            this.labelHDDFull.AccessibleDescription = null;
            this.labelHDDFull.AccessibleName = null;
            resources.ApplyResources(this.labelHDDFull, "labelHDDFull");
            this.labelHDDFull.Font = null;
            this.labelHDDFull.Name = "labelHDDFull";
            this.toolTip1.SetToolTip(this.labelHDDFull, resources.GetString("labelHDDFull.ToolTip"));
            // 
            // groupBoxRecv
            // 
            this.groupBoxRecv.AccessibleDescription = null;
            this.groupBoxRecv.AccessibleName = null;
            resources.ApplyResources(this.groupBoxRecv, "groupBoxRecv");
            this.groupBoxRecv.BackgroundImage = null;
            this.groupBoxRecv.Controls.Add(this.radioButtonDisable);
            this.groupBoxRecv.Controls.Add(this.radioButtonEnable);
            this.groupBoxRecv.Font = null;
            this.groupBoxRecv.Name = "groupBoxRecv";
            this.groupBoxRecv.TabStop = false;
            this.toolTip1.SetToolTip(this.groupBoxRecv, resources.GetString("groupBoxRecv.ToolTip"));
            // 
            // radioButtonDisable
            // 
            this.radioButtonDisable.AccessibleDescription = null;
            this.radioButtonDisable.AccessibleName = null;
            resources.ApplyResources(this.radioButtonDisable, "radioButtonDisable");
            this.radioButtonDisable.BackgroundImage = null;
            this.radioButtonDisable.Font = null;
            this.radioButtonDisable.Name = "radioButtonDisable";
            this.radioButtonDisable.TabStop = true;
            this.toolTip1.SetToolTip(this.radioButtonDisable, resources.GetString("radioButtonDisable.ToolTip"));
            this.radioButtonDisable.UseVisualStyleBackColor = true;
            this.radioButtonDisable.CheckedChanged += new System.EventHandler(this.radioButtonDisable_CheckedChanged);
            // 
            // radioButtonEnable
            // 
            this.radioButtonEnable.AccessibleDescription = null;
            this.radioButtonEnable.AccessibleName = null;
            resources.ApplyResources(this.radioButtonEnable, "radioButtonEnable");
            this.radioButtonEnable.BackgroundImage = null;
            this.radioButtonEnable.Font = null;
            this.radioButtonEnable.Name = "radioButtonEnable";
            this.radioButtonEnable.TabStop = true;
            this.toolTip1.SetToolTip(this.radioButtonEnable, resources.GetString("radioButtonEnable.ToolTip"));
            this.radioButtonEnable.UseVisualStyleBackColor = true;
            this.radioButtonEnable.CheckedChanged += new System.EventHandler(this.radioButtonEnable_CheckedChanged);
            // 
            // checkBoxNonSupport
            // 
            this.checkBoxNonSupport.AccessibleDescription = null;
            this.checkBoxNonSupport.AccessibleName = null;
            resources.ApplyResources(this.checkBoxNonSupport, "checkBoxNonSupport");
            this.checkBoxNonSupport.BackgroundImage = null;
            this.checkBoxNonSupport.Font = null;
            this.checkBoxNonSupport.Name = "checkBoxNonSupport";
            this.toolTip1.SetToolTip(this.checkBoxNonSupport, resources.GetString("checkBoxNonSupport.ToolTip"));
            this.checkBoxNonSupport.UseVisualStyleBackColor = true;
            // 
            // checkBoxTarget
            // 
            this.checkBoxTarget.AccessibleDescription = null;
            this.checkBoxTarget.AccessibleName = null;
            resources.ApplyResources(this.checkBoxTarget, "checkBoxTarget");
            this.checkBoxTarget.BackgroundImage = null;
            this.checkBoxTarget.Font = null;
            this.checkBoxTarget.Name = "checkBoxTarget";
            this.toolTip1.SetToolTip(this.checkBoxTarget, resources.GetString("checkBoxTarget.ToolTip"));
            this.checkBoxTarget.UseVisualStyleBackColor = true;
            // 
            // groupBoxOthers
            // 
            this.groupBoxOthers.AccessibleDescription = null;
            this.groupBoxOthers.AccessibleName = null;
            resources.ApplyResources(this.groupBoxOthers, "groupBoxOthers");
            this.groupBoxOthers.BackgroundImage = null;
            this.groupBoxOthers.Controls.Add(this.checkBoxNonSupport);
            this.groupBoxOthers.Controls.Add(this.checkBoxTarget);
            this.groupBoxOthers.Font = null;
            this.groupBoxOthers.Name = "groupBoxOthers";
            this.groupBoxOthers.TabStop = false;
            this.toolTip1.SetToolTip(this.groupBoxOthers, resources.GetString("groupBoxOthers.ToolTip"));
            // 
            // bgWkTestAuth
            // 
            this.bgWkTestAuth.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bgWkTestAuth_DoWork);
            this.bgWkTestAuth.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.bgWkTestAuth_RunWorkerCompleted);
            // 
            // bgWkGetDevInfo
            // 
            this.bgWkGetDevInfo.WorkerReportsProgress = true;
            this.bgWkGetDevInfo.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bgWkGetDevInfo_DoWork);
            this.bgWkGetDevInfo.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.bgWkGetDevInfo_RunWorkerCompleted);
            this.bgWkGetDevInfo.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.bgWkGetDevInfo_ProgressChanged);
            // 
            // bgWkSetDevInfo
            // 
            this.bgWkSetDevInfo.WorkerReportsProgress = true;
            this.bgWkSetDevInfo.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bgWkSetDevInfo_DoWork);
            this.bgWkSetDevInfo.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.bgWkSetDevInfo_RunWorkerCompleted);
            this.bgWkSetDevInfo.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.bgWkSetDevInfo_ProgressChanged);
            // 
            // LMURegistPanel
            // 
            this.AccessibleDescription = null;
            this.AccessibleName = null;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackgroundImage = null;
            this.Controls.Add(this.groupBoxOthers);
            this.Controls.Add(this.groupBoxRecv);
            this.Controls.Add(this.groupBoxHDDFull);
            this.Font = null;
            this.Name = "LMURegistPanel";
            this.toolTip1.SetToolTip(this, resources.GetString("$this.ToolTip"));
            this.Load += new System.EventHandler(this.LMURegistPanel_Load);
            this.groupBoxHDDFull.ResumeLayout(false);
            this.groupBoxHDDFull.PerformLayout();
            this.groupBoxRecv.ResumeLayout(false);
            this.groupBoxRecv.PerformLayout();
            this.groupBoxOthers.ResumeLayout(false);
            this.groupBoxOthers.PerformLayout();
            this.ResumeLayout(false);

        }
    }
}
