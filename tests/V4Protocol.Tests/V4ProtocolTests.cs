/*
 * Tests the PSDAv4 XML command layer. XMLCommandParser messages are written to a stream and read
 * back, and hand-written malformed messages must be refused. V4CommandHelper.IsRightCommand must
 * match protocol, version, action and sequence. Notify commands travel over a named pipe from
 * PipeClient to PipeServer. In the pipe tests the handler is attached and the receive thread
 * started before the client opens, and the value the handler passes to SendResponse is what
 * SendNotifyCommand hands back through its ref argument.
 */
using System;
using System.IO;
using System.Text;
using DRADEVIO.Pipe;
using Xunit;

namespace DRADEVIO.bt.psda.Plugin.Tests
{
	public class V4ProtocolTests
	{
		/// <summary>
		/// Writes the parser to memory and parses a fresh parser from the same bytes, asserting
		/// that both steps report success.
		/// </summary>
		private static XMLCommandParser RoundTrip(XMLCommandParser parser)
		{
			MemoryStream stream = new MemoryStream();
			Assert.True(parser.WriteToXML(stream));
			// Rewinds the stream after writing; without this the reader would start at the end and
			// find nothing.
			stream.Position = 0;
			XMLCommandParser read = new XMLCommandParser();
			Assert.True(read.ReadFromXML(stream));
			return read;
		}

		[Fact]
		public void EveryArgumentTypeSurvivesARoundTrip()
		{
			XMLCommandParser parser = new XMLCommandParser();
			// Initialisation is expected to fill in protocol name, version, sequence 1 and an
			// Action argument, which the asserts below check.
			new V4CommandHelper().InitXmlCommandParser(parser, V4Action.LMUExport);
			parser.CommandName = "GetDeviceInfo";
			DateTime when = new DateTime(2026, 12, 15, 10, 20, 30);
			// The text holds '<' and '&', so it only survives if writing escapes them and reading
			// restores them.
			parser.Arguments.Add("Text", "a<b & c");
			parser.Arguments.Add("Count", 42);
			parser.Arguments.Add("Flag", true);
			parser.Arguments.Add("Ratio", 1.5);
			parser.Arguments.Add("When", when);
			// The values 0 and 255 cover both ends of the byte range.
			parser.Arguments.Add("Bytes", new byte[] { 0, 1, 255 });

			XMLCommandParser read = RoundTrip(parser);

			Assert.Equal("PSDAv4", read.ProtocolName);
			Assert.Equal("1.0", read.Version);
			Assert.Equal("GetDeviceInfo", read.CommandName);
			Assert.Equal(1, read.SequenceID);
			// Action is stored as the enum's int value, not as the enum itself.
			Assert.Equal((int)V4Action.LMUExport, read.Arguments["Action"]);
			Assert.Equal("a<b & c", read.Arguments["Text"]);
			Assert.Equal(42, read.Arguments["Count"]);
			Assert.Equal(true, read.Arguments["Flag"]);
			Assert.Equal(1.5, read.Arguments["Ratio"]);
			Assert.Equal(when, read.Arguments["When"]);
			Assert.Equal(new byte[] { 0, 1, 255 }, (byte[])read.Arguments["Bytes"]);

			// Arguments written without indenting are all read too.
			XMLCommandParser compact = new XMLCommandParser();
			// Elements follow each other with no whitespace between them, so reading must not
			// depend on indentation to find the next argument.
			Assert.True(compact.ReadFromXML(new MemoryStream(Encoding.UTF8.GetBytes("<?xml version=\"1.0\"?><Protocol name=\"PSDAv4\" version=\"1.0\">" +
				"<Command name=\"A\" id=\"1\"><X type=\"Int32\">1</X><Y type=\"String\">b</Y></Command></Protocol>"))));
			Assert.Equal(1, compact.Arguments["X"]);
			Assert.Equal("b", compact.Arguments["Y"]);
		}

