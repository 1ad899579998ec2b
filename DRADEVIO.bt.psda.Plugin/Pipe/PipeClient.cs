using System;
using System.IO;
using System.IO.Pipes;

namespace DRADEVIO.Pipe
{
	/// <summary>
	/// Sends one request at a time over a named pipe and waits for its reply.
	/// </summary>
	public class PipeClient : IDisposable
	{
		private const int CONNECT_TIMEOUT = 10000;

		private NamedPipeClientStream m_Stream;

		public bool Open(string sName)
		{
			Close();
			try
			{
				m_Stream = new NamedPipeClientStream(".", PipeMessage.ToPipeName(sName), PipeDirection.InOut);
				m_Stream.Connect(CONNECT_TIMEOUT);
				return true;
			}
			catch (Exception)
			{
				Close();
				return false;
			}
		}

		/// <summary>
		/// False means the pipe is not open or the exchange failed.
		/// </summary>
		public bool ExecuteCommand(MemoryStream request, MemoryStream response)
		{
			if (m_Stream == null)
			{
				return false;
			}
			try
			{
				PipeMessage.Write(m_Stream, request);
				MemoryStream reply = PipeMessage.Read(m_Stream);
				if (reply == null)
				{
					return false;
				}
				response.SetLength(0);
				reply.WriteTo(response);
				response.Position = 0;
				return true;
			}
			catch (IOException)
			{
				return false;
			}
			catch (ObjectDisposedException)
			{
				return false;
			}
			catch (InvalidOperationException)
			{
				return false;
			}
		}

		public void Close()
		{
			if (m_Stream != null)
			{
				m_Stream.Dispose();
				m_Stream = null;
			}
		}

		public void Dispose()
		{
			Close();
		}
	}
}
