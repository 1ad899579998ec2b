/*
 * Hosts the plug-in's device registration panel for one device in a dialog built here, and prints
 * the device bean after the dialog closes. The panel is filled with SetTargetData before it is
 * shown. OK writes the panel back with UpdateTargetData and closes the dialog only when that
 * succeeds, while Cancel closes it through the form's CancelButton. The dialog re-sizes around the
 * panel whenever the panel's size changes.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;

namespace Examples.Host
{
    internal static partial class Program
    {
        /// <summary>
        /// panel KEY: the plug-in's device registration panel (GetRegistDevicePanel("LMURegPanel"))
        /// for that device in a dialog with OK and Cancel. OK calls UpdateTargetData(bean, true);
        /// a refusal shows the panel's error message and keeps the dialog open. Prints the device
        /// bean afterwards.
        /// </summary>
        private static int RunPanel(string[] args)
        {
            // Devices are matched on their Key value, and the first match wins.
            Bean device = s_Devices.Find(d => d.GetValueAsString("Key") == args[0]);
            if (device == null)
            {
                Console.Error.WriteLine("no device with key " + args[0]);
                return 2;
            }
            IDeviceRegistPanel panel = s_Plugin.GetRegistDevicePanel("LMURegPanel");
            panel.SetTargetData(device);

            Form form = new Form();
            form.Text = "Device settings - " + device.GetValueAsString("RegistrationName");
            form.FormBorderStyle = FormBorderStyle.FixedDialog;
            form.StartPosition = FormStartPosition.CenterScreen;
            // The panel is cast to a WinForms Control so the form can host it.
            Control control = (Control)panel;
            control.Location = new Point(8, 8);
            Button buttonOk = new Button { Text = "OK", Size = new Size(80, 26) };
            Button buttonCancel = new Button { Text = "Cancel", Size = new Size(80, 26), DialogResult = DialogResult.Cancel };
            form.Controls.Add(control);
            form.Controls.Add(buttonOk);
            form.Controls.Add(buttonCancel);
            // The panel takes its size when it loads, so the dialog follows it.
            Action arrange = () =>
            {
                // Worked size: a 400x300 panel gives a 416x352 client area, with Cancel at (328,
                // 318) and OK at (240, 318). A panel narrower than 200 is laid out as if it were
                // 200 wide.
                form.ClientSize = new Size(Math.Max(control.Width, 200) + 16, control.Height + 52);
                buttonCancel.Location = new Point(form.ClientSize.Width - 88, form.ClientSize.Height - 34);
                buttonOk.Location = new Point(buttonCancel.Left - 88, buttonCancel.Top);
            };
            arrange();
            // arrange also runs once above, so the dialog has a size even if the panel never
            // changes size.
            control.SizeChanged += (sender, e) => arrange();
            form.CancelButton = buttonCancel;
            buttonOk.Click += (sender, e) =>
            {
                bool bResult = panel.UpdateTargetData(device, true);
                Console.WriteLine("UpdateTargetData: {0}", bResult);
                if (bResult)
                {
                    // Setting DialogResult on a modal form closes it. The OK button has no
                    // DialogResult of its own, so a refused update leaves the dialog open.
                    form.DialogResult = DialogResult.OK;
                }
                else if (panel.GetErrorMessage() != null)
                {
                    // The message box appears only when the panel supplies a message. A false
                    // result with no message keeps the dialog open without any notice.
                    MessageBox.Show(form, panel.GetErrorMessage(), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    if (panel.GetErrorControl() != null)
                    {
                        panel.GetErrorControl().Focus();
                    }
                }
            };

            DialogResult result = form.ShowDialog();
            Console.WriteLine("Dialog: {0}", result);
            Console.Write("Device {0}:", device.GetValueAsString("Key"));
            PrintDevice(device, "AdministratorPassword", "IsAdminPasswordSaved", "IsLMUTargetDevice");
            Console.Write("  OpenAPI:");
            PrintDevice(device.GetValueAsBean("OpenAPI"), "OpenApiLoginName", "OpenApiPassword", "IsOpenApiPasswordSaved");
            // Exit code 0 only when the dialog closed through OK after a successful update.
            return (result == DialogResult.OK) ? 0 : 1;
        }
    }
}
