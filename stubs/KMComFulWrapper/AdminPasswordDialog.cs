// Part of the replacement for the device maker's native socket library (see KMComFulWrapper.cs):
// the administrator password prompt that the library shows, owned by the caller's window, when
// the device refuses the password.
using System;
using System.Windows.Forms;

internal class AdminPasswordDialog : Form
{
	private TextBox m_textPass;
	private CheckBox m_checkSave;

	private AdminPasswordDialog(string sDevice, bool bSave)
	{
		Text = "Administrator password";
		FormBorderStyle = FormBorderStyle.FixedDialog;
		MaximizeBox = false;
		MinimizeBox = false;
		StartPosition = FormStartPosition.CenterParent;
		ClientSize = new System.Drawing.Size(320, 130);
		Label label = new Label { Text = "The device " + sDevice + " refused the administrator password. Enter it:", Left = 10, Top = 10, Width = 300, Height = 30 };
		m_textPass = new TextBox { Name = "textBoxPass", Left = 10, Top = 42, Width = 300, UseSystemPasswordChar = true };
		m_checkSave = new CheckBox { Name = "checkBoxSave", Text = "Save the password", Left = 10, Top = 68, Width = 200, Checked = bSave };
		Button buttonOk = new Button { Name = "buttonOK", Text = "OK", Left = 150, Top = 96, Width = 75, DialogResult = DialogResult.OK };
		Button buttonCancel = new Button { Name = "buttonCancel", Text = "Cancel", Left = 235, Top = 96, Width = 75, DialogResult = DialogResult.Cancel };
		Controls.AddRange(new Control[] { label, m_textPass, m_checkSave, buttonOk, buttonCancel });
		AcceptButton = buttonOk;
		CancelButton = buttonCancel;
	}

	/// <summary>Returns the entered password, or null when cancelled.</summary>
	internal static string Ask(IntPtr hWnd, string sDevice, ref bool bSave)
	{
		using (AdminPasswordDialog dlg = new AdminPasswordDialog(sDevice, bSave))
		{
			Control owner = Control.FromHandle(hWnd);
			DialogResult result = (owner != null) ? dlg.ShowDialog(owner) : dlg.ShowDialog();
			if (result != DialogResult.OK)
			{
				return null;
			}
			bSave = dlg.m_checkSave.Checked;
			return dlg.m_textPass.Text;
		}
	}
}
