// Stand-in for the runtime program LogMng.exe that the LMU plug-in starts from
// <host folder>\plugins\LMU\runtime\LogMng.exe (a plain stand-in, not the runtime itself: it shows
// no log viewer and receives no logs). It speaks the V4 pipe protocol with the plug-in's own
// classes: it serves pipe B, connects to pipe A and sends OnAppExecuted, answers OnNotifyMessage,
// and for the action it is told to execute holds the action's named mutex, asks GetAppContext,
// GetDeviceCount and GetDeviceInfo, and sends OnAccessStart/OnAccessEnd for each device.
// Lines on its standard input:
//   info <device> <AdministratorPassword> <IsAdminPasswordSaved>            sends OnDeviceInfoChanged
//   openapi <device> <OpenApiLoginName> <OpenApiPassword> <IsOpenApiPasswordSaved>
//                                                                          sends OnDeviceOpenApiInfoChanged
//   quit                                                                   closes (as ForceExit does)
// where <device> is a zero-based index into the devices it read, or a device Key.
// Closing sends OnNotifyMessage with NOTIFYSYSTEMCLOSE for the running action and ends the program.
using System;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Stubs.LogMng
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            // Started by a path written with backslashes, Mono takes the folder above the
            // program's as its base, so the protocol assembly beside it is looked up here.
            AppDomain.CurrentDomain.AssemblyResolve += (sender, e) =>
            {
                string sDir = Path.GetDirectoryName(typeof(Program).Assembly.Location.Replace('\\', '/'));
                string sFile = Path.Combine(sDir, new AssemblyName(e.Name).Name + ".dll");
                return File.Exists(sFile) ? Assembly.LoadFrom(sFile) : null;
            };
            return Run(args);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static int Run(string[] args)
        {
            // The plug-in passes /"<version>" /"<document folder>" /v4 /<language> [/G].
            string[] sValues = new string[args.Length];
            for (int i = 0; i < args.Length; i++)
            {
                sValues[i] = (args[i].StartsWith("/") ? args[i].Substring(1) : args[i]).Trim('"');
            }
            Runtime.Log("started: version {0}, document folder {1}, protocol {2}, language {3}{4}",
                sValues.Length > 0 ? sValues[0] : "", sValues.Length > 1 ? sValues[1] : "",
                sValues.Length > 2 ? sValues[2] : "", sValues.Length > 3 ? sValues[3] : "",
                Array.IndexOf(sValues, "G") >= 0 ? ", generic" : "");
            if (sValues.Length < 4 || sValues[2] != "v4")
            {
                Runtime.Log("wrong arguments");
                return (int)DRADEVIO.bt.psda.Plugin.ExecuteError.InvalidArgument;
            }

            Runtime runtime = new Runtime();
            int nError = runtime.Start();
            if (nError != 0)
            {
                return nError;
            }
            runtime.ReadConsole();
            // Threads blocked in pipe or console reads do not hold the program open.
            int nExitCode = runtime.WaitForEnd();
            Environment.Exit(nExitCode);
            return nExitCode;
        }
    }
}
