/*
 * A dialog that a caller fills with SetInfo, shows, and reads back with GetInfo. GetInfo returns
 * only the login name, password and save flag; the registration, model, host and system values are
 * shown but never read back. OK closes with DialogResult.OK only when both password boxes hold the
 * same text, while Cancel closes through the DialogResult the designer gives its button.
 */
using System;
using System.Windows.Forms;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// Asks for a device's OpenAPI login name and password, the password entered twice, and
    /// whether to save them.
    /// </summary>
    public partial class OpenAPIAuth : Form
    {
        public OpenAPIAuth()
        {
            InitializeComponent();
            ResourceLayout.Apply(this);
        }

        /// <summary>
        /// The confirm box is filled separately, so passing the same password for sPass and
        /// sPassCheck lets an unchanged password pass the OK check.
        /// </summary>
        public void SetInfo(string sRegName, string sModelName, string sHostAddr, string sSysName, string sLoginName, string sPass, string sPassCheck, bool bSaved)
        {
            textBoxRegName.Text = sRegName;
            textBoxModelName.Text = sModelName;
            textBoxHostAddr.Text = sHostAddr;
            textBoxSysName.Text = sSysName;
            textBoxLoginName.Text = sLoginName;
            textBoxPass.Text = sPass;
            textBoxPassCheck.Text = sPassCheck;
            checkBoxSave.Checked = bSaved;
        }

        /// <summary>
        /// The confirm box is not returned; it only takes part in the OK check.
        /// </summary>
        public void GetInfo(ref string sLoginName, ref string sPass, ref bool bSaved)
        {
            sLoginName = textBoxLoginName.Text;
            sPass = textBoxPass.Text;
            bSaved = checkBoxSave.Checked;
        }

        private void OpenAPIAuth_Load(object sender, EventArgs e)
        {
            // Only these controls get texts from Message; the registration, model, host and system
            // labels keep the text from the resources.
            labelTitle.Text = Message.V12_OpenAPIAuth_OwnGen_Title;
            labelInst.Text = Message.V12_OpenAPIAuth_OwnGen_Inst;
            labelLoginName.Text = Message.V12_OpenAPIAuth_OwnGen_LoginName;
            labelPass.Text = Message.V12_OpenAPIAuth_OwnGen_Pass;
            labelPassCheck.Text = Message.V12_OpenAPIAuth_OwnGen_Pass_Check;
            checkBoxSave.Text = Message.V12_OpenAPIAuth_OwnGen_Save;
            toolTip1.SetToolTip(textBoxLoginName, Message.V12_OpenAPIAuth_OwnGen_LoginName_ToolTip);
            toolTip1.SetToolTip(textBoxPass, Message.V12_OpenAPIAuth_OwnGen_Pass_ToolTip);
            toolTip1.SetToolTip(textBoxPassCheck, Message.V12_OpenAPIAuth_OwnGen_Pass_Check_ToolTip);
            toolTip1.SetToolTip(checkBoxSave, Message.V12_OpenAPIAuth_OwnGen_Save_ToolTip);
            Utility.InitFormStyle(this);
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            // Exact, case-sensitive comparison without trimming: "abc" and "abc " differ, so the
            // dialog stays open, warns and puts focus on the confirm box.
            if (textBoxPass.Text != textBoxPassCheck.Text)
            {
                MessageBox.Show(this, Message.V12_OpenAPIAuth_NotSame, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                textBoxPassCheck.Focus();
                return;
            }
            // Reached only when both passwords match.
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}
