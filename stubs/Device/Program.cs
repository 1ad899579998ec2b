// Stand-in for a multifunction printer on this machine (a plain stand-in, not the device's
// firmware): one program that serves the OpenAPI, the HDD-full socket protocol and an SNMP v1
// agent on one loopback address, with its settings on the command line as --name value pairs.
// It runs until its standard input reads "quit" or the process is ended.
using System;
using System.Collections.Generic;

namespace Stubs.Device
{
	public class DeviceSettings
	{
		private readonly Dictionary<string, string> m_Values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

		public DeviceSettings(string[] args)
		{
			for (int i = 0; i + 1 < args.Length; i += 2)
			{
				m_Values[args[i].TrimStart('-')] = args[i + 1];
			}
		}

		public string Get(string sName, string sDefault)
		{
			string sValue;
			return m_Values.TryGetValue(sName, out sValue) ? sValue : sDefault;
		}

		public int GetInt(string sName, int nDefault)
		{
			return int.Parse(Get(sName, nDefault.ToString()));
		}

		/// <summary>The loopback address every part binds, 127.0.0.1 unless --address names another.</summary>
		public string Address
		{
			get { return Get("address", "127.0.0.1"); }
		}
	}

	public static class Program
	{
		public static int Main(string[] args)
		{
			DeviceSettings settings = new DeviceSettings(args);
			OpenApiServer.Start(settings);
			SnmpAgent.Start(settings);
			SocketServer.Start(settings);
			Console.WriteLine("device ready on " + settings.Address);

			string sLine;
			while ((sLine = Console.ReadLine()) != "quit")
			{
				if (sLine == null)
				{
					System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
				}
			}
			return 0;
		}
	}
}
