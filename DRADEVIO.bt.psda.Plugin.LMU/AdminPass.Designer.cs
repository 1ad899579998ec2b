namespace DRADEVIO.bt.psda.Plugin.LMU
{
    partial class AdminPass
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AdminPass));
            this.labelTitle = new System.Windows.Forms.Label();
            this.labelRegName = new System.Windows.Forms.Label();
            this.textBoxRegName = new System.Windows.Forms.TextBox();
            this.labelModelName = new System.Windows.Forms.Label();
            this.textBoxModelName = new System.Windows.Forms.TextBox();
            this.labelHostAddr = new System.Windows.Forms.Label();
            this.textBoxHostAddr = new System.Windows.Forms.TextBox();
            this.labelSysName = new System.Windows.Forms.Label();
            this.textBoxSysName = new System.Windows.Forms.TextBox();
            this.labelPass = new System.Windows.Forms.Label();
            this.textBoxPass = new System.Windows.Forms.TextBox();
            this.labelPassCheck = new System.Windows.Forms.Label();
            this.textBoxPassCheck = new System.Windows.Forms.TextBox();
            this.checkBoxSave = new System.Windows.Forms.CheckBox();
            this.buttonOK = new System.Windows.Forms.Button();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // labelTitle
            // 
            resources.ApplyResources(this.labelTitle, "labelTitle");
            this.labelTitle.Name = "labelTitle";
            // 
            // labelRegName
            // 
            resources.ApplyResources(this.labelRegName, "labelRegName");
            this.labelRegName.Name = "labelRegName";
            // 
            // textBoxRegName
            // 
            resources.ApplyResources(this.textBoxRegName, "textBoxRegName");
            this.textBoxRegName.Name = "textBoxRegName";
            // 
            // labelModelName
            // 
            resources.ApplyResources(this.labelModelName, "labelModelName");
            this.labelModelName.Name = "labelModelName";
            // 
            // textBoxModelName
            // 
            resources.ApplyResources(this.textBoxModelName, "textBoxModelName");
            this.textBoxModelName.Name = "textBoxModelName";
            // 
            // labelHostAddr
            // 
            resources.ApplyResources(this.labelHostAddr, "labelHostAddr");
            this.labelHostAddr.Name = "labelHostAddr";
            // 
            // textBoxHostAddr
            // 
            resources.ApplyResources(this.textBoxHostAddr, "textBoxHostAddr");
            this.textBoxHostAddr.Name = "textBoxHostAddr";
            // 
            // labelSysName
            // 
            resources.ApplyResources(this.labelSysName, "labelSysName");
            this.labelSysName.Name = "labelSysName";
            // 
            // textBoxSysName
            // 
            resources.ApplyResources(this.textBoxSysName, "textBoxSysName");
            this.textBoxSysName.Name = "textBoxSysName";
            // 
            // labelPass
            // 
            resources.ApplyResources(this.labelPass, "labelPass");
            this.labelPass.Name = "labelPass";
            // 
            // textBoxPass
            // 
            resources.ApplyResources(this.textBoxPass, "textBoxPass");
            this.textBoxPass.Name = "textBoxPass";
            // 
            // labelPassCheck
            // 
            resources.ApplyResources(this.labelPassCheck, "labelPassCheck");
            this.labelPassCheck.Name = "labelPassCheck";
            // 
            // textBoxPassCheck
            // 
            resources.ApplyResources(this.textBoxPassCheck, "textBoxPassCheck");
            this.textBoxPassCheck.Name = "textBoxPassCheck";
            // 
            // checkBoxSave
            // 
            resources.ApplyResources(this.checkBoxSave, "checkBoxSave");
            this.checkBoxSave.Name = "checkBoxSave";
            // 
            // buttonOK
            // 
            resources.ApplyResources(this.buttonOK, "buttonOK");
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // buttonCancel
            // 
            resources.ApplyResources(this.buttonCancel, "buttonCancel");
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            // 
            // AdminPass
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.labelTitle);
            this.Controls.Add(this.labelRegName);
            this.Controls.Add(this.textBoxRegName);
            this.Controls.Add(this.labelModelName);
            this.Controls.Add(this.textBoxModelName);
            this.Controls.Add(this.labelHostAddr);
            this.Controls.Add(this.textBoxHostAddr);
            this.Controls.Add(this.labelSysName);
            this.Controls.Add(this.textBoxSysName);
            this.Controls.Add(this.labelPass);
            this.Controls.Add(this.textBoxPass);
            this.Controls.Add(this.labelPassCheck);
            this.Controls.Add(this.textBoxPassCheck);
            this.Controls.Add(this.checkBoxSave);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.buttonCancel);
            this.Name = "AdminPass";
            this.AcceptButton = this.buttonOK;
            this.CancelButton = this.buttonCancel;
            this.Load += new System.EventHandler(this.AdminPass_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Label labelTitle;
        private System.Windows.Forms.Label labelRegName;
        private System.Windows.Forms.TextBox textBoxRegName;
        private System.Windows.Forms.Label labelModelName;
        private System.Windows.Forms.TextBox textBoxModelName;
        private System.Windows.Forms.Label labelHostAddr;
        private System.Windows.Forms.TextBox textBoxHostAddr;
        private System.Windows.Forms.Label labelSysName;
        private System.Windows.Forms.TextBox textBoxSysName;
        private System.Windows.Forms.Label labelPass;
        private System.Windows.Forms.TextBox textBoxPass;
        private System.Windows.Forms.Label labelPassCheck;
        private System.Windows.Forms.TextBox textBoxPassCheck;
        private System.Windows.Forms.CheckBox checkBoxSave;
        private System.Windows.Forms.Button buttonOK;
        private System.Windows.Forms.Button buttonCancel;
    }
}
