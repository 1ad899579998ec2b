/*
 * Runs one action against a list of target devices and relays requests between a piped counterpart
 * and the host's device data. Init stores the application context and the access bean that later
 * commands read and write. Execute then locks every target through OnDeviceInfoEditLock,
 * subscribes to the plugin's command events (and device-change events for the periodical receive),
 * and starts the work with ExecuteLMU. OnCommandRecv answers each pipe command by name, updating
 * device beans and raising access and change events. The run ends either when ExecuteLMU returns
 * false or when the system-close notification arrives; each path releases locks, raises OnExit and
 * detaches the handlers.
 */
using System;
using System.Collections.Specialized;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;

using DRADEVIO.bt.psda.Core.PluginAppInterface;
using DRADEVIO.bt.psda.Core.PluginAppInterface.pluginEvent;
using DRADEVIO.bt.psda.Core.DataContainer;
using DRADEVIO.bt.psda.Core.DataContainer.BeanDefine;
using DRADEVIO.Pipe;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    public class LMUAction : pluginInterface.IAction, IDisposable
    {
        /// <summary>
        /// Static, so one list is shared by every LMUAction instance; GetDeviceInfo looks it up by
        /// the device MAC in upper case with the colons removed.
        /// </summary>
        public static ListSaveJobLog m_SaveJobLogList = new ListSaveJobLog();

        /// <summary>
        /// Only stores the plugin; Init must still run before Execute, because the commands read
        /// m_AppContext and m_accessInfoBean.
        /// </summary>
        public LMUAction(LMUPlugin Plugin)
        {
            m_Plugin = Plugin;
        }

        /// <summary>
        /// The last EditLockEventArgs argument picks the operation: false takes a lock and true
        /// releases it. A handler reports the outcome in Result, and a false Result is treated as
        /// an error everywhere except the rollback in Execute.
        /// </summary>
        public event EventHandler<EditLockEventArgs> OnDeviceInfoEditLock;
        public event EventHandler<DeviceAccessEventArgs> OnAccess;
        public event EventHandler<DeviceAccessEventArgs> OnExit;
        public event EventHandler<DeviceInfoChangedEventArgs> OnDeviceInfoChanged;

        /// <summary>
        /// Must be set before Execute, which locks each key in it. OnDevInfoChanged adds and
        /// removes keys in this same collection while the action runs.
        /// </summary>
        public StringCollection TargetDeviceList
        {
            get { return m_TargetDeviceList; }
            set { m_TargetDeviceList = value; }
        }

        public string PluginId
        {
            get { return m_sPluginId; }
            set { m_sPluginId = value; }
        }

        public string ExtensionId
        {
            get { return m_sExtensionId; }
            set { m_sExtensionId = value; }
        }

        public string ActionId
        {
            get { return m_sActionId; }
            set { m_sActionId = value; }
        }

        protected LMUPlugin m_Plugin;
        protected string m_sPluginId;
        protected string m_sExtensionId;
        protected string m_sActionId;
        protected StringCollection m_TargetDeviceList;
        protected Bean m_AppContext;
        /// <summary>
        /// One bean is reused for the access start, access end and exit events, so each event
        /// overwrites the values the previous one set.
        /// </summary>
        protected Bean m_accessInfoBean;
               
        /// <summary>
        /// Commands that IsRightCommand rejects for this action are ignored without a response.
        /// Accepted commands with an unknown name throw.
        /// </summary>
        public void OnCommandRecv(object sender, CommandRecvEventArgs args)
        {
            V4Action actionvalue = V4CommandHelper.StringToV4Action(ActionId);
            string commandname = args.XMLCommandParser.CommandName;
            HybridDictionary listResponse = null;

            // The action value is taken from ActionId on each call; it is not cached.
            if (args.V4CommandHelper.IsRightCommand(args.XMLCommandParser, actionvalue))
            {
                switch (commandname)
                {
                    case "OnNotifyMessage":
                        {
                            // The only notification accepted is the system close. Any other ID
                            // throws before any reply is sent.
                            int notificationid = (int)args.XMLCommandParser.Arguments["NotificationID"];
                            if (notificationid != (int)V4NotifyMessage.NOTIFYSYSTEMCLOSE)
                            {
                                throw new System.ApplicationException();
                            }

                            // Exit
                            DeviceAccessEventArgs exitargs = new DeviceAccessEventArgs(m_accessInfoBean);
                            if (OnExit != null)
                            {
                                OnExit(this, exitargs);
                            }

                            // To remove the lock of Device information
                            if (OnDeviceInfoEditLock != null)
                            {
                                // Releases the lock on every target. The first failed release
                                // throws, so later devices stay locked and no response is sent.
                                foreach (string Key in m_TargetDeviceList)
                                {
                                    EditLockEventArgs lockargs = new EditLockEventArgs(Key, PluginId, ExtensionId, ActionId, true);
                                    OnDeviceInfoEditLock(this, lockargs);
                                    if (lockargs.Result == false)
                                    {
                                        throw new System.ApplicationException();
                                    }
                                }
                            }

                            // The reply goes out after the locks are released and before the
                            // handlers are detached.
                            args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, 0);

                            // Remove event handlers
                            (m_Plugin as pluginInterface.IPlugin).OnCommandRecv -= new OnCommandRecvEventHandler(OnCommandRecv);
                            // This mirrors Execute, which only attaches OnDevInfoChanged for
                            // the periodical receive.
                            if (V4CommandHelper.StringToV4Action(ActionId) == V4Action.LMUPeriodicalRecv)
                            {
                                (m_Plugin as pluginInterface.IPlugin).OnDevInfoChanged -= new OnDevInfoChangedEventHandler(OnDevInfoChanged);
                            }

                            // Runs after both handlers are detached, so this instance handles no
                            // further commands.
                            m_Plugin.ExitAction(ActionId);
                            break;
                        }

                    // Specified device management's setting change
                    case "OnDeviceInfoChanged":
                        {
                            // These names go to OnDeviceInfoChanged listeners, which use them to
                            // tell which fields of the bean changed.
                            StringCollection modifyItemsName = new StringCollection();
                            modifyItemsName.Add("AdministratorPassword");
                            modifyItemsName.Add("IsAdminPasswordSaved");

                            listResponse = args.XMLCommandParser.Arguments;
                            // An unknown key gets a false response, and the bean is left as it
                            // was.
                            Bean deviceInfo = m_Plugin.GetDeviceInfo((string)listResponse["Key"]);
                            if (deviceInfo == null)
                            {
                                args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, false);
                                break;
                            }

                            // The values are written before the event is raised, so handlers see
                            // the new password data.
                            deviceInfo.SetValue("AdministratorPassword", listResponse["AdministratorPassword"]);
                            deviceInfo.SetValue("IsAdminPasswordSaved", listResponse["IsAdminPasswordSaved"]);

                            if (OnDeviceInfoChanged != null)
                            {
                                DeviceInfoChangedEventArgs deviceInfoChangedEventArgs = new DeviceInfoChangedEventArgs(deviceInfo, modifyItemsName);
                                OnDeviceInfoChanged(this, deviceInfoChangedEventArgs);
                                // The reply carries the result set by the handlers. With no
                                // handler attached, the reply is false.
                                args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, deviceInfoChangedEventArgs.Result);
                            }
                            else
                            {
                                args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, false);
                            }
                            break;
                        }

                    // OnDeviceOpenApiInfoChanged
                    case "OnDeviceOpenApiInfoChanged":
                        {
                            StringCollection modifyItemsName = new StringCollection();
                            modifyItemsName.Add("OpenApiLoginName");
                            modifyItemsName.Add("OpenApiPassword");
                            modifyItemsName.Add("IsOpenApiPasswordSaved");

                            listResponse = args.XMLCommandParser.Arguments;
                            Bean deviceInfo = m_Plugin.GetDeviceInfo((string)listResponse["Key"]);
                            if (deviceInfo == null)
                            {
                                args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, false);
                                break;
                            }

                            // The OpenAPI sub-bean is fetched three times, and each call expects
                            // it to be present on the device bean.
                            deviceInfo.GetValueAsBean("OpenAPI").SetValue("OpenApiLoginName", listResponse["OpenApiLoginName"]);
                            deviceInfo.GetValueAsBean("OpenAPI").SetValue("OpenApiPassword", listResponse["OpenApiPassword"]);
                            deviceInfo.GetValueAsBean("OpenAPI").SetValue("IsOpenApiPasswordSaved", listResponse["IsOpenApiPasswordSaved"]);

                            if (OnDeviceInfoChanged != null)
                            {
                                DeviceInfoChangedEventArgs deviceInfoChangedEventArgs = new DeviceInfoChangedEventArgs(deviceInfo, modifyItemsName);
                                OnDeviceInfoChanged(this, deviceInfoChangedEventArgs);
                                args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, deviceInfoChangedEventArgs.Result);
                            }
                            else
                            {
                                args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, false);
                            }
                            break;
                        }

                    case "GetDeviceCount":
                        {
                            // The count is added to the parser's argument dictionary, which
                            // becomes the response. HybridDictionary.Add throws if a DeviceCount
                            // key already arrived with the command.
                            args.XMLCommandParser.Arguments.Add("DeviceCount", m_TargetDeviceList.Count);

                            args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, true);
                            break;
                        }

                    case "GetDeviceInfo":
                        {
                            int index = (int)args.XMLCommandParser.Arguments["DeviceIndex"];
                            // Valid indexes run from zero up to Count minus one. For example, with
                            // three targets, index 3 or -1 gets a false response.
                            if (index < 0 || index >= m_TargetDeviceList.Count)
                            {
                                args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, false);
                                break;
                            }

                            Bean bean = m_Plugin.GetDeviceInfo(m_TargetDeviceList[index]);
                            if (bean == null)
                            {
                                args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, false);
                                break;
                            }

                            // The fields are added to the command's own argument dictionary, so
                            // any duplicate key makes Add throw. The saved-password flag goes out
                            // as AdminPasswordSaved, not under the bean's IsAdminPasswordSaved
                            // name.
                            listResponse = args.XMLCommandParser.Arguments;
                            listResponse.Add("Key", bean.GetValueAsString("Key"));
                            listResponse.Add("RegistrationName", bean.GetValueAsString("RegistrationName"));
                            listResponse.Add("sysObjectID", bean.GetValueAsString("sysObjectID"));
                            listResponse.Add("sysName", bean.GetValueAsString("sysName"));
                            listResponse.Add("ModelName", bean.GetValueAsString("ModelName"));
                            listResponse.Add("HostAddress", bean.GetValueAsString("HostAddress"));
                            listResponse.Add("MacAddress", bean.GetValueAsString("MacAddress"));
                            listResponse.Add("AdministratorPassword", bean.GetValueAsString("AdministratorPassword"));
                            listResponse.Add("AdminPasswordSaved", bean.GetValueAsBoolean("IsAdminPasswordSaved"));
                            listResponse.Add("TcpSocketPort", bean.GetValueAsInteger("TcpSocketPort"));
                            listResponse.Add("TcpSocketSslPort", bean.GetValueAsInteger("TcpSocketSslPort"));
                            listResponse.Add("RegistrationDateTime", bean.GetValueAsDateTime("RegistrationDateTime"));
                            listResponse.Add("IsLMUTargetDevice", bean.GetValueAsBoolean("IsLMUTargetDevice"));

                            Bean openapi = bean.GetValueAsBean("OpenAPI");
                            listResponse.Add("OpenApiLoginName", openapi.GetValueAsString("OpenApiLoginName"));
                            listResponse.Add("OpenApiPassword", openapi.GetValueAsString("OpenApiPassword"));
                            listResponse.Add("IsOpenApiPasswordSaved", openapi.GetValueAsBoolean("IsOpenApiPasswordSaved"));
                            listResponse.Add("SslOn", openapi.GetValueAsBoolean("SslOn"));
                            listResponse.Add("OpenApiPort", openapi.GetValueAsInteger("OpenApiPort"));
                            listResponse.Add("OpenApiSslPort", openapi.GetValueAsInteger("OpenApiSslPort"));

                            // JobLog取得
                            string macaddress = bean.GetValueAsString("MacAddress").ToUpper();
                            // This normalizes the MAC to the form used by the save-job-log list.
                            // For example, "0a:1b:2c" becomes "0A1B2C" after ToUpper and the colon
                            // removal.
                            macaddress = macaddress.Replace(":", "");
                            bool IsSaveJobLog = m_SaveJobLogList.GetSaveFlag(macaddress);
                            listResponse.Add("IsSaveJobLog", IsSaveJobLog);

                            args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, true);
                            break;
                        }

                    case "GetAppContext":
                        {
                            listResponse = args.XMLCommandParser.Arguments;

                            // Reads the context from Init, or a newer one from ChangeAppContext.
                            listResponse.Add("AutoprotectEnable", m_AppContext.GetValueAsBoolean("AutoprotectEnable"));
                            listResponse.Add("AutoprotectPassword", m_AppContext.GetValueAsString("AutoprotectPassword"));
                            listResponse.Add("AutoprotectTimeout", m_AppContext.GetValueAsInteger("AutoprotectTimeout"));

                            args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser, true);
                            break;
                        }

                    case "OnAccessStart":
                        {
                            listResponse = args.XMLCommandParser.Arguments;

                            // Only the key, the action ID and the start time are set here. The
                            // bean object is the same one later passed on OnAccessEnd and on exit.
                            m_accessInfoBean.SetValue("Key", listResponse["Key"]);
                            m_accessInfoBean.SetValue("actionid", ActionId);
                            m_accessInfoBean.SetValue("StartDatetime", listResponse["StartDatetime"]);

                            if (OnAccess != null)
                            {
                                DeviceAccessEventArgs startargs = new DeviceAccessEventArgs(m_accessInfoBean);
                                OnAccess(this, startargs);
                            }
                            // This reply carries no result flag, unlike the device commands.
                            args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser);
                            break;
                        }

                    case "OnAccessEnd":
                        {
                            listResponse = args.XMLCommandParser.Arguments;

                            m_accessInfoBean.SetValue("Key", listResponse["Key"]);
                            m_accessInfoBean.SetValue("actionid", ActionId);
                            m_accessInfoBean.SetValue("EndDatetime", listResponse["EndDatetime"]);
                            m_accessInfoBean.SetValue("Status", listResponse["Status"]);
                            m_accessInfoBean.SetValue("Description1", listResponse["Description1"]);
                            m_accessInfoBean.SetValue("Description2", listResponse["Description2"]);

                            if (OnAccess != null)
                            {
                                DeviceAccessEventArgs endargs = new DeviceAccessEventArgs(m_accessInfoBean);
                                // Both start and end raise the same OnAccess event; IsEnd is what
                                // tells the end apart from the start.
                                endargs.IsEnd = true;
                                OnAccess(this, endargs);
                            }
                            args.V4CommandHelper.SendResponse(args.PipeServer, args.XMLCommandParser);
                            break;
                        }

                    default:
                        // Any command name not listed here throws ApplicationException.
                        throw new System.ApplicationException();
                }
            }
        }

        /// <summary>
        /// When the OnDevInfoChanged event has taken place
        /// In the case of a target, will add to the list of TargetDeviceList
        /// In the case of outside of the target, will remove from the list of TargetDeviceList
        /// </summary>
        public void OnDevInfoChanged(object sender, DevInfoChangedEventArgs args)
        {
            // i is declared outside the loop because after the search it holds the match index, or
            // Count when there is no match.
            int i = 0;
            bool bUpdate = false;

            // Obtaining information of devices.
            Bean deviceInfo = m_Plugin.GetDeviceInfo(args.Key);
            // Devices the plugin does not know are ignored; the list stays as it is.
            if (deviceInfo == null)
            {
                return;
            }
            bool isLMUTargetDevice = deviceInfo.GetValueAsBoolean("IsLMUTargetDevice");

            // Find the specified device from the list of target device.
            for (i = 0; i < m_TargetDeviceList.Count; i++ )
            {
                // A linear search by exact string match. For example, with keys [A, B], searching
                // for B leaves i at 1, and searching for C leaves i at 2, which means not found.
                if(m_TargetDeviceList[i] == args.Key) break;
            }

            // If it is a target device
            if (i < m_TargetDeviceList.Count)
            {
                if (isLMUTargetDevice == false)
                {
                    // The key is removed before the lock release. A failed release then throws
                    // after the list has already changed, and before NotifyUpdateDeviceInfo runs.
                    m_TargetDeviceList.RemoveAt(i);
                    bUpdate = true;

                    // Release the lock taken for this device, as the exit does (bUserRelease true).
                    EditLockEventArgs lockargs = new EditLockEventArgs(args.Key, PluginId, ExtensionId, ActionId, true);
                    if (OnDeviceInfoEditLock != null)
                    {
                        OnDeviceInfoEditLock(this, lockargs);
                        if (lockargs.Result == false)
                        {
                            throw new System.ApplicationException();
                        }
                    }
                }
            }
            // In the case of non-target device
            else
            {
                if (isLMUTargetDevice == true)
                {
                    // The key is added before the lock is taken. A failed lock throws with the
                    // device already in the list.
                    m_TargetDeviceList.Add(args.Key);
                    bUpdate = true;

                    // Executes the OnDeviceInfoEditLock event
                    // Specify false for the last argument (bUserRelease) in EditLockEventArgs.
                    // If the Result property of EditLockEventArgs is false, treat it as an error
                    EditLockEventArgs lockargs = new EditLockEventArgs(args.Key, PluginId, ExtensionId, ActionId, false);
                    if (OnDeviceInfoEditLock != null)
                    {
                        OnDeviceInfoEditLock(this, lockargs);
                        if (lockargs.Result == false) 
                        {
                            throw new System.ApplicationException();
                        }
                    }
                }
            }

            // Notification happens only when the list gained or lost a key, not when a device's
            // flag already matched its membership.
            if (bUpdate)
            {
                // Notice to update the device information Task
                m_Plugin.NotifyUpdateDeviceInfo(ActionId);
            }
        }

        /// <summary>
        /// Both beans are required, and a null throws ArgumentNullException. The true return is
        /// unconditional.
        /// </summary>
        public bool Init(Bean AppContext, Bean accessInfoBean)
        {
             if (AppContext == null || accessInfoBean == null)
             {
                 throw new System.ArgumentNullException();
             }

            m_AppContext = AppContext;
            m_accessInfoBean = accessInfoBean;

            // Language (not used)
            string strLang = m_AppContext.GetValueAsString("Language");

            return true;
        }

        /// <summary>
        /// Locks every target first, then subscribes and starts the work. A true result leaves the
        /// handlers attached until the system-close notification.
        /// </summary>
        public bool Execute(Form parent)
        {
            bool bRet = false;

            // The lock of, including any change device management
            if (OnDeviceInfoEditLock != null)
            {
                // A failed lock releases the earlier devices and throws, with no handlers attached
                // yet.
                foreach (string Key in m_TargetDeviceList)
                {
                    EditLockEventArgs lockargs = new EditLockEventArgs(Key, PluginId, ExtensionId, ActionId, false);
                    OnDeviceInfoEditLock(this, lockargs);
                    if (lockargs.Result == false)
                    {
                        // Rolls back only the devices before the failing key. For example, with
                        // list [A, B, C] where B fails, IndexOf(B) is 1, so A alone is released.
                        // The results of these releases are not checked.
                        for (int i = 0; i < m_TargetDeviceList.IndexOf(Key); i++)
                        {
                            OnDeviceInfoEditLock(this, new EditLockEventArgs(m_TargetDeviceList[i], PluginId, ExtensionId, ActionId, true));
                        }
                        throw new System.ApplicationException();
                    }
                }
            }

            // Add event handler
            (m_Plugin as pluginInterface.IPlugin).OnCommandRecv += new OnCommandRecvEventHandler(OnCommandRecv);

            // Only the periodical receive follows device-change events; the teardown paths use the
            // same test when detaching.
            if (V4CommandHelper.StringToV4Action(ActionId) == V4Action.LMUPeriodicalRecv)
            {
                (m_Plugin as pluginInterface.IPlugin).OnDevInfoChanged += new OnDevInfoChangedEventHandler(OnDevInfoChanged);
            }

            // The plugin's ExecuteLMU decides success. A false result triggers the full rollback
            // below.
            bRet = m_Plugin.ExecuteLMU(this);

            if (bRet == false)
            {
                // Cancel the locking
                if (OnDeviceInfoEditLock != null)
                {
                    // A failed release throws here, before OnExit is raised and before the
                    // handlers are detached.
                    foreach (string Key in m_TargetDeviceList)
                    {
                        EditLockEventArgs lockargs = new EditLockEventArgs(Key, PluginId, ExtensionId, ActionId, true);
                        OnDeviceInfoEditLock(this, lockargs);

                        if (lockargs.Result == false)
                        {
                            throw new System.ApplicationException();
                        }
                    }
                }

                // Exit
                DeviceAccessEventArgs exitargs = new DeviceAccessEventArgs(m_accessInfoBean);
                // Raised with the shared access bean, as in the system-close path.
                if (OnExit != null)
                {
                    OnExit(this, exitargs);
                }

                // Remove event handlers
                (m_Plugin as pluginInterface.IPlugin).OnCommandRecv -= new OnCommandRecvEventHandler(OnCommandRecv);
                if (V4CommandHelper.StringToV4Action(ActionId) == V4Action.LMUPeriodicalRecv)
                {
                    (m_Plugin as pluginInterface.IPlugin).OnDevInfoChanged -= new OnDevInfoChangedEventHandler(OnDevInfoChanged);
                }
            }
            
            return bRet;
        }

        /// <summary>
        /// This and the members that follow pass ActionId to the plugin, so the plugin can tell
        /// which running action the call refers to.
        /// </summary>
        public bool IsAlive()
        {
            return m_Plugin.IsAlive(ActionId);
        }

        public string GetLastErrorMessage()
        {
            return m_Plugin.LastErrorMessage;
        }

        public string GetLastErrorLevel()
        {
            return m_Plugin.LastErrorLevel;
        }

        /// <summary>
        /// Dispose does nothing; the handlers are detached only by the two exit paths.
        /// </summary>
        public void Dispose()
        {
        }

        /// <summary>
        /// Unlike Init, this has no null check. The new context is what later GetAppContext
        /// commands read.
        /// </summary>
        public void ChangeAppContext(Bean AppContext)
        {
            m_AppContext = AppContext;
            m_Plugin.NotifyChangeAppContext(ActionId);
        }

        public void ChangeWindowState(string WindowsState)
        {
            // Only the exact string "Active" is acted on; every other window state is ignored.
            if (WindowsState == "Active")
            {
                m_Plugin.NotifyActivateWindow(ActionId);
            }
        }
        
        public bool ConfirmQuit()
        {
            return m_Plugin.ConfirmQuit(ActionId);
        }

        /// <summary>
        /// Forces the exit without calling ConfirmQuit first.
        /// </summary>
        public void DoQuit()
        {
            m_Plugin.ForceExit(ActionId);
        }
    }
}
