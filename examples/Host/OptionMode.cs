/*
 * Opens the plug-in's options dialog through its LMUOption action for the selected devices (all
 * devices when no key is given), then prints the LogUser.ini found under the plug-in's document
 * folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;

namespace Examples.Host
{
    internal static partial class Program
    {
        /// <summary>
        /// option: the plug-in's options dialog (action LMUOption); prints LogUser.ini after it
        /// closes.
        /// </summary>
        private static int RunOption(string[] args)
        {
            List<IAction> actions = s_Plugin.GetAction("LMU", "LMUOption", s_Devices, SelectKeys(args));
            // Only the first action the plug-in returns is used.
            IAction action = actions[0];
            AttachHostEvents(action);
            action.Init(s_AppContext, new Bean());
            bool bResult = action.Execute(null);
            Console.WriteLine("Execute: {0}", bResult);

            string sIni = Path.Combine(s_Plugin.DocumentFolder, "Settings", "LogUser.ini");
            if (File.Exists(sIni))
            {
                Console.WriteLine("LogUser.ini:");
                Console.WriteLine(File.ReadAllText(sIni).TrimEnd());
            }
            // LogUser.ini is printed whether Execute succeeded or not. Only the exit code depends
            // on the result.
            return bResult ? 0 : 1;
        }
    }
}
