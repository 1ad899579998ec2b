// Stand-in for the host's plug-in event arguments (the host application is not part of this
// project): the edit-lock request, the device access report and the device-change report.
using System;
using System.Collections.Specialized;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;

namespace DRADEVIO.bt.psda.Core.PluginAppInterface.pluginEvent
{
    /// <summary>
    /// Asks the host to lock (bRelease false) or release (bRelease true) the edit lock of one
    /// device; the host answers in Result.
    /// </summary>
    public class EditLockEventArgs : EventArgs
    {
        public EditLockEventArgs(string sKey, string sPluginId, string sExtensionId, string sActionId, bool bRelease)
        {
            Key = sKey;
            PluginId = sPluginId;
            ExtensionId = sExtensionId;
            ActionId = sActionId;
            IsRelease = bRelease;
        }

        public string Key { get; private set; }
        public string PluginId { get; private set; }
        public string ExtensionId { get; private set; }
        public string ActionId { get; private set; }
        public bool IsRelease { get; private set; }
        public bool Result { get; set; }
    }

    /// <summary>
    /// Reports the start (IsEnd false) or end of an access to a device, or the exit of an action.
    /// </summary>
    public class DeviceAccessEventArgs : EventArgs
    {
        public DeviceAccessEventArgs(Bean accessInfo)
        {
            AccessInfo = accessInfo;
        }

        public Bean AccessInfo { get; private set; }
        public bool IsEnd { get; set; }
    }

    /// <summary>
    /// Reports changed fields of a device; the host answers in Result whether it took them.
    /// </summary>
    public class DeviceInfoChangedEventArgs : EventArgs
    {
        public DeviceInfoChangedEventArgs(Bean deviceInfo, StringCollection modifyItemsName)
        {
            DeviceInfo = deviceInfo;
            ModifyItemsName = modifyItemsName;
        }

        public Bean DeviceInfo { get; private set; }
        public StringCollection ModifyItemsName { get; private set; }
        public bool Result { get; set; }
    }
}
