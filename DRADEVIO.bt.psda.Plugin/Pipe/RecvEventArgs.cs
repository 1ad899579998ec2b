using System;
using System.IO;

namespace DRADEVIO.Pipe
{
	public delegate void RecvEventHandler(object sender, RecvEventArgs args);

	/// <summary>
	/// One received message, without its closing 0x00 byte, rewound to 0.
	/// </summary>
	public class RecvEventArgs : EventArgs
	{
		private MemoryStream m_DataStream;

		public RecvEventArgs(MemoryStream dataStream)
		{
			m_DataStream = dataStream;
		}

		public MemoryStream DataStream
		{
			get { return m_DataStream; }
		}
	}

	internal static class PipeMessage
	{
		private const string PIPE_PREFIX = @"\\.\pipe\";

		/// <summary>
		/// System.IO.Pipes takes the bare name, so the \\.\pipe\ prefix is cut off.
		/// </summary>
		public static string ToPipeName(string sName)
		{
			if (sName.StartsWith(PIPE_PREFIX, StringComparison.OrdinalIgnoreCase))
			{
				return sName.Substring(PIPE_PREFIX.Length);
			}
			return sName;
		}

		/// <summary>
		/// Reads one message up to its 0x00 byte. Null means the other end closed the pipe.
		/// </summary>
		public static MemoryStream Read(Stream stream)
		{
			MemoryStream message = new MemoryStream();
			byte[] buffer = new byte[4096];

			while (true)
			{
				int nRead = stream.Read(buffer, 0, buffer.Length);
				if (nRead <= 0)
				{
					return null;
				}
				if (buffer[nRead - 1] == 0)
				{
					message.Write(buffer, 0, nRead - 1);
					break;
				}
				message.Write(buffer, 0, nRead);
			}
			message.Position = 0;
			return message;
		}

		/// <summary>
		/// Writes the whole stream, which WriteToXML has already ended with its 0x00 byte.
		/// </summary>
		public static void Write(Stream stream, MemoryStream message)
		{
			byte[] bytes = message.ToArray();
			if (bytes.Length == 0 || bytes[bytes.Length - 1] != 0)
			{
				Array.Resize(ref bytes, bytes.Length + 1);
			}
			stream.Write(bytes, 0, bytes.Length);
			stream.Flush();
		}
	}
}
