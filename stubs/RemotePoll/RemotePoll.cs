// Stand-in for RemotePoll.exe, the bridge between the clicker receivers and the add-in (a device: plain stand-in).
// Started as "RemotePoll.exe port N": connects to the add-in's loopback port, does the handshake, reports the
// receivers it is told to (REMOTEPOLL_RECEIVERS="serial:channel,..." and "receiver SERIAL CHANNEL" lines) and
// relays presenter-card commands typed on its standard input (forward, back, showhide, startstop, error CODE).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;

static class RemotePoll
{
    static NetworkStream stream;
    static readonly object writeLock = new object();
    static readonly Dictionary<string, int> receivers = new Dictionary<string, int>();
    static string sessionId = "";
    static int packetId;
    static readonly JavaScriptSerializer json = new JavaScriptSerializer();

    static int Main(string[] args)
    {
        int port = args.Length > 1 && args[0] == "port" ? int.Parse(args[1]) : 2048;
        foreach (string pair in (Environment.GetEnvironmentVariable("REMOTEPOLL_RECEIVERS") ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
        {
            string[] parts = pair.Split(':');
            receivers[parts[0]] = int.Parse(parts[1]);
        }
        var client = new TcpClient("127.0.0.1", port);
        stream = client.GetStream();
        Send(0x05, NextId(), new Dictionary<string, object> { ["messageType"] = "CONNECTION_REQUEST", ["description"] = "RemotePoll stand-in", ["commVersion"] = 1.0, ["appName"] = "RemotePoll", ["appVersion"] = "1.0", ["appId"] = "stand-in" });
        new Thread(ReadConsole) { IsBackground = true }.Start();

        var frame = new List<byte>();
        int b;
        while ((b = stream.ReadByte()) != -1)
        {
            if (b == 0x02) frame.Clear();
            frame.Add((byte)b);
            if (b == 0x03 && frame.Count >= 7) Handle(frame.ToArray());
        }
        return 0;
    }

    static void Handle(byte[] frame)
    {
        int id = int.Parse(Encoding.ASCII.GetString(frame, 2, 4), NumberStyles.HexNumber);
        if (frame[1] != 0x05) return;
        Send(0x06, id, null);
        var message = json.Deserialize<Dictionary<string, object>>(Encoding.UTF8.GetString(frame, 6, frame.Length - 7));
        switch ((string)message["messageType"])
        {
            case "JOIN_SESSION":
                sessionId = (string)message["sessionId"];
                Console.WriteLine("joined " + sessionId + " at " + message["url"]);
                SendStatus("NONE");
                break;
            case "SET_CHANNEL":
                receivers[(string)message["serialNumber"]] = Convert.ToInt32(message["channel"]);
                SendStatus("NONE");
                break;
        }
    }

    static void ReadConsole()
    {
        string line;
        while ((line = Console.In.ReadLine()) != null)
        {
            string[] words = line.Trim().Split(' ');
            switch (words[0].ToLowerInvariant())
            {
                case "receiver": receivers[words[1]] = int.Parse(words[2]); SendStatus("NONE"); break;
                case "error": SendStatus(words[1]); break;
                case "forward": SendCommand("COMMAND_FORWARD"); break;
                case "back": SendCommand("COMMAND_BACK"); break;
                case "showhide": SendCommand("COMMAND_SHOW_HIDE"); break;
                case "startstop": SendCommand("COMMAND_START_STOP"); break;
            }
        }
    }

    static void SendCommand(string type) => Send(0x05, NextId(), new Dictionary<string, object> { ["messageType"] = type });

    static void SendStatus(string errorCode) => Send(0x05, NextId(), new Dictionary<string, object>
    {
        ["messageType"] = "CONTROL_STATUS",
        ["sessionId"] = sessionId,
        ["errorCode"] = errorCode,
        ["receivers"] = receivers.Select(r => new Dictionary<string, object> { ["serialNumber"] = r.Key, ["channel"] = r.Value }).ToArray()
    });

    static int NextId() => Interlocked.Increment(ref packetId);

    static void Send(byte type, int id, Dictionary<string, object> body)
    {
        byte[] text = Encoding.UTF8.GetBytes(body == null ? "" : json.Serialize(body));
        var frame = new MemoryStream();
        frame.WriteByte(0x02);
        frame.WriteByte(type);
        frame.Write(Encoding.ASCII.GetBytes(id.ToString("x4")), 0, 4);
        frame.Write(text, 0, text.Length);
        frame.WriteByte(0x03);
        lock (writeLock) stream.Write(frame.ToArray(), 0, (int)frame.Length);
    }
}
