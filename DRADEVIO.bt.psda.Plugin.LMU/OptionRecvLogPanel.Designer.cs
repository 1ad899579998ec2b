namespace DRADEVIO.bt.psda.Plugin.LMU
{
    partial class OptionRecvLogPanel
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(OptionRecvLogPanel));
            this.groupBoxDir = new System.Windows.Forms.GroupBox();
            this.labelDir = new System.Windows.Forms.Label();
            this.textBoxDir = new System.Windows.Forms.TextBox();
            this.buttonBrowse = new System.Windows.Forms.Button();
            this.groupBoxDir.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBoxDir
            // 
            resources.ApplyResources(this.groupBoxDir, "groupBoxDir");
            this.groupBoxDir.Controls.Add(this.labelDir);
            this.groupBoxDir.Controls.Add(this.textBoxDir);
            this.groupBoxDir.Controls.Add(this.buttonBrowse);
            this.groupBoxDir.Name = "groupBoxDir";
            // 
            // labelDir
            // 
            resources.ApplyResources(this.labelDir, "labelDir");
            this.labelDir.Name = "labelDir";
            // 
            // textBoxDir
            // 
            resources.ApplyResources(this.textBoxDir, "textBoxDir");
            this.textBoxDir.Name = "textBoxDir";
            // 
            // buttonBrowse
            // 
            resources.ApplyResources(this.buttonBrowse, "buttonBrowse");
            this.buttonBrowse.Name = "buttonBrowse";
            this.buttonBrowse.Click += new System.EventHandler(this.buttonBrowse_Click);
            // 
            // OptionRecvLogPanel
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.groupBoxDir);
            this.Name = "OptionRecvLogPanel";
            this.groupBoxDir.ResumeLayout(false);
            this.groupBoxDir.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.GroupBox groupBoxDir;
        private System.Windows.Forms.Label labelDir;
        private System.Windows.Forms.TextBox textBoxDir;
        private System.Windows.Forms.Button buttonBrowse;
    }
}
