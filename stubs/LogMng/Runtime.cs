// Stand-in for the runtime program LogMng.exe (see Program.cs): its pipe side. Pipe B is served
// here, pipe A is the plug-in's; all commands to pipe A go out one at a time from one worker
// thread, which also owns the action's named mutex.
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Text;
using System.Threading;
using DRADEVIO.bt.psda.Plugin;
using DRADEVIO.Pipe;

namespace Stubs.LogMng
{
    public class Runtime
    {
        private readonly object m_Sync = new object();
        private readonly BlockingCollection<Action> m_Queue = new BlockingCollection<Action>();
        private readonly ManualResetEvent m_EndEvent = new ManualResetEvent(false);
        private readonly V4CommandHelper m_ClientHelper = new V4CommandHelper();
        private readonly V4CommandHelper m_ServerHelper = new V4CommandHelper();
        private PipeServer m_ServerB;
        private PipeClient m_ClientA;
        private int m_nExitCode;

        // The action being executed; only one at a time.
        private bool m_bRunning;
        private V4Action m_Action;
        private Mutex m_Mutex;
        // The GetDeviceInfo answers of the last read, in device index order.
        private List<XMLCommandParser> m_Devices = new List<XMLCommandParser>();

        public static void Log(string sFormat, params object[] args)
        {
            Console.WriteLine("LogMng: " + string.Format(sFormat, args));
        }

        /// <summary>
        /// Connects to pipe A, checks whose it is, serves pipe B and announces itself. Nonzero is
        /// the exit code of a failed start.
        /// </summary>
        public int Start()
        {
            m_ClientA = new PipeClient();
            if (!m_ClientA.Open(V4CommandHelper.GetPipeNameA()))
            {
                Log("cannot open pipe A");
                return (int)ExecuteError.FailedOpenPipeA;
            }

            Thread worker = new Thread(() =>
            {
                foreach (Action work in m_Queue.GetConsumingEnumerable())
                {
                    work();
                }
            });
            worker.IsBackground = true;
            worker.Start();

            // The host's process: the runtime ends with it.
            XMLCommandParser reply = Send(null, "GetProcessID");
            if (reply == null || !(reply.Arguments["ProcessID"] is int))
            {
                return (int)ExecuteError.FailedGetProcessId;
            }
            Process host;
            try
            {
                host = Process.GetProcessById((int)reply.Arguments["ProcessID"]);
            }
            catch (ArgumentException)
            {
                return (int)ExecuteError.FailedGetProcess;
            }
            // Pipe names are per user: a pipe A served by another host than the one that started
            // this runtime is not ours.
            int nParent = GetParentId();
            if (nParent > 0 && nParent != host.Id)
            {
                Log("pipe A is served by process {0}, not by the host {1} that started this runtime", host.Id, nParent);
                return (int)ExecuteError.FailedGetProcess;
            }

            m_ServerB = new PipeServer();
            if (!m_ServerB.Create(V4CommandHelper.GetPipeNameB()))
            {
                Log("cannot create pipe B");
                return (int)ExecuteError.FailedCreatePipeB;
            }
            m_ServerB.OnRecv += OnRecvB;
            if (!m_ServerB.StartRecvThread())
            {
                return (int)ExecuteError.FailedStartServer;
            }

            Thread watch = new Thread(() =>
            {
                while (!host.HasExited && !m_EndEvent.WaitOne(1000))
                {
                }
                if (host.HasExited)
                {
                    Log("host ended");
                    End(0);
                }
            });
            watch.IsBackground = true;
            watch.Start();

            if (Send(null, "OnAppExecuted") == null)
            {
                return (int)ExecuteError.FailedNotifyExecute;
            }
            return 0;
        }

        /// <summary>
        /// The process that started this one where the system tells it (/proc), else 0.
        /// </summary>
        private static int GetParentId()
        {
            try
            {
                string sStat = System.IO.File.ReadAllText("/proc/self/stat");
                return int.Parse(sStat.Substring(sStat.LastIndexOf(')') + 1).Trim().Split(' ')[1]);
            }
            catch (Exception)
            {
                return 0;
            }
        }

