/*
 * Host entry point. It parses the options, can write the previous-version folder into the
 * registry, loads the device list, builds the application-context bean and initializes LMUPlugin,
 * then hands the mode name to Run, which calls one of the Run* methods. The static fields are set
 * in Main before Run is called and are read by the mode methods. The plug-in is disposed once Main
 * leaves the try block. Exit codes are 0 for success, 1 for a failed Init or mode, and 2 for a
 * usage error or an unknown mode.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Windows.Forms;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginEvent;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;
using DRADEVIO.bt.psda.Plugin.LMU;

namespace Examples.Host
{
    /// <summary>
    /// Plays the host application's part for the LMU plug-in: creates LMUPlugin, calls Init with
    /// the application context, reads the device list from a file and runs one job:
    ///
    ///   Host.exe [--language ja] [--generic] [--old-version-folder DIR] --doc DIR --devices FILE MODE [ARGS]
    ///
    /// Each mode is one method of this partial class in its own file, named in Run's switch.
    /// </summary>
    internal static partial class Program
    {
        /// <summary>
        /// Set once in Main and shared by the mode methods in the other parts of this partial
        /// class.
        /// </summary>
        private static LMUPlugin s_Plugin;
        private static Bean s_AppContext;
        private static List<Bean> s_Devices;
        /// <summary>
        /// Null when --devices is not given. Then the device list is empty and delete rewrites no
        /// file.
        /// </summary>
        private static string s_sDeviceFile;

        /// <summary>
        /// The WinForms dialogs shown by the option and panel modes need a single-threaded
        /// apartment.
        /// </summary>
        [STAThread]
        private static int Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            string sLanguage = "ja";
            bool bGeneric = false;
            string sDocFolder = null;
            string sOldVersionFolder = null;
            List<string> rest = new List<string>();
            // Options may appear anywhere on the command line, and every other argument is kept in
            // order. For example, "istarget --doc D K1" leaves rest = [istarget, K1].
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--language": sLanguage = args[++i]; break;
                    case "--generic": bGeneric = true; break;
                    case "--doc": sDocFolder = args[++i]; break;
                    case "--devices": s_sDeviceFile = args[++i]; break;
                    case "--old-version-folder": sOldVersionFolder = args[++i]; break;
                    default: rest.Add(args[i]); break;
                }
            }
            if (sDocFolder == null || rest.Count == 0)
            {
                // Unlike the summary's usage line, --devices is optional here and only --doc and a
                // mode are required.
                Console.Error.WriteLine("usage: Host.exe [--language ja] [--generic] [--old-version-folder DIR] --doc DIR [--devices FILE] MODE [ARGS]");
                return 2;
            }
            if (sOldVersionFolder != null)
            {
                // Writing under HKEY_LOCAL_MACHINE normally needs administrator rights. The value
                // is written before the plug-in is created.
                SetOldVersionFolder(bGeneric, sOldVersionFolder);
            }

            s_Devices = (s_sDeviceFile != null) ? DeviceFile.Read(s_sDeviceFile) : new List<Bean>();

            // Language, IsGeneric and DocumentFolder are the values this host passes to the
            // plug-in's Init.
            s_AppContext = new Bean();
            s_AppContext.SetValue("Language", sLanguage);
            s_AppContext.SetValue("IsGeneric", bGeneric);
            s_AppContext.SetValue("DocumentFolder", sDocFolder);

            s_Plugin = new LMUPlugin();
            // The finally block disposes the plug-in on every path after it is constructed,
            // including a failed Init and an exception thrown by a mode.
            try
            {
                bool bInit = s_Plugin.Init(s_AppContext);
                Console.WriteLine("Init: {0} (DocumentFolder {1})", bInit, s_Plugin.DocumentFolder);
                if (!bInit)
                {
                    return 1;
                }

                string sMode = rest[0];
                // Drops the mode name. With a mode alone this gives an empty array, which
                // SelectKeys treats as "all devices".
                string[] modeArgs = rest.GetRange(1, rest.Count - 1).ToArray();
                return Run(sMode, modeArgs);
            }
            finally
            {
                s_Plugin.Dispose();
            }
        }

        private static int Run(string sMode, string[] args)
        {
            switch (sMode)
            {
                case "option": return RunOption(args);
                case "action": return RunAction(args);
                case "istarget": return RunIsTarget(args);
                case "delete": return RunDelete(args);
                case "import": return RunImport(args);
                case "panel": return RunPanel(args);
                default:
                    Console.Error.WriteLine("unknown mode: " + sMode);
                    return 2;
            }
        }

        /// <summary>
        /// The registry value the previous version's installer leaves: the folder of its
        /// LogUser.ini, Backup.ini and config_*.xml files.
        /// </summary>
        private static void SetOldVersionFolder(bool bGeneric, string sFolder)
        {
            // --generic only changes the key path. The value name stays the same.
            string sKey = bGeneric ? @"Software\MFP Utility\Log Management Utility" : @"Software\DRADEVIO\Log Management Utility";
            using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(sKey))
            {
                // Stored as a full path, so a relative DIR is resolved against the current
                // directory.
                key.SetValue("OldVersionSetupFilePath", Path.GetFullPath(sFolder));
            }
        }

        /// <summary>
        /// The keys given, or every device's key when none is given.
        /// </summary>
        private static StringCollection SelectKeys(string[] keys)
        {
            StringCollection selected = new StringCollection();
            // With no device file and no keys, this gives an empty collection.
            if (keys.Length == 0)
            {
                foreach (Bean device in s_Devices)
                {
                    selected.Add(device.GetValueAsString("Key"));
                }
            }
            else
            {
                selected.AddRange(keys);
            }
            return selected;
        }

        /// <summary>
        /// Answers an action's host events: grants every edit lock and prints accesses, exit and
        /// device changes.
        /// </summary>
        private static void AttachHostEvents(IAction action)
        {
            action.OnDeviceInfoEditLock += (sender, e) =>
            {
                // Setting Result to true grants the request, so every lock and release asked for
                // by the action is granted.
                e.Result = true;
                Console.WriteLine("EditLock {0} {1} ({2}/{3})", e.IsRelease ? "release" : "lock", e.Key, e.PluginId, e.ActionId);
            };
            action.OnAccess += (sender, e) =>
            {
                Bean info = e.AccessInfo;
                if (e.IsEnd)
                {
                    Console.WriteLine("Access end {0} at {1}: Status {2} {3} {4}", info.GetValueAsString("Key"), info.GetValueAsString("EndDatetime"),
                        info.GetValueAsString("Status"), info.GetValueAsString("Description1"), info.GetValueAsString("Description2"));
                }
                else
                {
                    Console.WriteLine("Access start {0} at {1}", info.GetValueAsString("Key"), info.GetValueAsString("StartDatetime"));
                }
            };
            action.OnExit += (sender, e) =>
            {
                Console.WriteLine("Exit {0}", action.ActionId);
            };
            action.OnDeviceInfoChanged += (sender, e) =>
            {
                e.Result = true;
                Console.Write("DeviceInfoChanged {0}:", e.DeviceInfo.GetValueAsString("Key"));
                foreach (string sItem in e.ModifyItemsName)
                {
                    // Changed items whose names start with OpenApi, and IsOpenApiPasswordSaved,
                    // are read from the nested OpenAPI bean. All other items are read from the
                    // device bean itself.
                    Bean source = sItem.StartsWith("OpenApi") || sItem == "IsOpenApiPasswordSaved" ? e.DeviceInfo.GetValueAsBean("OpenAPI") : e.DeviceInfo;
                    Console.Write(" {0}={1}", sItem, source.GetValueAsString(sItem));
                }
                Console.WriteLine();
            };
        }

        /// <summary>
        /// Writes the pairs on the current console line, after whatever the caller has already
        /// written there, such as "Device K1:", and then ends the line.
        /// </summary>
        private static void PrintDevice(Bean device, params string[] names)
        {
            foreach (string sName in names)
            {
                Console.Write(" {0}={1}", sName, device.GetValueAsString(sName));
            }
            Console.WriteLine();
        }
    }
}
