using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface;

namespace Examples.Host
{
    internal static partial class Program
    {
        /// <summary>
        /// istarget [KEY...]: asks the target hook whether the devices (all when none is given)
        /// have received logs.
        /// </summary>
        private static int RunIsTarget(string[] args)
        {
            StringCollection keys = SelectKeys(args);
            List<Bean> devices = s_Devices.FindAll(device => keys.Contains(device.GetValueAsString("Key")));
            IIsTargetDeviceHook hook = s_Plugin.GetTargetDeviceHook("LMU", "LMUIsTargetDeviceHook");
            bool bTarget = hook.IsTarget(devices);
            Console.WriteLine("IsTarget: {0}", bTarget);
            return 0;
        }

        /// <summary>
        /// delete KEY...: asks the delete hook to confirm, lets it delete the devices' data and
        /// removes them from the device file.
        /// </summary>
        private static int RunDelete(string[] args)
        {
            StringCollection keys = new StringCollection();
            keys.AddRange(args);
            IDeviceDeleteHook hook = s_Plugin.GetDeviceDeleteHook("LMU", "LMUDeviceListDeleteHook");
            hook.Init(s_AppContext, s_Devices);
            bool bConfirm = hook.ConfirmDelete(keys);
            Console.WriteLine("ConfirmDelete: {0}", bConfirm);
            if (!bConfirm)
            {
                return 1;
            }
            bool bDeleted = hook.Deleted(keys);
            Console.WriteLine("Deleted: {0}", bDeleted);
            if (bDeleted && s_sDeviceFile != null)
            {
                List<string> removed = new List<string>();
                foreach (string sKey in keys)
                {
                    removed.Add(sKey);
                }
                DeviceFile.Remove(s_sDeviceFile, removed);
                Console.WriteLine("Removed from {0}: {1}", s_sDeviceFile, string.Join(" ", removed.ToArray()));
            }
            return bDeleted ? 0 : 1;
        }

        /// <summary>
        /// import: reads the previous version's device list through the import hook and prints
        /// the beans.
        /// </summary>
        private static int RunImport(string[] args)
        {
            Bean seed = new Bean();
            seed.SetValue("IsLMUTargetDevice", false);
            IDeviceImportHook hook = s_Plugin.GetDeviceImportHook("LMU", "LMUImportHook");
            hook.Init(s_AppContext, seed);
            List<Bean> devices = hook.GetOldVersionDeviceList();
            Console.WriteLine("Imported: {0}", devices.Count);
            foreach (Bean device in devices)
            {
                PrintDevice(device, "RegistrationName", "HostAddress", "IsAdminPasswordSaved", "AdministratorPassword", "TcpSocketPort", "TcpSocketSslPort");
            }
            hook.NotifyRegisteredDevice(devices);
            return 0;
        }
    }
}