        /// <summary>
        /// Reads command lines from standard input on a thread of its own.
        /// </summary>
        public void ReadConsole()
        {
            Thread reader = new Thread(() =>
            {
                string sLine;
                while ((sLine = Console.In.ReadLine()) != null)
                {
                    string[] sWords = sLine.Split(new char[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                    if (sWords.Length == 0)
                    {
                        continue;
                    }
                    if (sWords[0] == "quit")
                    {
                        m_Queue.Add(Close);
                    }
                    else if (sWords[0] == "info" && sWords.Length == 4)
                    {
                        m_Queue.Add(() => SendDeviceChange("OnDeviceInfoChanged", sWords[1],
                            "AdministratorPassword", sWords[2], "IsAdminPasswordSaved", ParseBool(sWords[3])));
                    }
                    else if (sWords[0] == "openapi" && sWords.Length == 5)
                    {
                        m_Queue.Add(() => SendDeviceChange("OnDeviceOpenApiInfoChanged", sWords[1],
                            "OpenApiLoginName", sWords[2], "OpenApiPassword", sWords[3], "IsOpenApiPasswordSaved", ParseBool(sWords[4])));
                    }
                    else
                    {
                        Log("commands: info <device> <password> <saved> | openapi <device> <login> <password> <saved> | quit");
                    }
                }
            });
            reader.IsBackground = true;
            reader.Start();
        }

        public int WaitForEnd()
        {
            m_EndEvent.WaitOne();
            return m_nExitCode;
        }

        private static bool ParseBool(string sValue)
        {
            return sValue == "1" || string.Equals(sValue, "true", StringComparison.OrdinalIgnoreCase);
        }

        private void End(int nExitCode)
        {
            lock (m_Sync)
            {
                m_nExitCode = nExitCode;
            }
            m_EndEvent.Set();
        }

        /// <summary>
        /// Pipe B: the plug-in's notifications. Each is answered first and acted on afterwards
        /// by the worker, so the plug-in is never kept waiting on its own pipe.
        /// </summary>
        private void OnRecvB(object sender, RecvEventArgs args)
        {
            XMLCommandParser parser = new XMLCommandParser();
            if (!parser.ReadFromXML(args.DataStream) || !m_ServerHelper.IsRightCommand(parser) ||
                parser.CommandName != "OnNotifyMessage" ||
                !(parser.Arguments["Action"] is int) || !(parser.Arguments["NotificationID"] is int))
            {
                Log("refused: {0}", parser.CommandName);
                m_ServerHelper.SendResponse(m_ServerB, parser, (int)ExecuteError.InvalidArgument);
                return;
            }
            V4Action action = (V4Action)(int)parser.Arguments["Action"];
            NotificationID id = (NotificationID)(int)parser.Arguments["NotificationID"];
            Log("<< OnNotifyMessage {0} {1}", action, id);

            Action work = null;
            int nResult = 0;
            lock (m_Sync)
            {
                switch (id)
                {
                    case NotificationID.ExecuteApp:
                        if (!m_bRunning)
                        {
                            m_bRunning = true;
                            m_Action = action;
                            work = () => RunAction(action);
                        }
                        else if (m_Action != action)
                        {
                            // Another action is running: busy.
                            nResult = (int)ExecuteError.TimeoutOnNotifyMessage;
                        }
                        break;
                    case NotificationID.AppContext:
                        work = () => AskAppContext(action);
                        break;
                    case NotificationID.Activate:
                        Log("window of {0} brought to the front", action);
                        break;
                    case NotificationID.UpdateInfo:
                        work = () => ReadDevices(action);
                        break;
                    case NotificationID.ForceExit:
                        work = Close;
                        break;
                    default:
                        nResult = (int)ExecuteError.InvalidArgument;
                        break;
                }
            }
            m_ServerHelper.SendResponse(m_ServerB, parser, nResult);
            Log(">> Result {0}", nResult);
            if (work != null)
            {
                m_Queue.Add(work);
            }
        }

        /// <summary>
        /// Sends one command on pipe A with the given name/value pairs and returns the answer,
        /// or null when none came. A broken connection is opened again once.
        /// </summary>
        private XMLCommandParser Send(V4Action? action, string sCommand, params object[] nameValues)
        {
            XMLCommandParser parser = new XMLCommandParser();
            if (action.HasValue)
            {
                m_ClientHelper.InitXmlCommandParser(parser, action.Value);
            }
            else
            {
                m_ClientHelper.InitXmlCommandParser(parser);
            }
            parser.CommandName = sCommand;
            for (int i = 0; i + 1 < nameValues.Length; i += 2)
            {
                parser.Arguments.Add(nameValues[i], nameValues[i + 1]);
            }
            Log(">> {0}{1}", sCommand, Format(parser.Arguments));
            if (!m_ClientHelper.ExecuteCommand(m_ClientA, parser))
            {
                if (!m_ClientA.Open(V4CommandHelper.GetPipeNameA()) || !m_ClientHelper.ExecuteCommand(m_ClientA, parser))
                {
                    Log("<< (no answer)");
                    return null;
                }
            }
            Log("<< {0}{1}", parser.CommandName, Format(parser.Arguments));
            return parser;
        }

        private static string Format(IDictionary arguments)
        {
            StringBuilder sb = new StringBuilder();
            foreach (DictionaryEntry entry in arguments)
            {
                if ((string)entry.Key != "Action")
                {
                    sb.AppendFormat(" {0}={1}", entry.Key, entry.Value);
                }
            }
            return sb.ToString();
        }

        private static bool IsTrue(XMLCommandParser reply)
        {
            return reply != null && reply.Arguments["Result"] is bool && (bool)reply.Arguments["Result"];
        }

        private void RunAction(V4Action action)
        {
            bool bCreated;
            m_Mutex = new Mutex(true, V4CommandHelper.GetMutexName(action), out bCreated);
            Log("{0} started, holding mutex {1}", action, V4CommandHelper.GetMutexName(action));
            AskAppContext(action);
            ReadDevices(action);
            Log("{0}: {1} device(s) accessed; waiting (info/openapi/quit on standard input)", action, m_Devices.Count);
        }

        /// <summary>
        /// One access of one device, as the runtime's receive does it: start and end.
        /// </summary>
        private void Access(V4Action action, XMLCommandParser device)
        {
            string sKey = (string)device.Arguments["Key"];
            Send(action, "OnAccessStart", "Key", sKey, "StartDatetime", DateTime.Now);
            Send(action, "OnAccessEnd", "Key", sKey, "EndDatetime", DateTime.Now, "Status", 0,
                "Description1", action.ToString(), "Description2", device.Arguments["HostAddress"] ?? "");
        }

        private void AskAppContext(V4Action action)
        {
            Send(action, "GetAppContext");
        }

        private void ReadDevices(V4Action action)
        {
            XMLCommandParser reply = Send(action, "GetDeviceCount");
            if (!IsTrue(reply) || !(reply.Arguments["DeviceCount"] is int))
            {
                return;
            }
            int nCount = (int)reply.Arguments["DeviceCount"];
            List<XMLCommandParser> devices = new List<XMLCommandParser>();
            for (int i = 0; i < nCount; i++)
            {
                reply = Send(action, "GetDeviceInfo", "DeviceIndex", i);
                if (IsTrue(reply))
                {
                    devices.Add(reply);
                }
            }
            List<XMLCommandParser> before = m_Devices;
            m_Devices = devices;
            // Devices new to the list (the first read, or a target added while running) are
            // accessed once.
            foreach (XMLCommandParser device in devices)
            {
                if (!before.Exists(d => (string)d.Arguments["Key"] == (string)device.Arguments["Key"]))
                {
                    Access(action, device);
                }
            }
        }

        private void SendDeviceChange(string sCommand, string sDevice, params object[] nameValues)
        {
            V4Action action;
            lock (m_Sync)
            {
                if (!m_bRunning)
                {
                    Log("no action is running");
                    return;
                }
                action = m_Action;
            }
            int nIndex;
            string sKey = sDevice;
            if (int.TryParse(sDevice, out nIndex) && nIndex >= 0 && nIndex < m_Devices.Count)
            {
                sKey = (string)m_Devices[nIndex].Arguments["Key"];
            }
            object[] args = new object[nameValues.Length + 2];
            args[0] = "Key";
            args[1] = sKey;
            nameValues.CopyTo(args, 2);
            Send(action, sCommand, args);
        }

        /// <summary>
        /// Tells the plug-in the running action has closed, lets its mutex go and ends.
        /// </summary>
        private void Close()
        {
            bool bRunning;
            V4Action action;
            lock (m_Sync)
            {
                bRunning = m_bRunning;
                action = m_Action;
                m_bRunning = false;
            }
            if (bRunning)
            {
                Send(action, "OnNotifyMessage", "NotificationID", (int)V4NotifyMessage.NOTIFYSYSTEMCLOSE);
                m_Mutex.ReleaseMutex();
                m_Mutex.Dispose();
            }
            Log("closed");
            m_ClientA.Close();
            End(0);
        }
    }
}
