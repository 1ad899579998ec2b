/*
 * Builds the single LMUPlugin that Plugin.Tests share. Before Init it writes LogUser.ini and
 * Backup.ini into Root/old and names that folder in the registry under GenericKey. It then
 * initialises the plug-in as the generic product, in Japanese, on a new document folder.
 * MessageBoxAnswer polls open forms on a WinForms timer and closes message boxes with a chosen
 * answer, so code that shows one does not block a test.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Plugin.LMU;
using Microsoft.Win32;

namespace Plugin.Tests
{
    /// <summary>
    /// The one LMUPlugin of the test process (the plug-in allows one instance per process),
    /// initialized as the generic product on a fresh document folder, with a previous version's
    /// folder named in the registry.
    /// </summary>
    public sealed class PluginFixture : IDisposable
    {
        /// <summary>
        /// Opened under HKEY_LOCAL_MACHINE, so the tests need rights to write there.
        /// </summary>
        public const string GenericKey = @"Software\MFP Utility\Log Management Utility";

        public string Root { get; private set; }
        public string OldFolder { get; private set; }
        public string BackupLogDir { get; private set; }
        public LMUPlugin Plugin { get; private set; }
        public Bean AppContext { get; private set; }
        public bool InitResult { get; private set; }

        public PluginFixture()
        {
            Root = Path.Combine(Path.GetTempPath(), "lmu-plugin-tests-" + Guid.NewGuid().ToString("N"));
            OldFolder = Path.Combine(Root, "old");
            BackupLogDir = Path.Combine(Root, "backup-logs");
            Directory.CreateDirectory(OldFolder);
            File.WriteAllText(Path.Combine(OldFolder, "LogUser.ini"), "[Setup]\nSetup.PeriodTime=3\nSetup.LogSaveDir=" + Path.Combine(Root, "before") + "\n");
            File.WriteAllText(Path.Combine(OldFolder, "Backup.ini"), "[BACKUP]\nBackup.RecvLogDir=" + BackupLogDir + "\n");
            SetOldFolder(OldFolder);

            AppContext = new Bean();
            AppContext.SetValue("Language", "ja");
            AppContext.SetValue("IsGeneric", true);
            AppContext.SetValue("DocumentFolder", Path.Combine(Root, "doc"));

            Plugin = new LMUPlugin();
            // Another test run may hold pipe A for a moment: try again before failing.
            for (int i = 0; i < 10 && !(InitResult = Plugin.Init(AppContext)); i++)
            {
                Thread.Sleep(500);
            }
        }

        /// <summary>
        /// Public so a test can point the registry at another folder; CreateSubKey opens the key or
        /// creates it.
        /// </summary>
        public void SetOldFolder(string sFolder)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(GenericKey))
            {
                key.SetValue("OldVersionSetupFilePath", sFolder);
            }
        }

        public void Dispose()
        {
            Plugin.Dispose();
            // The key may be missing (null), and DeleteValue with false does not throw when the
            // value is absent.
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(GenericKey, true))
            {
                if (key != null)
                {
                    key.DeleteValue("OldVersionSetupFilePath", false);
                }
            }
            try
            {
                Directory.Delete(Root, true);
            }
            catch (IOException)
            {
            }
        }
    }

    /// <summary>
    /// Answers the message boxes the code under test shows on this thread: clicks the button
    /// giving the answer, and counts the boxes.
    /// </summary>
    public sealed class MessageBoxAnswer : IDisposable
    {
        /// <summary>
        /// A WinForms timer ticks through this thread's message loop, which keeps running while a
        /// modal box is shown on the thread.
        /// </summary>
        private readonly System.Windows.Forms.Timer m_timer = new System.Windows.Forms.Timer();

        public int Count { get; private set; }

        public MessageBoxAnswer(DialogResult answer)
        {
            m_timer.Interval = 200;
            m_timer.Tick += (sender, e) =>
            {
                // The open forms are copied to an array first, because closing a box changes
                // Application.OpenForms during the loop.
                foreach (Form form in Application.OpenForms.Cast<Form>().ToArray())
                {
                    if (!form.Visible || !form.GetType().Name.Contains("MessageBox"))
                    {
                        continue;
                    }
                    Count++;
                    // A button whose DialogResult matches is clicked. Without one, the form gets
                    // the answer set directly and is closed.
                    Button button = form.Controls.OfType<Button>().FirstOrDefault(b => b.DialogResult == answer);
                    if (button != null)
                    {
                        button.PerformClick();
                    }
                    else
                    {
                        form.DialogResult = answer;
                        form.Close();
                    }
                }
            };
            m_timer.Start();
        }

        public void Dispose()
        {
            m_timer.Stop();
            m_timer.Dispose();
        }
    }
}
