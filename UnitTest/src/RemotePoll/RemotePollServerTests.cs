using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using RemotePollLib;

namespace UnitTest.RemotePoll
{
	[TestClass]
	public class RemotePollServerTests
	{
		private static readonly string AppDirectory = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/', '\\');

		[TestInitialize]
		public void Setup()
		{
			RemotePollServer.SetUIContext(new SynchronizationContext());
		}

		[TestCleanup]
		public void Cleanup()
		{
			RemotePollServer.Stop();
		}

		private static void WaitFor(Func<bool> condition, string what)
		{
			DateTime end = DateTime.Now.AddSeconds(15);
			while (!condition())
			{
				if (DateTime.Now > end) Assert.Fail("Timed out waiting for " + what);
				Thread.Sleep(20);
			}
		}

		[TestMethod]
		public void Bridge_JoinsSession_ReportsReceivers_AndTakesChannelChanges()
		{
			Environment.SetEnvironmentVariable("REMOTEPOLL_RECEIVERS", "RX100:3,RX200:5");
			int receiversChanged = 0;
			EventHandler onChange = (s, e) => Interlocked.Increment(ref receiversChanged);
			RemotePollServer.ReceiversChanged += onChange;
			try
			{
				RemotePollServer.Port = 20481;
				RemotePollServer.Start(AppDirectory);
				WaitFor(() => RemotePollServer.IsConnected, "the bridge to connect");

				RemotePollServer.JoinSession("http://127.0.0.1:1/", "SESSION1");
				WaitFor(() => RemotePollServer.IsJoined && RemotePollServer.Receivers.Count == 2 && receiversChanged > 0, "the receivers");
				Assert.AreEqual(3, RemotePollServer.Receivers[0].channel);

				RemotePollServer.Receivers[0].channel = 9;
				WaitFor(() => RemotePollServer.Receivers.Count == 2 && RemotePollServer.Receivers[0].channel == 9 && receiversChanged > 1, "the new channel to come back");

				RemotePollServer.Stop();
				Assert.IsFalse(RemotePollServer.IsConnected);
				Assert.AreEqual(0, RemotePollServer.Receivers.Count);

				RemotePollServer.Start(AppDirectory);
				WaitFor(() => RemotePollServer.IsConnected, "the bridge to connect again");
				Assert.IsFalse(RemotePollServer.IsJoined, "a restarted bridge has joined no session yet");
			}
			finally
			{
				RemotePollServer.ReceiversChanged -= onChange;
			}
		}

		// A raw socket in place of the bridge, to see the frames themselves
		private sealed class RawBridge : IDisposable
		{
			private readonly TcpClient client;
			private readonly NetworkStream stream;

			public RawBridge(short port)
			{
				RemotePollServer.Port = port;
				RemotePollServer.Start(Path.Combine(AppDirectory, "no-bridge-here"));
				client = new TcpClient("127.0.0.1", port);
				stream = client.GetStream();
				stream.ReadTimeout = 10000;
				WaitFor(() => RemotePollServer.IsConnected, "the server to accept");
			}

			public static byte[] Frame(byte type, int id, string json)
			{
				return Encoding.UTF8.GetBytes("\u0002" + (char)type + id.ToString("x4") + json + "\u0003");
			}

			public void Write(byte[] bytes)
			{
				stream.Write(bytes, 0, bytes.Length);
			}

			// Reads one frame, skipping the server's KEEP_ALIVEs; null when the server closed the link
			public byte[] ReadFrame()
			{
				DateTime end = DateTime.Now.AddSeconds(10);
				while (DateTime.Now < end)
				{
					var frame = new List<byte>();
					int b;
					while ((b = stream.ReadByte()) != 3)
					{
						if (b == -1) return null;
						frame.Add((byte)b);
					}
					frame.Add(3);
					if (!Encoding.UTF8.GetString(frame.ToArray()).Contains("KEEP_ALIVE")) return frame.ToArray();
				}
				throw new TimeoutException("no frame but KEEP_ALIVEs");
			}

			public void Dispose()
			{
				client.Close();
			}
		}

		[TestMethod]
		public void ConnectionRequest_IsAcknowledged_ThenAccepted()
		{
			using (var bridge = new RawBridge(20482))
			{
				bridge.Write(RawBridge.Frame(5, 0x1a, "{\"messageType\":\"CONNECTION_REQUEST\",\"commVersion\":1.0}"));

				CollectionAssert.AreEqual(RawBridge.Frame(6, 0x1a, ""), bridge.ReadFrame());
				string accepted = Encoding.UTF8.GetString(bridge.ReadFrame());
				Assert.AreEqual('\u0005', accepted[1]);
				StringAssert.EndsWith(accepted, "{\"commVersion\":1.0,\"messageType\":\"CONNECTION_ACCEPTED\"}\u0003");
			}
		}

