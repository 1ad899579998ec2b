/*
 * Options dialog for the LMU plugin that also acts as a host action. Init stores the context
 * beans, and Execute checks six LMU action states and three folder conditions before showing the
 * form modally. On load the form builds three tree nodes and three settings panels in the same
 * order, so a node's Index is also the index into panelSetting.Controls and into the help topic
 * switch. Leaving a node or pressing OK first asks the current panel to validate, and OK then
 * saves every panel before closing. The device and folder queries forward to the owning LMUPlugin.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Collections.Specialized;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginEvent;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;


namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// LMUオプションクラス
    /// </summary>
    public partial class LMUOption : Form, IAction
    {
        /// <summary>
        /// The owning plugin, set once in the constructor. DocumentFolder, the log directory
        /// queries and Execute's folder checks all dereference it, so a null plugin makes them
        /// throw NullReferenceException.
        /// </summary>
        private LMUPlugin m_lmuPlugin;
        protected string m_sPluginId;
        protected string m_sExtensionId;
        protected string m_sActionId;
        /// <summary>
        /// Set by the host through TargetDeviceList. TargetDeviceCount reads its Count directly, so
        /// it must be assigned before that property is read.
        /// </summary>
        protected StringCollection m_TargetDeviceList;
        private Bean m_AppContext;
        private Bean m_AccessInfoBean;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public LMUOption(LMUPlugin lmuPlugin)
        {
            m_lmuPlugin = lmuPlugin;

            // Builds the controls and wires the Load, FormClosed, HelpRequested, tree select, OK,
            // Cancel and help link handlers. The settings panels are not created here but in the
            // Load handler.
            InitializeComponent();
        }

        #region - IAction メンバ -

        /// <summary>
        /// 初期化処理
        /// </summary>
        /// <param name="AppContext">
        /// Beanオブジェクト。
        /// 親アプリケーションが保持しているBeanを渡す。
        /// </param>
        /// <param name="accessInfoBean">
        /// デバイスアクセス情報Beanオブジェクト。
        /// </param>
        /// <returns>
        /// 処理の結果を返す。
        /// 成功した場合はTrue、失敗した場合はFalseを返す。
        /// </returns>
        public bool Init(Bean AppContext, Bean accessInfoBean)
        {
            // The two beans are stored without any check, and the method reports success
            // unconditionally.
            m_AppContext = AppContext;
            m_AccessInfoBean = accessInfoBean;
            return true;
        }

        /// <summary>
        /// メニューから処理が選択された時の処理
        /// </summary>
        /// <param name="parent">
        /// 親フォームクラス　
        /// 処理はモーダルダイアログ表示となるので、
        /// 親フォームを渡す必要がある。
        /// </param>
        /// <returns>
        /// 処理の結果を返す。
        /// 成功した場合はTrue、失敗した場合はFalseを返す。
        /// </returns>
        public bool Execute(Form parent)
        {
            // The dialog must not open while any LMU action is running, so all six action states
            // are collected first.
            List<ActionState> actionStates = new List<ActionState>();
            actionStates.Add(V4CommandHelper.GetActionState(V4Action.LMUViewer));
            actionStates.Add(V4CommandHelper.GetActionState(V4Action.LMURecv));
            actionStates.Add(V4CommandHelper.GetActionState(V4Action.LMUStoreFld));
            actionStates.Add(V4CommandHelper.GetActionState(V4Action.LMUExport));
            actionStates.Add(V4CommandHelper.GetActionState(V4Action.LMUSelectedRecv));
            actionStates.Add(V4CommandHelper.GetActionState(V4Action.LMUPeriodicalRecv));
            // The first busy action ends the loop, so the message box appears at most once however
            // many actions are running.
            foreach (ActionState state in actionStates)
            {
                // Any state other than NotExecute stops the dialog from opening. True is still returned,
                // so the caller treats the action as handled.
                if (state != ActionState.NotExecute)
                {
                    MessageBox.Show(Message.Option_LMU_Executing,
                            Application.ProductName,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information);
                    return true;
                }
            }

            // Three folder checks follow in a fixed order: the log save directory type, access to
            // that directory, then access to the auto export directory. Each check shows its own
            // dialog only when it fails. Any result other than OK abandons the options dialog, yet
            // true is still returned.
            LogSaveDirChange logSaveDirChange = new LogSaveDirChange();
            // Each check object gets the plugin's document folder before it is asked, since that
            // folder is the only input passed to it here.
            logSaveDirChange.SetDocumentFolder(m_lmuPlugin.DocumentFolder);
            if (!logSaveDirChange.IsLogSaveDirNTFS())
            {
                // An OK result lets execution go on to the next check, so the user can continue
                // past a failed one.
                if (logSaveDirChange.ShowDialog() != DialogResult.OK)
                {
                    return true;
                }
            }

            LogSaveDirAccessDeny logSaveDirAccessDeny = new LogSaveDirAccessDeny();
            logSaveDirAccessDeny.SetDocumentFolder(m_lmuPlugin.DocumentFolder);
            if (!logSaveDirAccessDeny.IsLogSaveDirAccessible())
            {
                if (logSaveDirAccessDeny.ShowDialog() != DialogResult.OK)
                {
                    return true;
                }
            }

            AutoExportDirAccessDeny autoExportDirAccessDeny = new AutoExportDirAccessDeny();
            autoExportDirAccessDeny.SetDocumentFolder(m_lmuPlugin.DocumentFolder);
            if (!autoExportDirAccessDeny.IsAutoExportDirAccessible())
            {
                if (autoExportDirAccessDeny.ShowDialog() != DialogResult.OK)
                {
                    return true;
                }
            }

            // The dialog result is ignored here because saving happens inside the OK handler. The
            // method reports true either way.
            this.ShowDialog(parent);
            return true;
        }

        public string GetInternalLogSaveDirRoot()
        {
            return m_lmuPlugin.GetInternalLogSaveDirRoot();
        }

        /// <summary>
        /// sKey selects the device whose information decides the sub-directory.
        /// </summary>
        public string GetInternalLogSaveDirSub(string sKey)
        {
            // Two-step lookup through the plugin: the key yields a device information bean, and
            // the sub-directory is then derived from that bean.
            DRADEVIO.bt.psda.Core.DataContainer.BeanDefine.Bean deviceInfo = m_lmuPlugin.GetDeviceInfo(sKey);
            return m_lmuPlugin.GetInternalLogSaveDirSub(deviceInfo);
        }

        /// <summary>
        /// ターゲットとなるデバイスのリストを設定する
        /// </summary>
        /// <value>
        /// ターゲットとなるデバイスのリスト
        /// </value>
        public StringCollection TargetDeviceList
        {
            set
            {
                m_TargetDeviceList = value;
            }
            get
            {
                return m_TargetDeviceList;
            }
        }

        /// <summary>
        /// プラグインIDを設定する
        /// </summary>
        /// <value>
        /// プラグインID
        /// </value>
        public string PluginId
        {
            set
            {
                m_sPluginId = value;
            }
            get
            {
                return m_sPluginId;
            }
        }

        /// <summary>
        /// プラグイン拡張IDを設定する
        /// </summary>
        /// <value>
        /// 拡張機能ID
        /// </value>
        public string ExtensionId
        {
            set
            {
                m_sExtensionId = value;
            }
            get
            {
                return m_sExtensionId;
            }
        }

        /// <summary>
        /// アクションIDを設定する
        /// </summary>
        /// <value>
        /// アクションID
        /// </value>
        public string ActionId
        {
            set
            {
                m_sActionId = value;
            }
            get
            {
                return m_sActionId;
            }
        }

        /// <summary>
        /// オブジェクトの生存確認
        /// </summary>
        /// <returns>
        /// 処理の結果を返す。
        /// 生存している場合はTrue、生存していない場合はFalseを返す。
        /// </returns>
        public bool IsAlive()
        {
            // Returns true unconditionally, including after the dialog has been closed.
            return true;
        }

        /// <summary>
        /// 前回のエラーメッセージを取得する
        /// </summary>
        /// <returns>
        /// エラーメッセージ
        /// </returns>
        public String GetLastErrorMessage()
        {
            // No error state is kept, so callers get null every time.
            return null;
        }

        /// <summary>
        /// 前回のエラーレベルを取得する
        /// </summary>
        /// <returns>
        /// エラーレベル
        /// </returns>
        public String GetLastErrorLevel()
        {
            // Like the error message, the level is always null.
            return null;
        }

        /// <summary>
        /// アプリケーション情報を変更する
        /// </summary>
        /// <param name="AppContext">
        /// Beanオブジェクト。
        /// 親アプリケーションが保持しているBeanを渡す。
        /// </param>
        public void ChangeAppContext(Bean AppContext)
        {
            // Context changes are ignored by this dialog.
            return;
        }

        /// <summary>
        /// ウィンドウ表示状態を変更する
        /// </summary>
        /// <param name="WindowsState">
        /// ウィンドウ表示状態を文字列で渡す。
        /// </param>
        public void ChangeWindowState(String WindowsState)
        {
            // Window state changes are ignored as well.
            return;
        }

        /// <summary>
        /// アプリケーション終了時の確認
        /// </summary>
        /// <returns>
        /// 確認の結果を返す。　終了してよい場合はTrue、他の設定を有している等の理由で終了させたくない場合はFalse
        /// </returns>
        public bool ConfirmQuit()
        {
            // Never holds back application exit.
            return true;
        }

        /// <summary>
        /// アプリケーション終了時、データを保存する
        /// </summary>
        public void DoQuit()
        {
            // Nothing is saved at exit; settings are written only by the OK handler.
            return;
        }

        /// <summary>
        /// デバイス情報変更排他制御をする
        /// </summary>
        public event EventHandler<EditLockEventArgs> OnDeviceInfoEditLock;

        /// <summary>
        /// デバイスアクセスが発生したことをを通知する
        /// </summary>
        public event EventHandler<DeviceAccessEventArgs> OnAccess;

        /// <summary>
        /// デバイスアクセスの解除が発生したことを通知する
        /// </summary>
        public event EventHandler<DeviceAccessEventArgs> OnExit;

        public event EventHandler<DeviceInfoChangedEventArgs> OnDeviceInfoChanged;

        #endregion

        public string DocumentFolder
        {
            get
            {
                // Read through to the plugin on each access, not cached.
                return m_lmuPlugin.DocumentFolder;
            }
        }

        public int TargetDeviceCount
        {
            get
            {
                // Throws NullReferenceException if TargetDeviceList has not been set.
                return m_TargetDeviceList.Count;
            }
        }

        private void LMUOption_Load(object sender, EventArgs e)
        {
            // Nodes and panels are added in the same order so that node index i selects panel i.
            // Adding a node or a panel to only one of the lists breaks BeforeSelect, AfterSelect,
            // the OK handler and the help lookup.
            this.treeViewGroup.Nodes.Add(Message.Option_Group_RecvLog);
            this.treeViewGroup.Nodes.Add(Message.Option_Group_AutoExport);
            this.treeViewGroup.Nodes.Add(Message.Option_Group_PeriodicalRecv);

            this.panelSetting.Controls.Add(new OptionRecvLogPanel());
            this.panelSetting.Controls.Add(new OptionAutoExportPanel());
            this.panelSetting.Controls.Add(new OptionPeriodicalRecvPanel());

            Utility.InitFormStyle(this);
            // Each panel receives this form through SetParent. The cast throws
            // InvalidCastException if any control in panelSetting does not implement
            // ILMUOptionPannel.
            foreach (Control panel in this.panelSetting.Controls)
            {
                ((ILMUOptionPannel)panel).SetParent(this);
            }
            // Only the first panel is shown explicitly. Selecting node 0 next raises AfterSelect,
            // which hides the other two; while no node is selected yet, BeforeSelect lets that
            // change through.
            this.panelSetting.Controls[0].Show();
            this.treeViewGroup.SelectedNode = this.treeViewGroup.Nodes[0];
        }

        private void LMUOption_FormClosed(object sender, FormClosedEventArgs e)
        {
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            // With no node selected, nothing is validated or saved and the dialog stays open.
            if (this.treeViewGroup.SelectedNode == null)
            {
                return;
            }
            // Only the panel for the selected node is validated here. The other panels were
            // checked when the user left them, because BeforeSelect refuses to leave a panel that
            // fails its check.
            int index = this.treeViewGroup.SelectedNode.Index;
            if (!((ILMUOptionPannel)this.panelSetting.Controls[index]).CheckSettings())
            {
                return;
            }
            // Every panel saves in panel order, including panels the user never opened.
            foreach (Control panel in this.panelSetting.Controls)
            {
                ((ILMUOptionPannel)panel).DoSaveSettingsToFile();
            }

            Close();
        }

        private void buttonCancel_Click(object sender, EventArgs e)
        {
            // Closes without saving. buttonCancel is also the form's CancelButton, so Escape does
            // the same.
            Close();
        }

        private void linkLabelHelp_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            ShowHtmlHelp();
        }

        /// <summary>
        /// Pressing F1 leads to the same topic lookup as the help link.
        /// </summary>
        private void LMUOption_HelpRequested(object sender, HelpEventArgs hlpevent)
        {
            ShowHtmlHelp();
        }

        private void treeViewGroup_BeforeSelect(object sender, TreeViewCancelEventArgs e)
        {
            // During Load there is no previous node, so the first selection is not validated.
            if (this.treeViewGroup.SelectedNode == null)
            {
                return;
            }

            // SelectedNode still holds the node being left at this point, so it is the old panel
            // that is checked, not the new one. A failed CheckSettings cancels the change and
            // keeps the user on that panel.
            int index = this.treeViewGroup.SelectedNode.Index;
            if (!((ILMUOptionPannel)this.panelSetting.Controls[index]).CheckSettings())
            {
                e.Cancel = true;
            }
        }

        private void treeViewGroup_AfterSelect(object sender, TreeViewEventArgs e)
        {
            // Shows exactly the panel whose index equals the new node's index and hides all the
            // others. For example, with three panels and node 1 selected, panels 0 and 2 are
            // hidden.
            for (int i = 0; i < this.panelSetting.Controls.Count; i++)
            {
                if (i == e.Node.Index)
                {
                    this.panelSetting.Controls[i].Show();
                }
                else
                {
                    this.panelSetting.Controls[i].Hide();
                }
            }
        }

        private void ShowHtmlHelp()
        {
            string url;
            // Indexes 0, 1 and 2 pick the receive log, auto export and periodical receive help
            // pages, matching the order in which Load added the nodes. With no node selected,
            // reading Index throws NullReferenceException.
            switch (this.treeViewGroup.SelectedNode.Index)
            {
                case 0:
                    url = "/files/07_Setting/02_Option/01_RecvLog.htm";
                    break;
                case 1:
                    url = "/files/07_Setting/02_Option/02_AutoExport.htm";
                    break;
                case 2:
                    url = "/files/07_Setting/02_Option/03_PeriodicalRecv.htm";
                    break;
                default:
                    // Reaching this case means the node count and this switch no longer match, so
                    // ApplicationException is thrown rather than showing another page.
                    throw new ApplicationException();
            }
            // The help page path is passed, with this form as owner, to the plugin's static help
            // method.
            LMUPlugin.ShowHtmlHelp(this, url);
        }
    }
}
