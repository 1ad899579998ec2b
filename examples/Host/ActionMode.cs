/*
 * Runs one plug-in action named on the command line inside a WinForms host window and logs each
 * call it makes to the console. The action is looked up through the plug-in and given a copied
 * application context with autoprotect values. It is executed once the form is shown, and the
 * form's Activated and FormClosing handlers then forward window state and quit requests. Two local
 * flags shared by the closures, bRunning and bEnded, keep those calls to a live run and stop
 * DoQuit after the action ended by itself or failed to start.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;

namespace Examples.Host
{
    internal static partial class Program
    {
        /// <summary>
        /// action ID [KEYS]: runs one LMU action (LMUViewer, LMURecv, LMUExport, LMUFileOpen,
        /// LMUSelectedRecv, LMUPeriodicalRecv) through the runtime the plug-in starts, in a host
        /// window that stays until the action's OnExit. Activating the window calls
        /// ChangeWindowState("Active"), closing it asks ConfirmQuit and calls DoQuit. Its buttons
        /// call SetDeviceInfo with a device's IsLMUTargetDevice turned over and ChangeAppContext
        /// with AutoprotectEnable turned over.
        /// </summary>
        private static int RunAction(string[] args)
        {
            if (args.Length == 0)
            {
                Console.Error.WriteLine("usage: ... action ID [KEYS]");
                return 2;
            }
            string sActionId = args[0];
            // keys takes every argument after the ID; with only an ID it is an empty array and
            // Array.Copy copies nothing.
            string[] keys = new string[args.Length - 1];
            Array.Copy(args, 1, keys, 0, keys.Length);
            List<IAction> actions = s_Plugin.GetAction("LMU", sActionId, s_Devices, SelectKeys(keys));
            if (actions == null)
            {
                Console.Error.WriteLine("unknown action: " + sActionId);
                return 2;
            }
            // Only the first action of the returned list is driven by this host.
            IAction action = actions[0];
            Console.WriteLine("Action {0}: targets {1}", sActionId, string.Join(" ", ToArray(action.TargetDeviceList)));

            // s_AppContext is copied, so the autoprotect values set below stay local to this run.
            Bean appContext = s_AppContext.Copy();
            appContext.SetValue("AutoprotectEnable", false);
            appContext.SetValue("AutoprotectPassword", "protect");
            appContext.SetValue("AutoprotectTimeout", 10);
            AttachHostEvents(action);
            action.Init(appContext, new Bean());

            Form form = new Form();
            form.Text = "Host - " + sActionId;
            // One 30-pixel row per device plus one for the context button: with two devices the
            // height is 40 + 30 * 3 = 130.
            form.ClientSize = new Size(440, 40 + 30 * (s_Devices.Count + 1));
            bool bRunning = false;
            bool bEnded = false;
            action.OnExit += (sender, e) =>
            {
                Bean info = e.AccessInfo;
                Console.WriteLine("Exit access bean: Key={0} actionid={1} StartDatetime={2} EndDatetime={3} Status={4} Description1={5} Description2={6}",
                    info.GetValueAsString("Key"), info.GetValueAsString("actionid"), info.GetValueAsString("StartDatetime"), info.GetValueAsString("EndDatetime"),
                    info.GetValueAsString("Status"), info.GetValueAsString("Description1"), info.GetValueAsString("Description2"));
                // The runtime closed on its own: the host window goes too.
                if (!bEnded)
                {
                    // bEnded is set first so the FormClosing handler returns at once, skipping
                    // ConfirmQuit and DoQuit; BeginInvoke queues Close onto the form's thread.
                    bEnded = true;
                    form.BeginInvoke(new Action(form.Close));
                }
            };

            int nTop = 10;
            foreach (Bean device in s_Devices)
            {
                // sKey is a fresh local each iteration, so every button's closure toggles its own
                // device.
                string sKey = device.GetValueAsString("Key");
                Button toggle = new Button();
                toggle.Text = "SetDeviceInfo: turn over IsLMUTargetDevice of " + sKey;
                toggle.SetBounds(10, nTop, 420, 26);
                toggle.Click += (sender, e) =>
                {
                    // The current info is read back from the plug-in on each click, so repeated
                    // clicks keep flipping the latest value, and the copy is changed only through
                    // SetDeviceInfo.
                    Bean changed = s_Plugin.GetDeviceInfo(sKey).Copy();
                    changed.SetValue("IsLMUTargetDevice", !changed.GetValueAsBoolean("IsLMUTargetDevice"));
                    Console.WriteLine("SetDeviceInfo {0}: IsLMUTargetDevice={1}", sKey, changed.GetValueAsBoolean("IsLMUTargetDevice"));
                    s_Plugin.SetDeviceInfo(changed);
                    Console.WriteLine("Action {0}: targets {1}", sActionId, string.Join(" ", ToArray(action.TargetDeviceList)));
                };
                form.Controls.Add(toggle);
                nTop += 30;
            }
            Button context = new Button();
            context.Text = "ChangeAppContext: turn over AutoprotectEnable";
            context.SetBounds(10, nTop, 420, 26);
            context.Click += (sender, e) =>
            {
                // A new copy is made before each change, so the bean already passed to the action
                // is not modified in place; starting from false, the first click sends true.
                appContext = appContext.Copy();
                appContext.SetValue("AutoprotectEnable", !appContext.GetValueAsBoolean("AutoprotectEnable"));
                Console.WriteLine("ChangeAppContext: AutoprotectEnable={0}", appContext.GetValueAsBoolean("AutoprotectEnable"));
                action.ChangeAppContext(appContext);
            };
            form.Controls.Add(context);

            form.Shown += (sender, e) =>
            {
                bRunning = action.Execute(form);
                Console.WriteLine("Execute: {0}", bRunning);
                // On failure bEnded is set before Close, so FormClosing does not ask ConfirmQuit
                // or call DoQuit for an action that never ran.
                if (!bRunning)
                {
                    Console.WriteLine("Error ({0}): {1}", action.GetLastErrorLevel(), action.GetLastErrorMessage());
                    bEnded = true;
                    form.Close();
                }
            };
            form.Activated += (sender, e) =>
            {
                // Activated fires before Shown when the form first appears, so bRunning is still
                // false there and no state is sent before Execute.
                if (bRunning && !bEnded)
                {
                    Console.WriteLine("ChangeWindowState(\"Active\")");
                    action.ChangeWindowState("Active");
                }
            };
            form.FormClosing += (sender, e) =>
            {
                if (bEnded)
                {
                    return;
                }
                bool bConfirm = action.ConfirmQuit();
                Console.WriteLine("ConfirmQuit: {0}", bConfirm);
                // A No answer cancels the close and leaves the action running; when ConfirmQuit
                // returns false the window closes without asking.
                if (bConfirm && MessageBox.Show(form, "End " + sActionId + "?", form.Text, MessageBoxButtons.YesNo) != DialogResult.Yes)
                {
                    e.Cancel = true;
                    return;
                }
                // Set before DoQuit so an OnExit raised during DoQuit does not queue a second
                // Close.
                bEnded = true;
                Console.WriteLine("DoQuit");
                action.DoQuit();
                Console.WriteLine("DoQuit returned");
            };

            Application.Run(form);
            Console.WriteLine("Action {0} ended", sActionId);
            // 0 when Execute succeeded, 1 when it failed; argument and lookup errors already
            // returned 2.
            return bRunning ? 0 : 1;
        }

        private static string[] ToArray(System.Collections.Specialized.StringCollection list)
        {
            // The collection is copied into an array so string.Join can take it; an empty
            // collection gives an empty array.
            string[] sItems = new string[list.Count];
            list.CopyTo(sItems, 0);
            return sItems;
        }
    }
}
