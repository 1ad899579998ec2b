using System;
using System.IO;
using System.IO.Pipes;
using System.Threading;

namespace DRADEVIO.Pipe
{
	/// <summary>
	/// Serves one client at a time over a named pipe. Each request is handed to OnRecv on the
	/// receive thread, and the handler answers on the same connection with SendResponse.
	/// </summary>
	public class PipeServer : IDisposable
	{
		private const int STOP_TIMEOUT = 2000;

		/// <summary>
		/// The state of one receive thread, so that a stopped thread that wakes late touches
		/// nothing of the one started after it.
		/// </summary>
		private class Listener
		{
			public volatile bool Stop;
			public volatile NamedPipeServerStream Stream;
			public volatile bool Answered;
			public Thread Thread;
		}

		private string m_sName;
		private NamedPipeServerStream m_FirstStream;
		private Listener m_Listener;
		private readonly object m_Sync = new object();

		public event RecvEventHandler OnRecv;

		public bool Create(string sName)
		{
			try
			{
				m_sName = PipeMessage.ToPipeName(sName);
				m_FirstStream = NewStream();
				return true;
			}
			catch (Exception)
			{
				m_sName = null;
				return false;
			}
		}

		public bool StartRecvThread()
		{
			lock (m_Sync)
			{
				if (m_sName == null)
				{
					return false;
				}
				if (m_Listener != null)
				{
					return true;
				}
				Listener listener = new Listener();
				listener.Thread = new Thread(() => RecvThread(listener));
				listener.Thread.IsBackground = true;
				m_Listener = listener;
				listener.Thread.Start();
				return true;
			}
		}

		public void StopRecvThread()
		{
			Listener listener;
			lock (m_Sync)
			{
				listener = m_Listener;
				m_Listener = null;
			}
			if (listener == null)
			{
				return;
			}
			listener.Stop = true;

			NamedPipeServerStream stream = listener.Stream;
			if (stream == null || !stream.IsConnected)
			{
				// A connection of our own wakes a thread that waits for a client.
				try
				{
					using (NamedPipeClientStream wake = new NamedPipeClientStream(".", m_sName, PipeDirection.InOut))
					{
						wake.Connect(500);
					}
				}
				catch (Exception)
				{
				}
			}
			CloseStream(listener.Stream);
			if (listener.Thread != Thread.CurrentThread)
			{
				listener.Thread.Join(STOP_TIMEOUT);
			}
		}

		public bool SendResponse(MemoryStream xmlStream)
		{
			Listener listener = m_Listener;
			if (listener == null || listener.Stream == null)
			{
				return false;
			}
			try
			{
				PipeMessage.Write(listener.Stream, xmlStream);
				listener.Answered = true;
				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}

		public void Dispose()
		{
			StopRecvThread();
			CloseStream(m_FirstStream);
			m_FirstStream = null;
		}

		private NamedPipeServerStream NewStream()
		{
			return new NamedPipeServerStream(m_sName, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.None);
		}

		private static void CloseStream(NamedPipeServerStream stream)
		{
			try
			{
				if (stream != null)
				{
					stream.Dispose();
				}
			}
			catch (Exception)
			{
			}
		}

		private void RecvThread(Listener listener)
		{
			while (!listener.Stop)
			{
				NamedPipeServerStream stream = null;
				try
				{
					lock (m_Sync)
					{
						stream = m_FirstStream ?? NewStream();
						m_FirstStream = null;
					}
					listener.Stream = stream;
					stream.WaitForConnection();

					while (!listener.Stop)
					{
						MemoryStream message = PipeMessage.Read(stream);
						if (message == null || listener.Stop)
						{
							break;
						}
						listener.Answered = false;
						try
						{
							RecvEventHandler handler = OnRecv;
							if (handler != null)
							{
								handler(this, new RecvEventArgs(message));
							}
						}
						catch (Exception)
						{
						}
						// A request nobody answered ends the connection, so the client is not
						// left waiting for a reply.
						if (!listener.Answered)
						{
							break;
						}
					}
				}
				catch (Exception)
				{
					if (!listener.Stop)
					{
						Thread.Sleep(100);
					}
				}
				CloseStream(stream);
			}
		}
	}
}
