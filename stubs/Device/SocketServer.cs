// Stands in for the device's HDD-full socket service, the one that the maker's native socket
// library (replaced by stubs/KMComFulWrapper) talks to on the device's TcpSocketPort. One line
// per connection, answered from the device's state:
//   "GET <password>"             -> "OK <operation>"
//   "SET <operation> <password>" -> "OK <operation>" (the new value is kept)
//   refused password -> "ERR 2", device without HDD -> "ERR 3", anything else -> "ERR 4"
// The password is URI-escaped. Settings: --socketport (default 10001), --adminpass (default
// "admin00"), --hddfull (operation when full: 0 overwrite, 1 stop; default 0), --hdd (0 for a
// device without HDD; default 1).
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Stubs.Device
{
	public static class SocketServer
	{
		private static readonly object s_Lock = new object();
		private static int s_nOperation;

		public static void Start(DeviceSettings settings)
		{
			s_nOperation = settings.GetInt("hddfull", 0);
			bool bHasHdd = settings.GetInt("hdd", 1) != 0;
			string sAdminPass = settings.Get("adminpass", "admin00");
			TcpListener listener = new TcpListener(IPAddress.Parse(settings.Address), settings.GetInt("socketport", 10001));
			listener.Start();
			Thread thread = new Thread(() =>
			{
				while (true)
				{
					TcpClient client = listener.AcceptTcpClient();
					ThreadPool.QueueUserWorkItem(_ => Serve(client, sAdminPass, bHasHdd));
				}
			});
			thread.IsBackground = true;
			thread.Start();
		}

		private static void Serve(TcpClient client, string sAdminPass, bool bHasHdd)
		{
			using (client)
			{
				try
				{
					client.ReceiveTimeout = 10000;
					NetworkStream stream = client.GetStream();
					string sLine = new StreamReader(stream, Encoding.UTF8).ReadLine() ?? "";
					byte[] abReply = Encoding.UTF8.GetBytes(Answer(sLine, sAdminPass, bHasHdd) + "\n");
					stream.Write(abReply, 0, abReply.Length);
				}
				catch (IOException)
				{
				}
			}
		}

		private static string Answer(string sLine, string sAdminPass, bool bHasHdd)
		{
			string[] asPart = sLine.Split(' ');
			int nNew = 0;
			bool bGet = (asPart.Length == 2 && asPart[0] == "GET");
			bool bSet = (asPart.Length == 3 && asPart[0] == "SET" && int.TryParse(asPart[1], out nNew) && (nNew == 0 || nNew == 1));
			if (!bGet && !bSet)
			{
				return "ERR 4";
			}
			if (Uri.UnescapeDataString(asPart[asPart.Length - 1]) != sAdminPass)
			{
				return "ERR 2";
			}
			if (!bHasHdd)
			{
				return "ERR 3";
			}
			lock (s_Lock)
			{
				if (bSet)
				{
					s_nOperation = nNew;
					Console.WriteLine("hdd-full operation set to " + nNew);
				}
				return "OK " + s_nOperation;
			}
		}
	}
}