		// A port changed while no bridge is there leaves one worker: a second link waits, unread, while the first is served
		[TestMethod]
		public void PortChange_LeavesOneWorker()
		{
			RemotePollServer.Port = 20487;
			RemotePollServer.Start(Path.Combine(AppDirectory, "no-bridge-here"));
			RemotePollServer.Port = 20488;
			using (var first = new TcpClient("127.0.0.1", 20488))
			{
				WaitFor(() => RemotePollServer.IsConnected, "the server to accept");
				using (var second = new TcpClient("127.0.0.1", 20488))
				{
					byte[] request = RawBridge.Frame(5, 1, "{\"messageType\":\"CONNECTION_REQUEST\",\"commVersion\":1.0}");
					second.GetStream().Write(request, 0, request.Length);
					Thread.Sleep(3000);
					foreach (TcpClient link in new[] { first, second })
					{
						var received = new StringBuilder();
						while (link.Available > 0) received.Append((char)link.GetStream().ReadByte());
						Assert.IsFalse(received.ToString().Contains("\u0002\u0006"), "the request was read and acknowledged");
					}
				}
			}
		}

		[TestMethod]
		public void FrameSplitOverTwoReads_IsJoinedBeforeHandling()
		{
			var commands = new List<RemotePollServer.PresenterCardCommands>();
			EventHandler<RemotePollServer.CommandArgs> onCommand = (s, e) => { lock (commands) commands.Add(e.Command); };
			RemotePollServer.CommandReceived += onCommand;
			try
			{
				using (var bridge = new RawBridge(20483))
				{
					byte[] frame = RawBridge.Frame(5, 7, "{\"messageType\":\"COMMAND_BACK\"}");
					bridge.Write(new ArraySegment<byte>(frame, 0, 12).ToArray());
					Thread.Sleep(300);
					bridge.Write(new ArraySegment<byte>(frame, 12, frame.Length - 12).ToArray());

					CollectionAssert.AreEqual(RawBridge.Frame(6, 7, ""), bridge.ReadFrame());
					WaitFor(() => { lock (commands) return commands.Count == 1; }, "the command");
					Assert.AreEqual(RemotePollServer.PresenterCardCommands.BACKWARD, commands[0]);
				}
			}
			finally
			{
				RemotePollServer.CommandReceived -= onCommand;
			}
		}

		[TestMethod]
		public void JoinSessionWithoutAck_ClosesTheLink()
		{
			using (var bridge = new RawBridge(20485))
			{
				RemotePollServer.JoinSession("http://127.0.0.1:1/", "SESSION2");
				string join = Encoding.UTF8.GetString(bridge.ReadFrame());
				StringAssert.Contains(join, "\"sessionId\":\"SESSION2\",\"url\":\"http://127.0.0.1:1/\",\"messageType\":\"JOIN_SESSION\"");

				Assert.IsNull(bridge.ReadFrame(), "no ACK within two seconds drops the bridge");
				WaitFor(() => !RemotePollServer.IsConnected, "the server to drop the bridge");
			}
		}

		[TestMethod]
		public void ControlStatusErrorCodes_RaiseDisconnectedOnlyForLostJoins()
		{
			int disconnected = 0;
			EventHandler onDisconnect = (s, e) => Interlocked.Increment(ref disconnected);
			RemotePollServer.Disconnected += onDisconnect;
			try
			{
				using (var bridge = new RawBridge(20486))
				{
					int id = 1;
					foreach (var code in new[] { "\"RECONNECTING\"", "\"NONE\"", "\"JOIN_REJECTED\"", "\"JOIN_TIMEOUT\"", "4" })
					{
						bridge.Write(RawBridge.Frame(5, id, "{\"messageType\":\"CONTROL_STATUS\",\"sessionId\":\"S\",\"errorCode\":" + code + ",\"receivers\":[]}"));
						CollectionAssert.AreEqual(RawBridge.Frame(6, id++, ""), bridge.ReadFrame());
					}
					WaitFor(() => disconnected == 3, "three disconnects");
					Thread.Sleep(200);
					Assert.AreEqual(3, disconnected);
					Assert.IsTrue(RemotePollServer.IsJoined);
				}
			}
			finally
			{
				RemotePollServer.Disconnected -= onDisconnect;
			}
		}
	}
}
