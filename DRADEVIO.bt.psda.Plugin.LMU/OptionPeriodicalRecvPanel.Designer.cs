namespace DRADEVIO.bt.psda.Plugin.LMU
{
    partial class OptionPeriodicalRecvPanel
    {
        /// <summary> 
        /// 必要なデザイナー変数です。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// 使用中のリソースをすべてクリーンアップします。
        /// </summary>
        /// <param name="disposing">マネージ リソースを破棄する場合は true を指定し、その他の場合は false を指定します。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region コンポーネント デザイナで生成されたコード

        /// <summary> 
        /// デザイナ サポートに必要なメソッドです。このメソッドの内容を 
        /// コード エディタで変更しないでください。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(OptionPeriodicalRecvPanel));
            this.groupBoxSpan = new System.Windows.Forms.GroupBox();
            this.labelSpan = new System.Windows.Forms.Label();
            this.comboBoxSpan = new System.Windows.Forms.ComboBox();
            this.groupBoxExecute = new System.Windows.Forms.GroupBox();
            this.checkBoxOnlyTasktray = new System.Windows.Forms.CheckBox();
            this.checkBoxMinimize = new System.Windows.Forms.CheckBox();
            this.checkBoxExecute = new System.Windows.Forms.CheckBox();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.groupBoxSpan.SuspendLayout();
            this.groupBoxExecute.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBoxSpan
            // 
            this.groupBoxSpan.AccessibleDescription = null;
            this.groupBoxSpan.AccessibleName = null;
            resources.ApplyResources(this.groupBoxSpan, "groupBoxSpan");
            this.groupBoxSpan.BackgroundImage = null;
            this.groupBoxSpan.Controls.Add(this.labelSpan);
            this.groupBoxSpan.Controls.Add(this.comboBoxSpan);
            this.groupBoxSpan.Font = null;
            this.groupBoxSpan.Name = "groupBoxSpan";
            this.groupBoxSpan.TabStop = false;
            this.toolTip1.SetToolTip(this.groupBoxSpan, resources.GetString("groupBoxSpan.ToolTip"));
            // 
            // labelSpan
            // 
            this.labelSpan.AccessibleDescription = null;
            this.labelSpan.AccessibleName = null;
            resources.ApplyResources(this.labelSpan, "labelSpan");
            this.labelSpan.Font = null;
            this.labelSpan.Name = "labelSpan";
            this.toolTip1.SetToolTip(this.labelSpan, resources.GetString("labelSpan.ToolTip"));
            // 
            // comboBoxSpan
            // 
            this.comboBoxSpan.AccessibleDescription = null;
            this.comboBoxSpan.AccessibleName = null;
            resources.ApplyResources(this.comboBoxSpan, "comboBoxSpan");
            this.comboBoxSpan.BackgroundImage = null;
            this.comboBoxSpan.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxSpan.Font = null;
            this.comboBoxSpan.FormattingEnabled = true;
            this.comboBoxSpan.Name = "comboBoxSpan";
            this.toolTip1.SetToolTip(this.comboBoxSpan, resources.GetString("comboBoxSpan.ToolTip"));
            // 
            // groupBoxExecute
            // 
            this.groupBoxExecute.AccessibleDescription = null;
            this.groupBoxExecute.AccessibleName = null;
            resources.ApplyResources(this.groupBoxExecute, "groupBoxExecute");
            this.groupBoxExecute.BackgroundImage = null;
            this.groupBoxExecute.Controls.Add(this.checkBoxOnlyTasktray);
            this.groupBoxExecute.Controls.Add(this.checkBoxMinimize);
            this.groupBoxExecute.Controls.Add(this.checkBoxExecute);
            this.groupBoxExecute.Font = null;
            this.groupBoxExecute.Name = "groupBoxExecute";
            this.groupBoxExecute.TabStop = false;
            this.toolTip1.SetToolTip(this.groupBoxExecute, resources.GetString("groupBoxExecute.ToolTip"));
            // 
            // checkBoxOnlyTasktray
            // 
            this.checkBoxOnlyTasktray.AccessibleDescription = null;
            this.checkBoxOnlyTasktray.AccessibleName = null;
            resources.ApplyResources(this.checkBoxOnlyTasktray, "checkBoxOnlyTasktray");
            this.checkBoxOnlyTasktray.BackgroundImage = null;
            this.checkBoxOnlyTasktray.Font = null;
            this.checkBoxOnlyTasktray.Name = "checkBoxOnlyTasktray";
            this.toolTip1.SetToolTip(this.checkBoxOnlyTasktray, resources.GetString("checkBoxOnlyTasktray.ToolTip"));
            this.checkBoxOnlyTasktray.UseVisualStyleBackColor = true;
            // 
            // checkBoxMinimize
            // 
            this.checkBoxMinimize.AccessibleDescription = null;
            this.checkBoxMinimize.AccessibleName = null;
            resources.ApplyResources(this.checkBoxMinimize, "checkBoxMinimize");
            this.checkBoxMinimize.BackgroundImage = null;
            this.checkBoxMinimize.Font = null;
            this.checkBoxMinimize.Name = "checkBoxMinimize";
            this.toolTip1.SetToolTip(this.checkBoxMinimize, resources.GetString("checkBoxMinimize.ToolTip"));
            this.checkBoxMinimize.UseVisualStyleBackColor = true;
            // 
            // checkBoxExecute
            // 
            this.checkBoxExecute.AccessibleDescription = null;
            this.checkBoxExecute.AccessibleName = null;
            resources.ApplyResources(this.checkBoxExecute, "checkBoxExecute");
            this.checkBoxExecute.BackgroundImage = null;
            this.checkBoxExecute.Font = null;
            this.checkBoxExecute.Name = "checkBoxExecute";
            this.toolTip1.SetToolTip(this.checkBoxExecute, resources.GetString("checkBoxExecute.ToolTip"));
            this.checkBoxExecute.UseVisualStyleBackColor = true;
            // 
            // OptionPeriodicalRecvPanel
            // 
            this.AccessibleDescription = null;
            this.AccessibleName = null;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackgroundImage = null;
            this.Controls.Add(this.groupBoxExecute);
            this.Controls.Add(this.groupBoxSpan);
            this.Font = null;
            this.Name = "OptionPeriodicalRecvPanel";
            this.toolTip1.SetToolTip(this, resources.GetString("$this.ToolTip"));
            this.Load += new System.EventHandler(this.OptionPeriodicalRecvPanel_Load);
            this.groupBoxSpan.ResumeLayout(false);
            this.groupBoxSpan.PerformLayout();
            this.groupBoxExecute.ResumeLayout(false);
            this.groupBoxExecute.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox groupBoxSpan;
        private System.Windows.Forms.ComboBox comboBoxSpan;
        private System.Windows.Forms.Label labelSpan;
        private System.Windows.Forms.GroupBox groupBoxExecute;
        private System.Windows.Forms.CheckBox checkBoxOnlyTasktray;
        private System.Windows.Forms.CheckBox checkBoxMinimize;
        private System.Windows.Forms.CheckBox checkBoxExecute;
        private System.Windows.Forms.ToolTip toolTip1;
    }
}
