// Stand-in for the host's plug-in interfaces (the host application is not part of this
// project): an action, the device registration panel and the three device-list hooks, with the
// members the plug-in implements and the host calls.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Windows.Forms;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginEvent;

namespace DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface
{
    public interface IAction
    {
        StringCollection TargetDeviceList { get; set; }
        string PluginId { get; set; }
        string ExtensionId { get; set; }
        string ActionId { get; set; }

        bool Init(Bean AppContext, Bean accessInfoBean);
        bool Execute(Form parent);
        bool IsAlive();
        string GetLastErrorMessage();
        string GetLastErrorLevel();
        void ChangeAppContext(Bean AppContext);
        void ChangeWindowState(string WindowsState);
        bool ConfirmQuit();
        void DoQuit();

        event EventHandler<EditLockEventArgs> OnDeviceInfoEditLock;
        event EventHandler<DeviceAccessEventArgs> OnAccess;
        event EventHandler<DeviceAccessEventArgs> OnExit;
        event EventHandler<DeviceInfoChangedEventArgs> OnDeviceInfoChanged;
    }

    public interface IDeviceRegistPanel
    {
        void SetTargetData(Bean target);
        bool UpdateTargetData(Bean target, bool isClosing);
        string GetErrorMessage();
        Control GetErrorControl();
    }

    public interface IIsTargetDeviceHook
    {
        bool IsTarget(List<Bean> DeviceList);
    }

    public interface IDeviceImportHook
    {
        bool Init(Bean AppContext, Bean NewDeviceSeed);
        List<Bean> GetOldVersionDeviceList();
        bool NotifyRegisteredDevice(List<Bean> RegisteredDeviceList);
    }

    public interface IDeviceDeleteHook
    {
        bool Init(Bean AppContext, List<Bean> DeviceList);
        bool ConfirmDelete(StringCollection Key);
        bool Deleted(StringCollection Key);
    }
}
