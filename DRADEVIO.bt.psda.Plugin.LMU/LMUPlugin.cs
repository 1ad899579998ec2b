/*
 * Implements the LMU plugin: it prepares the plugin's document folders and a pipe server in Init,
 * returns action, panel and hook objects on request, and starts a separate LogMng.exe runtime when
 * an action needs it. ExecuteLMU runs folder checks and dialogs, starts the runtime if none is
 * running, and waits on m_ExecuteEvent until OnRecv sees the runtime's OnAppExecuted command. It
 * then opens a pipe client and sends a notification for the requested action. Later Notify calls
 * reuse that client, while ExitAction, ForceExit and ExitViewer shut the runtime down, and
 * m_ExitEvent makes a new launch wait until a shutdown finishes. Device beans passed in by
 * GetAction are kept in m_DeviceList under m_syncList, and per-device settings are stored in files
 * named from the device's MAC value.
 */
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// LMUプラグインライブラリのエクスポートインターフェースです。
    /// </summary>
    public class LMUPlugin : IPlugin, IDisposable
    {

        // 多重起動防止
        private static bool m_bSingleInst;

        // 初期化フラグ
        private bool m_bInitialize;

        // 起動イベント
        private AutoResetEvent m_ExecuteEvent;

        // 終了イベント
        private ManualResetEvent m_ExitEvent;

        // プラグインID
        private const string m_sPluginId = "LMU";

        // v4コマンドヘルパー
        private V4CommandHelper m_v4CommandHelper;

        // 言語
        private string m_sLanguage;

        // グリーン/ジェネリック
        private bool m_bGeneric;

        // DocumentFolder
        private string m_sDocumentFolder;

        // コマンドパイプサーバー
        private PipeServer m_PipeServer;

        // コマンドパイプクライアント
        private PipeClient m_PipeClient;

        // 最後に発生したエラーメッセージ
        private string m_sLastErrorMessage;

        // 最後に発生したエラーメッセージのレベル
        private string m_sLastErrorLevel;

        // LMU16ランタイム
        private Process m_lmuProcess;

        // デバイスリスト
        private List<Bean> m_DeviceList;

        // 同期用オブジェクト
        private object m_syncList = new Object();

        // ビューア・取得プロセスを起動したかどうか
        private bool m_bExecute;

        #region 初期化

        /// <summary>
        /// プラグインのインスタンスを生成します。
        /// </summary>
        public LMUPlugin()
        {
            // m_bSingleInst is static, so a second instance in the same process is refused while
            // it is set. It is cleared only in the finalizer, not in Dispose, so a new instance
            // can be created only after the previous one has been collected.
            if (m_bSingleInst)
            {
                throw new InvalidOperationException("２つ目のIPluginのインスタンスが作成されました。");
            }

            // The error fields start as empty strings rather than null, so LastErrorMessage and
            // LastErrorLevel read as empty until the first failure sets them.
            m_sLastErrorMessage = "";
            m_sLastErrorLevel = "";

            m_bSingleInst = true;           // 多重起動防止
            m_bInitialize = false;          // 初期化フラグ
            // The AutoResetEvent starts unsignaled. OnRecv sets it when OnAppExecuted arrives, and
            // the polling loop in ExecuteLMU consumes that signal, so each launch waits for its
            // own signal.
            m_ExecuteEvent = new AutoResetEvent(false);     // 起動イベント
            // The ManualResetEvent starts signaled, so the first ExecuteLMU does not block at its
            // WaitOne. ExitAction and ExitViewer reset it while a shutdown is in progress.
            m_ExitEvent = new ManualResetEvent(true);       // 終了イベント

            m_v4CommandHelper = new V4CommandHelper();
        }

        /// <summary>
        /// プラグインのインスタンスを破棄します。
        /// </summary>
        ~LMUPlugin()
        {
            // Clearing the static flag here is what lets a later LMUPlugin constructor succeed
            // after this instance has been finalized.
            m_bSingleInst = false;
        }

        #endregion

        #region IPluginメソッドの実装

        /// <summary>
        /// OnCommandRecvイベント
        /// </summary>
        public event OnCommandRecvEventHandler OnCommandRecv;

        /// <summary>
        /// DocumentFolderの取得
        /// </summary>
        public string DocumentFolder
        {
            // This is the host's folder with LMU appended, as set by Init. It is null before Init
            // has run, and it is the base path for every settings and log path below.
            get { return m_sDocumentFolder; }
        }

        /// <summary>
        /// 言語の取得
        /// </summary>
        public string Language
        {
            get { return m_sLanguage; }
        }

        /// <summary>
        /// 最後に発生したエラーメッセージの取得
        /// </summary>
        public string LastErrorMessage
        {
            get { return m_sLastErrorMessage; }
        }

        /// <summary>
        /// 最後に発生したエラーメッセージのレベルの取得
        /// </summary>
        public string LastErrorLevel
        {
            // This is set together with LastErrorMessage. The code uses "E" for process and pipe
            // failures and "I" for busy, conflict or no-target refusals.
            get { return m_sLastErrorLevel; }
        }

        /// <summary>
        /// デバイス情報の取得
        /// </summary>
        public Bean GetDeviceInfo(string sKey)
        {
            // Takes the same lock GetAction uses when it replaces m_DeviceList, so the search runs
            // over one consistent list.
            lock (m_syncList)
            {
                // m_DeviceList is first assigned in GetAction, so a lookup before any GetAction
                // call throws instead of returning null.
                if (m_DeviceList == null)
                {
                    throw new InvalidOperationException();
                }

                foreach (Bean bean in m_DeviceList)
                {
                    // Compares against each bean's Key string. The first match is returned, and a
                    // key that is not in the list falls through to the null return.
                    if (sKey == bean.GetValueAsString("Key"))
                    {
                        return bean;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// ログマネージャーを起動します。
        /// </summary>
        public bool ExecuteLMU(LMUAction lmuAction)
        {
            // The action id string is mapped once. The same value later decides whether the
            // save-folder dialog is skipped and which action the notify command names.
            V4Action v4Action = V4CommandHelper.StringToV4Action(lmuAction.ActionId);

            // Blocks while ExitAction or ExitViewer holds m_ExitEvent reset, so a launch does not
            // race a runtime that is closing.
            m_ExitEvent.WaitOne();  // 終了処理が終わるまで待つ
            // ランタイムが落ちていたらリセット
            if ((m_lmuProcess != null) && (m_lmuProcess.HasExited))
            {
                // When the runtime has exited, the cached client and the server's receive state
                // belong to the dead process. Both are reset, and the launch code below starts a
                // fresh runtime because m_lmuProcess is now null.
                m_lmuProcess = null;
                if (m_PipeClient != null)
                {
                    m_PipeClient.Close();
                    m_PipeClient = null;
                }
                // m_PipeServer is assigned only by a successful Init, so this reset path depends
                // on Init having returned true.
                m_PipeServer.StopRecvThread();
                m_PipeServer.StartRecvThread();
            }

            // ビューア・取得プロセスを起動をしない状態とする。
            m_bExecute = false;

            // 受信ログ保存先NTFSチェック
            LogSaveDirChange logSaveDirChangeForm = new LogSaveDirChange();
            // Each of the three folder checks shows its dialog only when the check fails. A dialog
            // closed with anything other than OK ends the launch with false, without setting the
            // last-error fields.
            logSaveDirChangeForm.SetDocumentFolder(DocumentFolder);
            if (logSaveDirChangeForm.IsLogSaveDirNTFS() == false)
            {
                if (logSaveDirChangeForm.ShowDialog() != DialogResult.OK)
                {
                    return false;
                }
            }

            // 受信ログ保存先アクセスチェック
            LogSaveDirAccessDeny saveDirAccessForm = new LogSaveDirAccessDeny();
            saveDirAccessForm.SetDocumentFolder(DocumentFolder);
            if (saveDirAccessForm.IsLogSaveDirAccessible() == false)
            {
                if (saveDirAccessForm.ShowDialog() != DialogResult.OK)
                {
                    return false;
                }
            }

            // 自動エクスポート出力先アクセスチェック
            AutoExportDirAccessDeny expDirAccessForm = new AutoExportDirAccessDeny();
            expDirAccessForm.SetDocumentFolder(DocumentFolder);
            if (expDirAccessForm.IsAutoExportDirAccessible() == false)
            {
                if (expDirAccessForm.ShowDialog() != DialogResult.OK)
                {
                    return false;
                }
            }

            // 実行可能かどうかチェック
            if (CanExecuteFunction(lmuAction) == false)
            {
                // CanExecuteFunction has already set m_sLastErrorMessage and m_sLastErrorLevel
                // describing the conflict.
                return false;
            }

            // 受信ログ保存先設定画面表示
            {
                LogSaveDirConfirm logSaveDirConfirmForm = new LogSaveDirConfirm();
                logSaveDirConfirmForm.SetDocumentFolder(DocumentFolder);
                if (logSaveDirConfirmForm.IsShowSaveDir())
                {
                    // The save-folder confirmation is shown only when its own setting asks for it,
                    // every action is NotExecute, and the request is not a periodical receive. Its
                    // dialog result does not affect the launch.
                    if (!IsAnyActionExecuted() && v4Action != V4Action.LMUPeriodicalRecv)
                    {
                        logSaveDirConfirmForm.ShowDialog();
                    }
                }
            }

            // ランタイムを起動する
            if (m_lmuProcess == null)
            {

                // プロダクトバージョン取得
                string sVersion = GetProductVersion();
                // GetProductVersion returns null when plugin.xml is missing, unreadable or has no
                // version attribute. A fixed version string is substituted so the argument list
                // keeps the same shape.
                if (sVersion == null)
                {
                    sVersion = "0. 0. 0. 0";
                }

                m_lmuProcess = new Process();
                // The runtime path is built from the host's startup folder as
                // plugins\LMU\runtime\LogMng.exe, the same folder GetRuntimeDir builds from the
                // executable path.
                string sFileName = Application.StartupPath + "\\plugins\\" + m_sPluginId + "\\runtime\\LogMng.exe";
                string sArg = String.Format("/\"{0}\" /\"{1}\" /v4 /{2}", sVersion, m_sDocumentFolder, m_sLanguage);

                // グリーン
                if (m_bGeneric)
                {
                    sArg += " /G";
                }

                try
                {
                    m_lmuProcess = Process.Start(sFileName, sArg);
                }
                catch (Win32Exception)
                {
                    // Process.Start throws Win32Exception when the executable cannot be started,
                    // for example when the file is missing. This is reported as a creation error
                    // at level E, with no exit code attached.
                    m_lmuProcess = null;
                    m_sLastErrorMessage = Message.ExecuteErr_CreateProcess;
                    m_sLastErrorLevel = "E";
                    return false;
                }

                // 起動完了かプロセスの落ちるのを待つ
                while (m_ExecuteEvent.WaitOne(10, false) == false)
                {
                    // Polls in 10 ms steps for the signal from OnRecv. There is no overall
                    // timeout, so the loop ends only on that signal or when the runtime process
                    // exits.
                    if (m_lmuProcess.HasExited)
                    {
                        // Exit code ExecuteError.InvalidUserPrivilege selects the no-administrator
                        // message, and any other exit code selects the generic creation message.
                        StringBuilder sMessage = new StringBuilder();
                        string sErrorMessage;

                        // 詳細確認用未管理者ダイアログのCANCELボタン押下(exitコード28で終了)時のエラーメッセージはこれ
                        if (m_lmuProcess.ExitCode == (int)ExecuteError.InvalidUserPrivilege)
                        {
                            sErrorMessage = Message.ExecuteErr_CreateProcess_NoAdmin;
                        }
                        else
                        {
                            sErrorMessage = Message.ExecuteErr_CreateProcess;
                        }
                        // The exit code is appended in parentheses, so an exit code of 5 produces
                        // the chosen message followed by " (5)".
                        sMessage.AppendFormat("{0} ({1})", sErrorMessage, m_lmuProcess.ExitCode);
                        m_sLastErrorMessage = sMessage.ToString();
                        m_sLastErrorLevel = "E";
                        // Dropping the process reference makes the next ExecuteLMU try a new
                        // launch instead of reusing this exited process.
                        m_lmuProcess = null;
                        return false;
                    }
                }
            }

            // パイプクライアント作成
            if (m_PipeClient == null)
            {
                // One client is kept per running runtime and reused by the Notify methods,
                // ForceExit and ExitViewer. Every reset or shutdown path sets it back to null.
                m_PipeClient = new PipeClient();
                // The client opens the name from GetPipeNameB, which differs from the GetPipeNameA
                // name Init's server listens on. A failed open throws instead of returning false.
                if (!m_PipeClient.Open(V4CommandHelper.GetPipeNameB()))
                {
                    throw new InvalidOperationException();
                }
            }

            // 通知コマンドを送る
            int iError = 0;
            // SendNotifyCommand reports through iError, and the code below treats zero as success.
            m_v4CommandHelper.SendNotifyCommand(m_PipeClient, v4Action, NotificationID.ExecuteApp, ref iError);
            if (iError == (int)ExecuteError.TimeoutOnNotifyMessage)
            {
                m_sLastErrorMessage = Message.ExecuteErr_ProcessBusy;
                m_sLastErrorLevel = "I";
                m_lmuProcess = null;
                m_PipeClient.Dispose();
                m_PipeClient = null;
                m_PipeServer.StopRecvThread();
                m_PipeServer.StartRecvThread();
                return false;
            }
            else if (iError != 0)
            {
                StringBuilder sbMessage = new StringBuilder();
                sbMessage.AppendFormat("{0} ({1})", Message.ExecuteErr_CreateProcess, iError);
                m_sLastErrorMessage = sbMessage.ToString();
                m_sLastErrorLevel = "E";
                m_lmuProcess = null;
                m_PipeClient.Dispose();
                m_PipeClient = null;
                m_PipeServer.StopRecvThread();
                m_PipeServer.StartRecvThread();
                return false;
            }

            // ビューア・取得プロセスを起動をした状態とする。
            m_bExecute = true;

            // m_bExecute is now true, which is the condition ForceExit checks before it sends its
            // notification and waits for the runtime.
            return true;
        }

        /// <summary>
        /// 実行可能な機能かどうか検査
        /// </summary>
        private bool CanExecuteFunction(LMUAction lmuAction)
        {
            V4Action v4Action = V4CommandHelper.StringToV4Action(lmuAction.ActionId);

            // Any V4Action value not listed in this switch skips the conflict checks and goes
            // straight to the target-list checks.
            switch (v4Action)
            {
                case V4Action.LMUViewer:
                case V4Action.LMUStoreFld:
                    {
                        // For viewer and stored-folder requests, every other action blocks only
                        // when it is in the Execute state. A viewer that is only in the Viewing
                        // state does not block a new viewer.
                        if (V4CommandHelper.GetActionState(V4Action.LMUViewer) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_ProcessBusy;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUStoreFld) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_ProcessBusy;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMURecv) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUViewer_Recving;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUSelectedRecv) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUViewer_Recving;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUPeriodicalRecv) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUViewer_Recving;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUExport) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUViewer_Exporting;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                    }
                    break;
                case V4Action.LMURecv:
                case V4Action.LMUSelectedRecv:
                    {
                        if (V4CommandHelper.GetActionState(V4Action.LMUViewer) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMURecv_Viewer;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUStoreFld) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMURecv_Viewer;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        // Manual receives compare against NotExecute rather than Execute. Any
                        // non-idle state of LMURecv or LMUSelectedRecv blocks a new manual
                        // receive, while the remaining actions block only when they are in
                        // Execute.
                        if (V4CommandHelper.GetActionState(V4Action.LMURecv) != ActionState.NotExecute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMURecv_Recv;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUSelectedRecv) != ActionState.NotExecute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMURecv_Recving;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUPeriodicalRecv) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMURecv_Recving;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUExport) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMURecv_Exporting;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                    }
                    break;
                case V4Action.LMUPeriodicalRecv:
                    {
                        // A periodical receive is not checked against another periodical receive.
                        // Only viewer, manual receive and export actions in Execute state block
                        // it.
                        if (V4CommandHelper.GetActionState(V4Action.LMUViewer) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUPRecv_Viewer;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUStoreFld) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUPRecv_Viewer;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMURecv) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUPRecv_Recving;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUSelectedRecv) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUPRecv_Recving;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUExport) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUPRecv_Exporting;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                    }
                    break;
                case V4Action.LMUExport:
                    {
                        // Export is not checked against an export already running, only against
                        // viewers and receives in Execute state.
                        if (V4CommandHelper.GetActionState(V4Action.LMUViewer) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUExport_Viewer;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUStoreFld) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUExport_Viewer;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMURecv) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUExport_Recving;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUSelectedRecv) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUExport_Recving;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                        if (V4CommandHelper.GetActionState(V4Action.LMUPeriodicalRecv) == ActionState.Execute)
                        {
                            m_sLastErrorMessage = Message.ExecuteErr_LMUExport_Recving;
                            m_sLastErrorLevel = "I";
                            return false;
                        }
                    }
                    break;
            }

            // エクスポート対象なし
            if (v4Action == V4Action.LMUExport && lmuAction.TargetDeviceList.Count == 0)
            {
                // This check runs only after the conflict checks pass. For LMUExport the list is
                // the host's SelectedDeviceList passed unchanged by GetAction, so an empty
                // selection is refused here.
                m_sLastErrorMessage = Message.ExecuteErr_LMUExport_NoTarget;
                m_sLastErrorLevel = "I";
                return false;
            }

            // 定期自動回収OR選択履歴回収失敗
            if (v4Action == V4Action.LMUSelectedRecv || v4Action == V4Action.LMUPeriodicalRecv)
            {
                // For these two actions, GetAction kept only selected devices flagged
                // IsLMUTargetDevice. A selection with no such device is therefore refused even
                // when devices were selected.
                if (lmuAction.TargetDeviceList.Count == 0)
                {
                    m_sLastErrorMessage = Message.V12_ExecuteErr_LMURecv_NoTarget;
                    m_sLastErrorLevel = "I";
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// いずれかの機能が実行されているかどうかの状態取得
        /// </summary>
        private bool IsAnyActionExecuted()
        {
            // Collects the states of the six actions this class handles. Any state other than
            // NotExecute, including Viewing, counts as executed.
            var stateList = new List<ActionState>();
            stateList.Add(V4CommandHelper.GetActionState(V4Action.LMUViewer));
            stateList.Add(V4CommandHelper.GetActionState(V4Action.LMURecv));
            stateList.Add(V4CommandHelper.GetActionState(V4Action.LMUStoreFld));
            stateList.Add(V4CommandHelper.GetActionState(V4Action.LMUExport));
            stateList.Add(V4CommandHelper.GetActionState(V4Action.LMUSelectedRecv));
            stateList.Add(V4CommandHelper.GetActionState(V4Action.LMUPeriodicalRecv));

            foreach (ActionState state in stateList)
            {
                if (state != ActionState.NotExecute)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// アプリケーションコンテキストが変更されたことを通知する。
        /// </summary>
        public bool NotifyChangeAppContext(string sActionId)
        {
            // The error code from SendNotifyCommand is not checked, so this method returns true
            // whatever happens on the pipe. It uses m_PipeClient as it is, which stays null until
            // ExecuteLMU has opened it.
            int iError = 0;
            V4Action v4Action = V4CommandHelper.StringToV4Action(sActionId);
            m_v4CommandHelper.SendNotifyCommand(m_PipeClient, v4Action, NotificationID.AppContext, ref iError);
            return true;
        }

        /// <summary>
        /// ウィンドウをアクティベートするように通知する。
        /// </summary>
        public bool NotifyActivateWindow(string sActionId)
        {
            // Same pattern as NotifyChangeAppContext with the Activate notification. The result
            // does not reflect whether the runtime received it.
            int iError = 0;
            V4Action v4Action = V4CommandHelper.StringToV4Action(sActionId);
            m_v4CommandHelper.SendNotifyCommand(m_PipeClient, v4Action, NotificationID.Activate, ref iError);
            return true;
        }

        /// <summary>
        /// デバイス情報が変更されたことを通知する。
        /// </summary>
        public bool NotifyUpdateDeviceInfo(string sActionId)
        {
            // Same pattern with the UpdateInfo notification, sent over the current client without
            // checking the error code.
            int iError = 0;
            V4Action v4Action = V4CommandHelper.StringToV4Action(sActionId);
            m_v4CommandHelper.SendNotifyCommand(m_PipeClient, v4Action, NotificationID.UpdateInfo, ref iError);
            return true;
        }

        /// <summary>
        /// ログマネージャーを終了します。
        /// </summary>
        public bool ExitAction(string sActionId)
        {
            // Exitイベントを非シグナル状態に変更
            m_ExitEvent.Reset();

            // While any action is still non-idle, the runtime is left running and the event is set
            // again at once, so a waiting ExecuteLMU is not held up.
            if (IsAnyActionExecuted())
            {
                // Exitイベントをシグナル状態に変更
                m_ExitEvent.Set();
                return true;
            }

            // パイプクライアントクローズ
            m_PipeClient.Close();
            // The client is closed first, and then the code waits with no timeout for the runtime
            // to exit. m_ExitEvent stays reset throughout, so ExecuteLMU calls block until the
            // process has ended and the event is set below.
            m_PipeClient = null;

            // 起動プロセスが落ちるのを待つ
            m_lmuProcess.WaitForExit();
            m_lmuProcess = null;
            m_bExecute = false;

            // Exitイベントをシグナル状態に変更
            m_ExitEvent.Set();

            return true;
        }

        /// <summary>
        /// 終了確認が必要かどうかを確認する。
        /// </summary>
        public bool ConfirmQuit(string sActionId)
        {
            // Returns true only for a periodical-receive id when every other action is NotExecute
            // and the periodical receive itself is in Execute. Any other combination, or any other
            // action id, returns false.
            V4Action v4Action = V4CommandHelper.StringToV4Action(sActionId);
            V4CommandHelper.GetMutexName(v4Action);

            // LMUPRecvのみだったら定期取得実行中なので「プロセスを終了しますか？」を出す処理を、
            // LMUPRecv以外か他プロセスがいたら「プロセスを終了しますか？」を出さない処理を実装

            if (v4Action != V4Action.LMUPeriodicalRecv)
            {
                // 定期取得以外は終了確認しない
                return false;
            }

            if (V4CommandHelper.GetActionState(V4Action.LMUViewer) != ActionState.NotExecute)
            {
                return false;
            }

            if (V4CommandHelper.GetActionState(V4Action.LMURecv) != ActionState.NotExecute)
            {
                return false;
            }

            if (V4CommandHelper.GetActionState(V4Action.LMUStoreFld) != ActionState.NotExecute)
            {
                return false;
            }

            if (V4CommandHelper.GetActionState(V4Action.LMUExport) != ActionState.NotExecute)
            {
                return false;
            }

            if (V4CommandHelper.GetActionState(V4Action.LMUSelectedRecv) != ActionState.NotExecute)
            {
                return false;
            }

            if (V4CommandHelper.GetActionState(V4Action.LMUPeriodicalRecv) == ActionState.Execute)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// 強制終了する。
        /// </summary>
        public bool ForceExit(string sActionId)
        {
            V4Action v4Action = V4CommandHelper.StringToV4Action(sActionId);

            int iError = 0;

            // ビューア・取得プロセスを起動してない場合、処理せず、終了する。
            if (!m_bExecute)
            {
                // m_bExecute is set only by a successful ExecuteLMU. A call before any launch,
                // after a failed one or after the runtime closed returns without touching the pipe.
                return true;
            }

            // 通知コマンドを送る
            m_v4CommandHelper.SendNotifyCommand(m_PipeClient, v4Action, NotificationID.ForceExit, ref iError);

            // 起動プロセスが落ちるのを待つ
            m_lmuProcess.WaitForExit();
            // This point is reached after an untimed wait for the runtime to exit. Unlike
            // ExitAction, this path does not check other actions and does not reset m_ExitEvent.
            m_lmuProcess = null;
            m_bExecute = false;

            // パイプクライアントクローズ
            if (m_PipeClient != null)
            {
                // The client may already be null if a reset path in ExecuteLMU cleared it, so it
                // is closed only when present.
                m_PipeClient.Close();
                m_PipeClient = null;
            }

            return true;
        }

        /// <summary>
        /// プロセスの有無を返す。
        /// </summary>
        public bool IsAlive(string sActionId)
        {
            // Answers from the shared action state, not from m_lmuProcess. Any state other than
            // NotExecute, including Viewing, counts as alive.
            ActionState v4State = V4CommandHelper.GetActionState(V4CommandHelper.StringToV4Action(sActionId));

            if (ActionState.NotExecute != v4State)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// 受信イベント
        /// </summary>
        public void OnRecv(object sender, RecvEventArgs args)
        {
            // 受信データを解釈する
            XMLCommandParser xmlCommandParser = new XMLCommandParser();
            // This handler is attached to m_PipeServer.OnRecv in Init. Each message is parsed into
            // a new XMLCommandParser before its command name is examined.
            xmlCommandParser.ReadFromXML(args.DataStream);

            // OnAppExecutedを受けたら起動完了とする
            if (xmlCommandParser.CommandName == "OnAppExecuted")
            {
                // Releases the launch loop in ExecuteLMU and answers the runtime over the server
                // pipe. The command is not forwarded to OnCommandRecv subscribers.
                m_ExecuteEvent.Set();
                m_v4CommandHelper.SendResponse(m_PipeServer, xmlCommandParser);
                return;
            }

            // GetProcessIDを受けたらプロセスIDを返す
            if (xmlCommandParser.CommandName == "GetProcessID")
            {
                Process process = Process.GetCurrentProcess();
                // Adds this host process's id to the parsed arguments and sends the same parser
                // back as the response.
                xmlCommandParser.Arguments.Add("ProcessID", process.Id);
                m_v4CommandHelper.SendResponse(m_PipeServer, xmlCommandParser);
                return;
            }

            // OnCommandRecvイベント
            CommandRecvEventArgs eventArgs = new CommandRecvEventArgs();
            // All other commands go to OnCommandRecv subscribers together with the server and
            // helper, so they can send a reply. With no subscriber, the command gets no response.
            eventArgs.XMLCommandParser = xmlCommandParser;
            eventArgs.PipeServer = m_PipeServer;
            eventArgs.V4CommandHelper = m_v4CommandHelper;
            if (OnCommandRecv != null)
            {
                OnCommandRecv(this, eventArgs);
            }
        }

        #endregion

        #region ILMUPluginメソッドの実装

        /// <summary>
        /// OnDevInfoChangedイベント
        /// </summary>
        public event OnDevInfoChangedEventHandler OnDevInfoChanged;

        /// <summary>
        /// デバイス情報の設定
        /// </summary>
        public void SetDeviceInfo(Bean deviceInfo)
        {
            // A null bean throws before the lock is taken or any event is raised.
            if (deviceInfo == null)
            {
                throw new ArgumentNullException();
            }

            string sKey = deviceInfo.GetValueAsString("Key");

            lock (m_syncList)
            {
                if (m_DeviceList == null)
                {
                    // With no list yet, that is before the first GetAction, the method returns
                    // without raising OnDevInfoChanged.
                    return;
                }

                for (int i = 0; i < m_DeviceList.Count; i++)
                {
                    string sKeyTarget = m_DeviceList[i].GetValueAsString("Key");
                    if (sKey == sKeyTarget)
                    {
                        // Replaces only the first bean whose Key matches. A key that is not in the
                        // list leaves the list unchanged, but the event below is still raised with
                        // that key.
                        m_DeviceList[i] = deviceInfo;
                        break;
                    }
                }
            }

            // OnDevInfoChangedイベント
            DevInfoChangedEventArgs eventArgs = new DevInfoChangedEventArgs(sKey);
            if (OnDevInfoChanged != null)
            {
                OnDevInfoChanged(this, eventArgs);
            }
        }

        /// <summary>
        /// ビューアを終了する（動的終了不要なもの）
        /// </summary>
        private void AutoCloseViewer(string actionID)
        {
            // Runs at the end of GetAction. For viewer and stored-folder ids, a lingering viewer
            // is closed only when no action is in Execute state. Any other id does nothing.
            V4Action v4Action = V4CommandHelper.StringToV4Action(actionID);

            switch (v4Action)
            {
                case V4Action.LMUViewer:
                case V4Action.LMUStoreFld:
                    {
                        // 各ビューアにより取得プロセスが起動していなければ、ビューアを終了する。
                        // LMU ビューア
                        if (V4CommandHelper.GetActionState(V4Action.LMUViewer) == ActionState.Execute)
                        {
                            return;
                        }
                        // ストアドフォルダ
                        if (V4CommandHelper.GetActionState(V4Action.LMUStoreFld) == ActionState.Execute)
                        {
                            return;
                        }
                        // 受信ログ
                        if (V4CommandHelper.GetActionState(V4Action.LMURecv) == ActionState.Execute)
                        {
                            return;
                        }
                        // 選択取得
                        if (V4CommandHelper.GetActionState(V4Action.LMUSelectedRecv) == ActionState.Execute)
                        {
                            return;
                        }
                        // 定期取得
                        if (V4CommandHelper.GetActionState(V4Action.LMUPeriodicalRecv) == ActionState.Execute)
                        {
                            return;
                        }
                        // エクスポート
                        if (V4CommandHelper.GetActionState(V4Action.LMUExport) == ActionState.Execute)
                        {
                            return;
                        }

                        // ビューア終了
                        ExitViewer(v4Action);
                    }
                    break;

            }
        }

        /// <summary>
        /// ビューアを終了する
        /// </summary>
        private bool ExitViewer(V4Action v4Action)
        {
            // Returns true without contacting the runtime when neither viewer action is in the
            // Viewing state.
            int iError = 0;
            switch (v4Action)
            {
                case V4Action.LMUViewer:
                case V4Action.LMUStoreFld:
                    {
                        // ビューアが起動していない
                        if ((V4CommandHelper.GetActionState(V4Action.LMUViewer) != ActionState.Viewing) &&
                            (V4CommandHelper.GetActionState(V4Action.LMUStoreFld) != ActionState.Viewing))
                        {
                            return true;
                        }

                        // Exitイベントを非シグナル状態に変更
                        m_ExitEvent.Reset();

                        // 通知コマンドを送る
                        m_v4CommandHelper.SendNotifyCommand(m_PipeClient, v4Action, NotificationID.ForceExit, ref iError);

                        // Exitイベントがシグナル状態に変更されるまで待つ
                        do
                        {
                            // Pumps Windows messages in 10 ms steps until m_ExitEvent is signaled
                            // again, with no timeout. In this class, ExitAction is what sets it at
                            // the end of a shutdown.
                            Application.DoEvents();
                        } while (m_ExitEvent.WaitOne(10, false) == false);
                    }
                    return true;
            }

            // Any id other than the two viewer actions is not handled and returns false.
            return false;
        }

        /// <summary>
        /// バージョン文字列を取得する
        /// </summary>
        private string GetProductVersion()
        {
            string sVersion = string.Empty;

            // 検索対象XMLパス組み立て
            string sXMLPath = Application.StartupPath + @"\plugins\" + m_sPluginId + @"\plugin.xml";

            // XML読み込み
            XmlDocument xmlDoc = new XmlDocument();
            // Without a resolver, loading the document does not fetch external DTDs or entities.
            xmlDoc.XmlResolver = null;
            try
            {
                xmlDoc.Load(sXMLPath);
                XmlElement item = xmlDoc.DocumentElement;
                if (item == null)
                {
                    // ルート要素が取得できなければ終了
                    return null;
                }
                // GetAttribute returns an empty string when the attribute is absent, so both a
                // missing version and an empty one lead to null.
                sVersion = item.GetAttribute("version");
                if (sVersion == null || sVersion == string.Empty)
                {
                    // アトリビュートが存在しなければ終了
                    return null;
                }
            }
            catch (XmlException)
            {
                // XMLアクセスの問題があれば終了
                return null;
            }
            catch (Exception)
            {
                // その他の例外があった場合終了
                return null;
            }

            // Any exception during the load, XML or otherwise, also yields null. ExecuteLMU then
            // substitutes its fixed version string.
            return sVersion;
        }

        #endregion

        #region 初期化メソッド

        /// <summary>
        /// プラグインメインモジュールライブラリを初期化します。
        /// </summary>
        public bool Init(Bean AppContext)
        {
            // After a successful Init, repeat calls return true without rereading AppContext.
            // Dispose clears the flag, so Init can run again.
            if (m_bInitialize == true)
            {
                return true;
            }

            if (AppContext == null)
            {
                throw new ArgumentNullException();
            }

            // 必須情報を取得
            m_sLanguage = AppContext.GetValueAsString("Language");
            m_bGeneric = AppContext.GetValueAsBoolean("IsGeneric");

            // ドキュメントフォルダの取得
            string sDocumentFolder = AppContext.GetValueAsString("DocumentFolder");
            // All plugin data lives under an LMU subfolder of the host's folder, for example
            // C:\Docs becomes C:\Docs\LMU. DocumentFolder returns this combined path.
            m_sDocumentFolder = Path.Combine(sDocumentFolder, m_sPluginId);

            // 設定ファイルの保存ディレクトリの確認
            string sDocumentFolderSettings = null;
            string sDocumentFolderExport = null;
            string sDocumentFolderReceive = null;
            string sDocumentFolderJob = null;
            sDocumentFolderSettings = Path.Combine(m_sDocumentFolder, "Settings");
            sDocumentFolderExport = Path.Combine(m_sDocumentFolder, "ExportedLog");
            sDocumentFolderReceive = Path.Combine(m_sDocumentFolder, "ReceivedLog");
            sDocumentFolderJob = Path.Combine(m_sDocumentFolder, "JobLog");

            // Creates Settings, ExportedLog, ReceivedLog and JobLog when they are absent.
            // CreateDirectory also creates the LMU parent, and any I/O exception here propagates
            // out of Init.
            if (Directory.Exists(sDocumentFolderSettings) == false)
            {
                Directory.CreateDirectory(sDocumentFolderSettings);
            }
            if (Directory.Exists(sDocumentFolderExport) == false)
            {
                Directory.CreateDirectory(sDocumentFolderExport);
            }
            if (Directory.Exists(sDocumentFolderReceive) == false)
            {
                Directory.CreateDirectory(sDocumentFolderReceive);
            }
            if (Directory.Exists(sDocumentFolderJob) == false)
            {
                Directory.CreateDirectory(sDocumentFolderJob);
            }

            // 以前のバージョンのLMUの標準設定画面での設定をコピーする

            // 前回移動したかどうかのフラグ
            // 新の設定ファイルがなかったが古い方があったとき1度移動した場合はtrueになる。
            bool isAlreadyMove = false;

            // 古い設定ファイルの場所を取得
            string sOldVersionSetupFilePath = null;
            string sOldFileName = null;
            string sNewFileName = null;

            // Which HKLM key is opened, read-only, depends on the IsGeneric flag. A missing key or
            // a missing OldVersionSetupFilePath value skips the migration entirely.
            string KeyNameUnderSoftWareBranded = @"Software\DRADEVIO\Log Management Utility";
            string KeyNameUnderSoftWareGeneric = @"Software\MFP Utility\Log Management Utility";

            //どちらの場合でも、値名"OldVersionSetupFilePath"で文字列値を取得する。
            using (RegistryKey regKey = Registry.LocalMachine.OpenSubKey(m_bGeneric ? KeyNameUnderSoftWareGeneric : KeyNameUnderSoftWareBranded, false))
            {
                if (regKey != null)
                {
                    object objKeyOldVersionSetupFilePath = regKey.GetValue("OldVersionSetupFilePath");
                    if (objKeyOldVersionSetupFilePath != null)
                    {
                        // The value is cast directly, so a registry value stored as a non-string
                        // type throws here.
                        sOldVersionSetupFilePath = (string)objKeyOldVersionSetupFilePath;
                        sOldFileName = Path.Combine(sOldVersionSetupFilePath, @"LogUser.ini");
                        sNewFileName = Path.Combine(sDocumentFolderSettings, @"LogUser.ini");

                        // 新の設定ファイルが無かったら古い方の設定ファイルを移動
                        if (File.Exists(sOldFileName) && !File.Exists(sNewFileName))
                        {
                            // The old LogUser.ini is moved, not copied, and only when the new one
                            // does not exist. A later Init finds the new file and does not move
                            // anything again.
                            File.Move(sOldFileName, sNewFileName);
                            isAlreadyMove = true;
                        }
                    }
                }
            }

            //新Backup.iniに[BACKUP]Backup.RecvLogDirの値が記録されているときはLogUser.iniの古いSetup.LogSaveDirを上書きする
            if (isAlreadyMove)
            {
                // Backup.iniのパスを組み立てる
                string sOldBackupFile = Path.Combine(sOldVersionSetupFilePath, @"Backup.ini");

                string sBackupLogSaveDir = null;
                // After a move, Backup.RecvLogDir from the old Backup.ini, when it can be read,
                // overwrites Setup.LogSaveDir in the moved LogUser.ini. ProfIO works on whichever
                // file SetFileName named last, so each Read or Write applies to the file set just
                // before it.
                if (ProfIO.SetFileName(sOldBackupFile) && ProfIO.Read("BACKUP", "Backup.RecvLogDir", ref sBackupLogSaveDir))
                {
                    //LogUser.iniのパスを組み立てる
                    if (ProfIO.SetFileName(sNewFileName))
                    {
                        //Setup.LogSaveDirに[BACKUP]Backup.RecvLogDirの値を書き込む
                        ProfIO.Write("Setup", "Setup.LogSaveDir", sBackupLogSaveDir);
                    }
                }
            }

            // パイプが生成出来るかどうか確認するために一旦生成する
            PipeServer pipeServer = new PipeServer();
            // The server is kept only after both Create and StartRecvThread succeed. On failure
            // Init returns false with m_bInitialize still false, so a later call tries again.
            if (!pipeServer.Create(V4CommandHelper.GetPipeNameA()))
            {
                return false;
            }

            if (!pipeServer.StartRecvThread())
            {
                pipeServer.Dispose();
                return false;
            }
            m_PipeServer = pipeServer;
            // Every message from then on goes through OnRecv, including the OnAppExecuted signal
            // that ExecuteLMU waits for.
            m_PipeServer.OnRecv += new RecvEventHandler(OnRecv);

            m_bInitialize = true;

            return true;
        }

        /// <summary>
        /// 選択したデバイスを確認する。
        /// デバイス情報のコピーがここには渡されます。is_*など変更してもCoreのデバイスリストの値への影響はありません。
        /// </summary>
        public bool ConfirmSelectedDevice(string extensionID, string actionID, List<Bean> DeviceList, StringCollection SelectedDeviceList)
        {
            // Accepts every selection without inspecting it.
            return true;
        }

        /// <summary>
        /// LMUプラグインが提供する機能（Action）のインスタンスを生成します。
        /// </summary>
        public List<IAction> GetAction(string extensionID, string actionID, List<Bean> DeviceList, StringCollection SelectedDeviceList)
        {
            IAction action;

            List<IAction> actionList = new List<IAction>();

            // デバイス情報を格納（起動メソッド内でPSDACoreから参照できるようにする）
            switch (actionID)
            {
                // Viewer, receive and export pass the host's selection through unchanged as the
                // target list.
                case "LMUViewer":

                case "LMURecv":

                case "LMUExport":

                    // 対象機種しか渡ってこない前提で対象を限定しない

                    action = new LMUAction(this)
                    {
                        TargetDeviceList = SelectedDeviceList,
                        PluginId = m_sPluginId,
                        ExtensionId = extensionID,
                        ActionId = actionID
                    };
                    break;

                case "LMUFileOpen":

                    // File open does not act on devices, so it gets an empty target list.
                    action = new LMUAction(this)
                    {
                        TargetDeviceList = new StringCollection(),
                        PluginId = m_sPluginId,
                        ExtensionId = extensionID,
                        ActionId = actionID
                    };
                    break;

                case "LMUSelectedRecv":
                case "LMUPeriodicalRecv":

                    LMUAction lmuAction = new LMUAction(this);
                    StringCollection sHashKey = new StringCollection();
                    // 対象機からのみデバイスキーを格納
                    foreach (var bean in DeviceList)
                    {
                        var key = bean.GetValueAsString("Key");
                        // An empty selection means every device in DeviceList is considered, and
                        // only beans flagged IsLMUTargetDevice are kept. For example, selected
                        // keys A and B, with only A flagged, give a target list containing just A.
                        if (SelectedDeviceList.Count == 0 || SelectedDeviceList.Contains(key))
                        {
                            if (bean.GetValueAsBoolean("IsLMUTargetDevice"))
                            {
                                sHashKey.Add(key);
                            }
                        }
                    }
                    lmuAction.TargetDeviceList = sHashKey;
                    lmuAction.PluginId = m_sPluginId;
                    lmuAction.ExtensionId = extensionID;
                    lmuAction.ActionId = actionID;
                    action = lmuAction;
                    break;

                case "LMUOption":

                    action = new LMUOption(this)
                    {
                        TargetDeviceList = SelectedDeviceList,
                        PluginId = m_sPluginId,
                        ExtensionId = extensionID,
                        ActionId = actionID
                    };
                    break;

                default:
                    // Unknown ids return null before m_DeviceList is replaced or any viewer is
                    // closed.
                    return null;
            }

            actionList.Add(action);

            // LMUビューア or 受信ログ閲覧or受信ログ表示実行後、ビューアが起動していたら、LMUビューアを終了する。
            lock (m_syncList)
            {
                // The host's list is stored as given, under the lock. GetDeviceInfo and
                // SetDeviceInfo work on this list until the next GetAction.
                m_DeviceList = DeviceList;
            }

            // ビューアを終了
            AutoCloseViewer(actionID);

            foreach (Bean bean in DeviceList)
            {
                // The MAC value is upper-cased and its colons removed. This is the same form
                // GetInternalSaveJobLogSettingFileName uses in its file name, so the flag is keyed
                // consistently.
                string macAddress = bean.GetValueAsString("MacAddress").ToUpper();
                macAddress = macAddress.Replace(":", "");

                bool bSaveJobLog = GetSaveJobLogFlag(bean);
                // Every successful GetAction refreshes one job-log flag per device in the static
                // list on LMUAction. Each flag is read from that device's LMULib settings file, or
                // false when the file is missing.
                LMUAction.m_SaveJobLogList.SetSaveFlag(macAddress, bSaveJobLog);
            }

            return actionList;
        }

        /// <summary>
        /// LMUプラグインが提供する画面（DeviceRegistPanel）のインスタンスを生成します。
        /// </summary>
        public IDeviceRegistPanel GetRegistDevicePanel(string categoryName)
        {
            IDeviceRegistPanel panel;

            // Only LMURegPanel yields a panel, built around this plugin instance. Any other
            // category returns null.
            switch (categoryName)
            {
                // LMU設定
                case "LMURegPanel":
                    panel = new LMURegistPanel(this);
                    break;
                default:
                    panel = null;
                    break;
            }

            return panel;
        }

        /// <summary>
        /// LMUプラグインが提供する対象機判定フックのインスタンスを生成します。
        /// </summary>
        public IIsTargetDeviceHook GetTargetDeviceHook(string extensionID, string hookID)
        {
            IIsTargetDeviceHook hook;

            // Only LMUIsTargetDeviceHook yields a hook, and any other id returns null. The
            // extension id is not used.
            switch (hookID)
            {
                case "LMUIsTargetDeviceHook":
                    hook = new IsTargetDeviceLMUViewer(this);
                    break;
                default:
                    hook = null;
                    break;
            }

            return hook;
        }

        /// <summary>
        /// LMUプラグインが提供するデバイス読込フックのインスタンスを生成します。
        /// </summary>
        public IDeviceImportHook GetDeviceImportHook(string extensionID, string hookID)
        {
            IDeviceImportHook hook;

            // Only LMUImportHook yields a hook, which receives this plugin instance. Other ids
            // return null.
            switch (hookID)
            {
                case "LMUImportHook":
                    hook = new DeviceImportHook(this);
                    break;
                default:
                    hook = null;
                    break;
            }

            return hook;
        }

        /// <summary>
        /// LMUプラグインが提供するデバイス削除フックのインスタンスを生成します。
        /// </summary>
        public IDeviceDeleteHook GetDeviceDeleteHook(string extensionID, string hookID)
        {
            IDeviceDeleteHook hook;

            // Only LMUDeviceListDeleteHook yields a hook. Other ids return null whatever the
            // extension id.
            switch (hookID)
            {
                case "LMUDeviceListDeleteHook":
                    hook = new LMUDeviceDeleteHook(this);
                    break;
                default:
                    hook = null;
                    break;
            }

            return hook;
        }

        /// <summary>
        /// プラグインライブラリを破棄します。
        /// </summary>
        public void Dispose()
        {

            // Stops the receive thread before disposing the server, then clears the init flag so
            // Init can run again. The runtime process, pipe client and m_bSingleInst are not
            // touched here.
            if (m_PipeServer != null)
            {
                m_PipeServer.StopRecvThread();
                m_PipeServer.Dispose();
                m_PipeServer = null;
            }

            m_bInitialize = false;
        }

        /// <summary>
        /// Reads Setup.LogSaveDir from Settings\LogUser.ini and falls back to ReceivedLog under
        /// DocumentFolder when the read fails. RecvLog is appended in both cases, for example
        /// C:\Docs\LMU\ReceivedLog\RecvLog.
        /// </summary>
        public string GetInternalLogSaveDirRoot()
        {
            // 設定データに保存された値を優先する
            ProfIO.SetFileName(Path.Combine(this.DocumentFolder, @"Settings\LogUser.ini"));
            string sDirectory = null;
            if (!ProfIO.Read("Setup", "Setup.LogSaveDir", ref sDirectory))
            {
                sDirectory = Path.Combine(this.DocumentFolder, @"ReceivedLog");
            }

            // ログデータ用サブフォルダまで付けた文字列を返す
            sDirectory = Path.Combine(sDirectory, "RecvLog");

            return sDirectory;
        }

        /// <summary>
        /// Appends the device's MAC value with colons removed to the root. Case is kept as stored
        /// here, unlike the job-log file name, which upper-cases it.
        /// </summary>
        public string GetInternalLogSaveDirSub(Bean bean)
        {
            string root = this.GetInternalLogSaveDirRoot();

            // MACアドレスはコロンを除いた文字列に編集する。
            string macAddress = bean.GetValueAsString("MacAddress");
            macAddress = macAddress.Replace(":", "");

            var sub = Path.Combine(root, macAddress);
            return sub;
        }

        /// <summary>
        /// Produces Settings\Setting-&lt;MAC&gt;.dat under DocumentFolder, with colons removed and
        /// the letter case of the stored value kept.
        /// </summary>
        public string GetInternalDeviceSettingFileName(Bean bean)
        {
            // デバイスごとの設定ファイルをSettingフォルダに保存する
            string dir = Path.Combine(this.DocumentFolder, @"Settings");
            // 設定ファイル名はここで組み立てる。
            string macAddress = bean.GetValueAsString("MacAddress");
            macAddress = macAddress.Replace(":", "");

            string file = String.Format("Setting-{0}.dat", macAddress);
            var fileName = Path.Combine(dir, file);
            return fileName;


        }

        /// <summary>
        /// ジョブ履歴情報保存先の取得
        /// </summary>
        /// <returns>保存先</returns>
        public string GetInternalSaveJobLogSettingFileName(Bean bean)
        {
            // デバイスごとの設定ファイルをSettingフォルダに保存する
            string dir = Path.Combine(this.DocumentFolder, @"Settings");
            // 設定ファイル名はここで組み立てる。
            string macAddress = bean.GetValueAsString("MacAddress").ToUpper();
            macAddress = macAddress.Replace(":", "");

            // The MAC is upper-cased here, so the same device maps to one file whatever case the
            // bean holds.
            string file = String.Format("LMULib-Setting-{0}.xml", macAddress);
            var fileName = Path.Combine(dir, file);
            return fileName;
        }

        /// <summary>
        /// ジョブ履歴情報の保存の設定取得
        /// </summary>
        /// <returns>ジョブ履歴情報の保存の設定値</returns>
        public bool GetSaveJobLogFlag(Bean bean)
        {
            bool bFlag = false;
            string fileName = GetInternalSaveJobLogSettingFileName(bean);

            // A device with no settings file reads as false without opening anything.
            if (!File.Exists(fileName))
            {
                return false;
            }

            try
            {
                using (XmlTextReader xmlReader = new XmlTextReader(fileName))
                {
                    xmlReader.XmlResolver = null;
                    while (xmlReader.Read())
                    {
                        if (xmlReader.NodeType == XmlNodeType.Element)
                        {
                            // Reading stops with false as soon as a Setting element does not have
                            // id LMULib and version 1.0.
                            if (xmlReader.Name == "Setting" &&
                                (xmlReader.GetAttribute("id") != "LMULib" || xmlReader.GetAttribute("version") != "1.0"))
                            {
                                break;
                            }

                            if (xmlReader.Name == "SaveJobLog")
                            {
                                // Only the exact lowercase text true sets the flag. Any other
                                // text, including True or TRUE, reads as false.
                                bFlag = xmlReader.ReadString() == "true" ? true : false;
                                break;
                            }
                        }
                    }
                }
            }
            catch
            {
                // Any exception while reading, such as malformed XML, also yields false.
                return false;
            }

            return bFlag;
        }

        /// <summary>
        /// ジョブ履歴情報の保存の設定保存
        /// </summary>
        /// <param name="sFlag">ジョブ履歴情報の保存(TRUE / FALSE)</param>
        /// <returns>保存できた場合はtrue</returns>
        public bool SetSaveJobLogFlag(Bean bean, string sFlag)
        {
            string fileName = GetInternalSaveJobLogSettingFileName(bean);

            try
            {
                // Creating the writer with a path creates or overwrites the file. The result is a
                // Setting root with id LMULib and version 1.0 around one SaveJobLog element
                // holding sFlag verbatim, which is the shape GetSaveJobLogFlag checks.
                XmlTextWriter xmlWriter = new XmlTextWriter(fileName, Encoding.UTF8);
                xmlWriter.Formatting = Formatting.Indented;
                xmlWriter.Indentation = 4;

                xmlWriter.WriteStartDocument();
                xmlWriter.WriteWhitespace("\r\n");
                xmlWriter.WriteStartElement("Setting");
                xmlWriter.WriteAttributeString("id", "LMULib");
                xmlWriter.WriteAttributeString("version", "1.0");
                xmlWriter.WriteElementString("SaveJobLog", sFlag);
                xmlWriter.WriteEndElement();
                xmlWriter.WriteEndDocument();

                xmlWriter.Close();
            }
            catch (Exception)
            {
                // Any failure while writing returns false to the caller.
                return false;
            }

            return true;
        }

        /// <summary>
        /// ランタイムのディレクトリを取得
        /// </summary>
        public static string GetRuntimeDir()
        {
            // Based on the executable's folder, while ExecuteLMU builds its runtime path from
            // Application.StartupPath.
            string dir = Path.GetDirectoryName(Application.ExecutablePath);
            dir = Path.Combine(dir, @"plugins\LMU\runtime");
            return dir;
        }

        /// <summary>
        /// 指定したURLのHTMLヘルプを表示する
        /// </summary>
        /// <param name="parent"></param>
        /// <param name="sURL">ヘルプトピックをルートパス＋ファイル名で記載してください。</param>
        public static void ShowHtmlHelp(Control parent, string sURL)
        {
            // HTMLヘルプのファイル名を取得
            string sHelpFile = Path.Combine(GetRuntimeDir(), Message.Path_HtmlHelp);

            // チェック
            if (File.Exists(sHelpFile) == false)
            {
                // A missing help file only produces a warning. ShowHelp below is still called with
                // the same path.
                MessageBox.Show(Message.Common_Helpfile_NotFound, Application.ProductName,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            System.Windows.Forms.Help.ShowHelp(parent, sHelpFile, HelpNavigator.Topic, sURL);
        }

        /// <summary>
        /// 指定したディレクトリへアクセス可能かどうかのチェック
        /// </summary>
        /// <param name="sDir">ディレクトリのパス</param>
        /// <returns>アクセス可能ならばtrue、アクセスできない場合はfalse</returns>
        public static bool IsDirectoryAccessible(string sDir)
        {
            // フォルダ存在チェックだけでは不十分なので、実際にファイルを書き込み・読み込みして確認する
            string sFile = Path.GetRandomFileName();

            // A random file name keeps the probe from touching an existing file in the folder.
            string sPath = Path.Combine(sDir, sFile);

            try
            {
                // Creates the folder if needed, writes a single zero byte, then reopens the file
                // and reads it back, so both write and read access are checked.
                Directory.CreateDirectory(sDir);
                FileStream file = File.Open(sPath, FileMode.Create, FileAccess.Write);
                file.WriteByte(0x0);
                file.Close();
                FileStream file2 = File.Open(sPath, FileMode.Open, FileAccess.Read);
                file2.ReadByte();
                file2.Close();
            }
            catch (UnauthorizedAccessException)
            {
                // Access and I/O failures return false. Other exceptions, such as an invalid path
                // argument, propagate to the caller after the finally block runs.
                return false;
            }
            catch (IOException)
            {
                return false;
            }
            finally
            {
                // The probe file is removed whatever the outcome, and a failed delete is ignored
                // so it does not change the result.
                if (File.Exists(sPath))
                {
                    try
                    {
                        File.Delete(sPath);
                    }
                    catch (Exception)
                    {

                    }
                }
            }

            return true;
        }

        #endregion
    }
}