		/// <summary>
		/// The cases, in order, are: no XML declaration, Protocol without a name, Order instead of
		/// Command, an argument without a type, and an Int64 type tag that the reader does not
		/// accept.
		/// </summary>
		[Theory]
		[InlineData("<Protocol name=\"PSDAv4\" version=\"1.0\"><Command name=\"A\" id=\"1\"/></Protocol>")]
		[InlineData("<?xml version=\"1.0\"?><Protocol version=\"1.0\"><Command name=\"A\" id=\"1\"/></Protocol>")]
		[InlineData("<?xml version=\"1.0\"?><Protocol name=\"PSDAv4\" version=\"1.0\"><Order name=\"A\" id=\"1\"/></Protocol>")]
		[InlineData("<?xml version=\"1.0\"?><Protocol name=\"PSDAv4\" version=\"1.0\"><Command name=\"A\" id=\"1\"><X>1</X></Command></Protocol>")]
		[InlineData("<?xml version=\"1.0\"?><Protocol name=\"PSDAv4\" version=\"1.0\"><Command name=\"A\" id=\"1\"><X type=\"Int64\">1</X></Command></Protocol>")]
		public void MalformedMessageIsRefused(string xml)
		{
			XMLCommandParser parser = new XMLCommandParser();
			Assert.False(parser.ReadFromXML(new MemoryStream(Encoding.UTF8.GetBytes(xml))));
		}

		[Fact]
		public void IsRightCommandChecksProtocolActionAndSequence()
		{
			V4CommandHelper helper = new V4CommandHelper();
			XMLCommandParser parser = new XMLCommandParser();
			helper.InitXmlCommandParser(parser, V4Action.LMURecv);

			Assert.True(helper.IsRightCommand(parser, V4Action.LMURecv, 1));
			// Sequence 2 does not match the 1 that initialisation set.
			Assert.False(helper.IsRightCommand(parser, V4Action.LMURecv, 2));
			Assert.False(helper.IsRightCommand(parser, V4Action.LMUViewer));
			parser.Version = "2.0";
			Assert.False(helper.IsRightCommand(parser));
			parser.Version = "1.0";
			parser.ProtocolName = "PSDAv3";
			Assert.False(helper.IsRightCommand(parser));
		}

		[Fact]
		public void SendNotifyCommandGetsTheServersResult()
		{
			// A GUID makes the pipe name unique to each run, so concurrent runs cannot open each
			// other's pipe.
			string sName = @"\\.\pipe\lmu-test-" + Guid.NewGuid().ToString("N");
			V4CommandHelper serverHelper = new V4CommandHelper();
			int nReceivedId = -1;

			using (PipeServer server = new PipeServer())
			using (PipeClient client = new PipeClient())
			{
				Assert.True(server.Create(sName));
				server.OnRecv += (sender, args) =>
				{
					XMLCommandParser request = new XMLCommandParser();
					request.ReadFromXML(args.DataStream);
					nReceivedId = (int)request.Arguments["NotificationID"];
					// The 7 passed here is the result the client must see below.
					serverHelper.SendResponse(server, request, 7);
				};
				Assert.True(server.StartRecvThread());
				Assert.True(client.Open(sName));

				int nResult = 0;
				Assert.True(new V4CommandHelper().SendNotifyCommand(client, V4Action.LMUViewer, NotificationID.ForceExit, ref nResult));
				Assert.Equal(7, nResult);
				// ForceExit is passed in, but the server must receive DoQuit, so the id is mapped
				// before it goes on the wire.
				Assert.Equal((int)NotificationID.DoQuit, nReceivedId);
			}
		}

		[Fact]
		public void ServerSurvivesAThrowingHandlerAndARestart()
		{
			string sName = @"\\.\pipe\lmu-test-" + Guid.NewGuid().ToString("N");
			V4CommandHelper helper = new V4CommandHelper();
			bool bThrow = true;

			using (PipeServer server = new PipeServer())
			{
				Assert.True(server.Create(sName));
				server.OnRecv += (sender, args) =>
				{
					if (bThrow)
					{
						throw new InvalidOperationException();
					}
					XMLCommandParser request = new XMLCommandParser();
					request.ReadFromXML(args.DataStream);
					helper.SendResponse(server, request, 0);
				};
				Assert.True(server.StartRecvThread());

				// Starting at -1 means the later check for 0 proves a result was actually written.
				int nResult = -1;
				using (PipeClient client = new PipeClient())
				{
					Assert.True(client.Open(sName));
					// The throwing handler never answers, so the send must report failure instead
					// of hanging or succeeding.
					Assert.False(helper.SendNotifyCommand(client, V4Action.LMUViewer, NotificationID.Exit, ref nResult));
				}

				// The receive thread is stopped and started again on the same server to show that
				// a restart still accepts new clients.
				server.StopRecvThread();
				Assert.True(server.StartRecvThread());
				bThrow = false;
				using (PipeClient client = new PipeClient())
				{
					Assert.True(client.Open(sName));
					Assert.True(helper.SendNotifyCommand(client, V4Action.LMUViewer, NotificationID.Exit, ref nResult));
					Assert.Equal(0, nResult);
				}
			}
		}
	}
}
