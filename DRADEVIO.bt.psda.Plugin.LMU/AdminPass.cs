/*
 * A dialog gathers an administrator password entered twice and a save choice. The caller fills the
 * fields with SetInfo, shows the dialog, and after an OK result reads the password and save flag
 * back with GetInfo. OK closes the dialog only when both password boxes match.
 */
using System;
using System.Windows.Forms;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// Asks for a device's administrator password, entered twice, and whether to save it.
    /// </summary>
    public partial class AdminPass : Form
    {
        public AdminPass()
        {
            InitializeComponent();
            ResourceLayout.Apply(this);
        }

        public void SetInfo(string sRegName, string sModelName, string sHostAddr, string sSysName, string sPass, string sPassCheck, bool bSaved)
        {
            textBoxRegName.Text = sRegName;
            textBoxModelName.Text = sModelName;
            textBoxHostAddr.Text = sHostAddr;
            textBoxSysName.Text = sSysName;
            textBoxPass.Text = sPass;
            textBoxPassCheck.Text = sPassCheck;
            checkBoxSave.Checked = bSaved;
        }

        /// <summary>
        /// Only the first password box is read; after an OK result it equals the confirmation box.
        /// </summary>
        public void GetInfo(ref string sPass, ref bool bSaved)
        {
            sPass = textBoxPass.Text;
            bSaved = checkBoxSave.Checked;
        }

        private void AdminPass_Load(object sender, EventArgs e)
        {
            Utility.InitFormStyle(this);
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            // An exact, case-sensitive match is required, and two empty boxes pass. A mismatch
            // keeps the dialog open with focus on the confirmation box.
            if (textBoxPass.Text != textBoxPassCheck.Text)
            {
                MessageBox.Show(this, Message.V12_AdminPass_NotSame, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                textBoxPassCheck.Focus();
                return;
            }
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}
