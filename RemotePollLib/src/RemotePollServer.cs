/*
 * Runs a loopback TCP server that launches a companion executable, exchanges framed JSON control
 * messages with it, and turns what it receives into UI events for status, receiver lists,
 * disconnects and presenter commands. Start builds the executable path and calls InternalStart,
 * which opens a TcpListener on Port and runs Listen on a BackgroundWorker. Listen accepts one
 * client at a time and hands it to ClientHandler, which repeatedly reads input, sends queued
 * output, sends keep-alives and closes the client when acknowledgements or input stop arriving.
 * Incoming bytes are split into STX…ETX frames by ProcessInputBytes, parsed by
 * TCPWrapperMessage.Load and dispatched by HandleMessage; ENQ frames are deserialized through
 * ControlMessageJSONConverter. Worker-side notifications are posted to the context given to
 * SetUIContext, and the worker and callers share static state such as the output queue, client,
 * receivers and flags.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

using NLog;

namespace RemotePollLib
{
    /// <summary>
    /// Reads a ControlMessage from JSON and picks the concrete subclass from its "messageType"
    /// field; it is only passed to deserialization calls, and writing throws.
    /// </summary>
    class ControlMessageJSONConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return typeof(ControlMessage).IsAssignableFrom(objectType);
        }

        /// <summary>
        /// Loads the whole object into a JObject first so the type field can be inspected before
        /// any fields are filled. A missing messageType or a failed load yields null; if Populate
        /// throws after the instance exists, that partly filled instance is returned. Example:
        /// {"messageType":"STATUS","responseCount":3} becomes a Status with responseCount 3, while
        /// "COMMAND_FORWARD" becomes a plain ControlMessage holding only messageType.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            ControlMessage value = null;
            try
            {
                JObject jObject = JObject.Load(reader);

                if (jObject["messageType"] != null)
                {
                    switch (jObject["messageType"].ToString())
                    {
                        case ControlMessage.CONNECTION_REQUEST:
                            value = new ControlMessage.ConnectionRequest();
                            break;
                        case ControlMessage.STATUS:
                            value = new ControlMessage.Status();
                            break;
                        case ControlMessage.CONTROL_STATUS:
                            value = new ControlMessage.ControlStatus();
                            break;
                        default:
                            value = new ControlMessage();
                            break;
                    }

                    // Uses a fresh reader over the JObject because Load has already consumed the
                    // original reader.
                    serializer.Populate(jObject.CreateReader(), value);
                }
            }
            catch (Exception)
            {
                // Do nothing - retry, skip, abort
            }

            return value;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            // Outgoing messages are serialized with the default serializer in
            // CreateControlMessage, which does not pass this converter.
            throw new NotSupportedException();
        }
    }


    /// <summary>
    /// Base shape of every JSON control message: the string constants are the values of
    /// messageType, and the nested subclasses add fields for particular types. Incoming types map
    /// to subclasses only in the converter; outgoing ones are built by Create or by the SetChannel
    /// and JoinSession constructors.
    /// </summary>
    public class ControlMessage
    {
        public const string KEEP_ALIVE = "KEEP_ALIVE";
        public const string CONNECTION_REQUEST = "CONNECTION_REQUEST";
        public const string CONNECTION_ACCEPTED = "CONNECTION_ACCEPTED";
        public const string STATUS = "STATUS";
        public const string CONTROL_STATUS = "CONTROL_STATUS";
        public const string SET_CHANNEL = "SET_CHANNEL";
        public const string JOIN_SESSION = "JOIN_SESSION";
        public const string DISCONNECT = "DISCONNECT";

        /// <summary>
        /// The wire values carry a "COMMAND_" prefix that the constant names omit; DoCommand maps
        /// these four to PresenterCardCommands.
        /// </summary>
        public const string START_STOP = "COMMAND_START_STOP";
        public const string SHOW_HIDE = "COMMAND_SHOW_HIDE";
        public const string FORWARD = "COMMAND_FORWARD";
        public const string BACK = "COMMAND_BACK";


        #region Main messages

        /// <summary>
        /// Carried in CONTROL_STATUS; UpdateStatus raises Disconnected for DISCONNECTED,
        /// JOIN_REJECTED and JOIN_TIMEOUT, only logs RECONNECTING, and takes no action for NONE or
        /// RESPONSES_REJECTED.
        /// </summary>
        public enum ControlErrorCodes {
            NONE,
            JOIN_REJECTED,
            JOIN_TIMEOUT,
            RECONNECTING,
            DISCONNECTED,
            RESPONSES_REJECTED
        };

        /// <summary>
        /// Sent by the remote app to open the handshake; HandleCommandMessage acknowledges it and
        /// replies with CONNECTION_ACCEPTED without reading these fields.
        /// </summary>
        public class ConnectionRequest : ControlMessage
        {
            public string description;
            public double commVersion;
            public string appName;
            public string appVersion;
            public string appId;
        }

        /// <summary>
        /// Counts reported by the remote app; a STATUS message is deserialized into this type and
        /// only acknowledged.
        /// </summary>
        public class Status : ControlMessage
        {
            public long responseCount;
            public long queueCount;
        }

        /// <summary>
        /// Session and receiver snapshot from the remote app; UpdateStatus treats a non-empty
        /// sessionId as joined and replaces the shared receivers list with these entries.
        /// </summary>
        internal class ControlStatus : ControlMessage
        {
            public string sessionId;
            public ControlErrorCodes errorCode;
            public List<ReceiverModel> receivers;
        }

        #endregion // Main messages


        #region Connection setup messages

        public class ConnectionAccepted : ControlMessage
        {
            /// <summary>
            /// Create leaves this default in place, so the CONNECTION_ACCEPTED reply always reports
            /// 1.0.
            /// </summary>
            public double commVersion = 1.0;
        }

        /// <summary>
        /// Built by ReceiverModel when a watched receiver's channel changes, then queued for the
        /// remote app.
        /// </summary>
        internal class SetChannel : ControlMessage
        {
            public string serialNumber;
            public int channel;

            public SetChannel(string serial, int newChannel)
            {
                messageType = SET_CHANNEL;
                serialNumber = serial;
                channel = newChannel;
            }
        }

        /// <summary>
        /// Queued by RemotePollServer.JoinSession to ask the remote app to join a session at the
        /// given server URL.
        /// </summary>
        internal class JoinSession : ControlMessage
        {
            public string sessionId;
            public string url;

            public JoinSession(string mobileSession, string serverUrl)
            {
                messageType = JOIN_SESSION;
                sessionId = mobileSession;
                url = serverUrl;
            }
        }
        
        #endregion // Connection setup messages

        /// <summary>
        /// Discriminator read by the converter and switched on by HandleCommandMessage and
        /// DoCommand; as a public field it is serialized alongside the subclass fields.
        /// </summary>
        public string messageType;

        public ControlMessage() { }

        /// <summary>
        /// Only CONNECTION_ACCEPTED gets a subclass here; every other type, KEEP_ALIVE included,
        /// becomes a bare message whose JSON holds just messageType.
        /// </summary>
        public static ControlMessage Create(string type)
        {
            ControlMessage message;

            if (type == CONNECTION_ACCEPTED)
            {
                message = new ConnectionAccepted();
            }
            else
            {
                message = new ControlMessage();
            }

            message.messageType = type;

            return message;
        }
    }


    /// <summary>
    /// One receiver in the shared list; entries taken from a CONTROL_STATUS are marked as watchers,
    /// so later channel edits are sent back to the remote app.
    /// </summary>
    public class ReceiverModel
    {
        private string _serialNumber;
        private int _channel;
        /// <summary>
        /// Stays false while Json.NET fills channel, unless the JSON itself sets it earlier, so
        /// incoming values are not normally echoed back; UpdateStatus sets it to true afterwards.
        /// </summary>
        public bool watcher = false;

        public string serialNumber
        {
            get
            {
                return _serialNumber;
            }
            set
            {
                _serialNumber = value;
            }
        }

        public int channel
        {
            get
            {
                return _channel;
            }
            set
            {
                // Assigning the current channel is a no-op; for a watcher, changing 3 to 3 queues
                // nothing, while 3 to 5 queues SET_CHANNEL with channel 5.
                if (_channel != value)
                {
                    _channel = value;

                    // Only receivers reported by the remote app are pushed back to it
                    if (watcher)
                    {
                        RemotePollServer.SendMessage(new ControlMessage.SetChannel(_serialNumber, value));
                    }
                }
            }
        }
    }

    /// <summary>
    /// All state is static, so there is one server and at most one connected client per process;
    /// public members are called from the UI side while Listen and ClientHandler run on the worker
    /// thread.
    /// </summary>
    public static class RemotePollServer
    {
        private static Logger logger = LogManager.GetCurrentClassLogger();


        #region Setup and setting values

        // JSON converters
        internal static IsoDateTimeConverter JsonDateConverter = new IsoDateTimeConverter();
        /// <summary>
        /// Passed to DeserializeObject in HandleCommandMessage so ENQ payloads become the matching
        /// ControlMessage subclass.
        /// </summary>
        private static ControlMessageJSONConverter _controlJSONConverter = new ControlMessageJSONConverter();

        // currently connected receivers
        internal static BindingList<ReceiverModel> _receivers = new BindingList<ReceiverModel>();

        // Timing constants
        internal static int PING_INTERVAL = 5;
        /// <summary>
        /// ClientHandler compares this with the seconds since lastInput and closes the client once
        /// that span is larger.
        /// </summary>
        internal static int PING_TIMEOUT = 1500;

        /// <summary>
        /// Loopback port for the TcpListener, also passed to the launched app as the argument "port
        /// &lt;n&gt;".
        /// </summary>
        private static short _port = 2048;
        public static short Port
        {
            get { return _port; }
            // Changing the port while running stops the server, restarts the listener and
            // relaunches the app on the new port; otherwise the value applies at the next start.
            // Stop waits up to a second for the worker, so this setter can block that long.
            set {
                if (isRunning && _port != value)
                {
                    Stop();
                    _port = value;
                    InternalStart();
                }
                else
                {
                    _port = value;
                }
            }
        }

        public static string Address
        {
            get
            {
                // Reads the endpoint of the current listener, so it needs a prior start; before
                // that the listener field is null.
                return listener.Server.LocalEndPoint.ToString();
            }
        }

        /// <summary>
        /// The same BindingList instance for the life of the process; UpdateStatus and Stop clear
        /// and refill it rather than replacing it.
        /// </summary>
        public static BindingList<ReceiverModel> Receivers
        {
            get
            {
                return _receivers;
            }
        }

        // Events
        public static event EventHandler StatusChanged;
        /// <summary>
        /// ReceiversChanged is posted to the UI context after the receivers list is replaced or
        /// cleared; Disconnected is raised on lost connections and on disconnect-type error codes.
        /// </summary>
        public static event EventHandler ReceiversChanged;
        public static event EventHandler Disconnected;

        /// <summary>
        /// Carries the command decoded by DoCommand to CommandReceived handlers.
        /// </summary>
        public class CommandArgs : EventArgs
        {
            private PresenterCardCommands _command;

            public CommandArgs(PresenterCardCommands newCommand)
            {
                _command = newCommand;
            }

            public PresenterCardCommands Command
            {
                get { return _command; }
            }
        }

        public static event EventHandler<CommandArgs> CommandReceived;

        /// <summary>
        /// DoCommand produces FORWARD, BACKWARD, START_STOP and SHOW_HIDE from the four COMMAND_
        /// message types.
        /// </summary>
        public enum PresenterCardCommands
        {
            FORWARD,
            BACKWARD,
            START_STOP,
            SHOW_HIDE,
            PROGRAM_1,
            PROGRAM_2,
            PROGRAM_3
        }

        // Always supported
        public static bool IsSupported
        {
            get
            {
                return true;
            }
        }

        // Whether we've tried to start the RemotePoll app and failed
        public static bool HasFailed
        {
            get
            {
                // Set when the listener or app launch fails, when the connect timer fires before
                // any message arrives, or when a StatusChanged handler throws in
                // Client_Disconnected; cleared by each InternalStart.
                return hasFailed;
            }
        }

        // Whether we currently are running an instance of the local RemotePoll app
        public static bool IsRunning
        {
            get
            {
                return isRunning;
            }
        }

        public static bool IsConnected
        {
            get
            {
                // True from the moment Listen accepts a client until ClientHandler returns or Stop
                // clears the field.
                return client != null;
            }
        }

        public static bool IsJoined
        {
            get
            {
                return IsConnected && isJoined;
            }
        }

        /// <summary>
        /// True for 2000 ms after the last JoinSession call, and also when no join has been
        /// attempted since the last start because lastJoin is then null. Example: a join 1500 ms
        /// ago gives true, one 2500 ms ago gives false.
        /// </summary>
        public static bool IsJoining
        {
            get
            {
                if (lastJoin != null)
                {
                    return (DateTime.Now - lastJoin.Item2).TotalMilliseconds < 2000;
                }
                return true;
            }
        }

        public static bool ServerNotConnected
        {
            get
            {
                // True only when not joined and the last join attempt is more than two seconds
                // old.
                return !(IsJoined || IsJoining);
            }
        }
        
        // ThreadSynchronizationContext of the UI so we can update without invoking
        private static SynchronizationContext uiContext = null;
        /// <summary>
        /// Every notification from the worker is posted through this context; while it is null
        /// those posts are skipped, so status, receiver, disconnect and command events are not
        /// raised.
        /// </summary>
        public static void SetUIContext(SynchronizationContext newContext)
        {
            uiContext = newContext;
        }
        
        #endregion // Setup and setting values

        #region Control functions

        // Main polling thread
        private static TcpListener listener;
        private static TcpClient client;
        private static BackgroundWorker worker = new BackgroundWorker();
        /// <summary>
        /// A single delegate instance is kept so Stop can unsubscribe exactly the handler
        /// InternalStart attached.
        /// </summary>
        private static DoWorkEventHandler workHandler = new DoWorkEventHandler(Listen);

        // Path to RemotePoll.exe
        private static string remotePollExecutable = null;

        // Control
        private static bool isRunning = false;
        /// <summary>
        /// isRunning drives the Listen loop and the Port setter; isJoined is only reported through
        /// IsJoined while a client is connected.
        /// </summary>
        private static bool hasFailed = false;
        private static bool isJoined = false;
        /// <summary>
        /// Set by Listen as it exits; Stop clears it and then polls it to learn when the worker
        /// loop has ended.
        /// </summary>
        private static bool isShutdown = false;

        // TCPWrapper Control Variables
        internal const byte STX = 0x02;
        /// <summary>
        /// STX and ETX delimit a frame; the type byte is NUL for data, ENQ for a JSON control
        /// message that expects an ACK, or ACK for an acknowledgement whose packetId echoes the
        /// acknowledged frame.
        /// </summary>
        internal const byte ETX = 0x03;
        internal const byte NUL = 0x00;
        internal const byte ENQ = 0x05;
        internal const byte ACK = 0x06;

        // Message timing variables
        internal const long KEEPALIVE_DELAY = 2000; // How many milliseconds to wait before sending a KEEP_ALIVE
        /// <summary>
        /// lastOutput drives the keep-alive; lastInput is refreshed for every byte received and
        /// drives the input timeout.
        /// </summary>
        private static DateTime lastOutput = DateTime.Now;
        private static DateTime lastInput = DateTime.Now;
        /// <summary>
        /// Sent ENQ frames keyed by packetId until HandleMessage sees the matching ACK; cleared at
        /// the start of each client session.
        /// </summary>
        private static SortedList<int, TCPWrapperMessage> awaitingResponse = new SortedList<int, TCPWrapperMessage>();

        // Message buffers
        private static Queue<TCPWrapperMessage> messages = new Queue<TCPWrapperMessage>();
        /// <summary>
        /// messages holds NUL frames, which ClientHandler drains and discards; output is filled
        /// from any thread by SendMessage and emptied by the worker under the same lock.
        /// </summary>
        private static Queue<ControlMessage> output = new Queue<ControlMessage>();

        // For reconstructing split messages
        private static Queue<byte[]> buffer = new Queue<byte[]>();
        /// <summary>
        /// Total length of the partial-frame chunks saved in buffer, used to size the full frame
        /// once its ETX arrives.
        /// </summary>
        private static int bufferSize = 0;

        // For wrapping messages and ack'ing
        private static int packetId = 0;

        // Connection timer for makign sure the client is installed and responds quickly
        private static System.Timers.Timer connectTimer = new System.Timers.Timer(5000);

        // Friend function for other RemotePoll classes to send messages
        private static Tuple<string, DateTime> lastJoin = null;
        /// <summary>
        /// Only queues the message; the worker sends it on a later ClientHandler pass, so anything
        /// queued with no client connected stays queued until one connects.
        /// </summary>
        internal static void SendMessage(ControlMessage message)
        {
            lock (output) output.Enqueue(message);
        }


        /// <summary>
        /// The listener is bound and the worker started before the app is launched, so the app can
        /// connect as soon as it runs. A listener failure sets hasFailed and rethrows; a launch
        /// failure only sets hasFailed, posts a status update and logs, leaving the listener
        /// running.
        /// </summary>
        private static void InternalStart()
        {
            hasFailed = false;
            lastJoin = null;
            // Start the server
            if (!isRunning)
            {
                isRunning = true;

                try
                {
                    listener = new TcpListener(IPAddress.Loopback, Port);
                    // A new worker on each start; Listen compares its sender with this field, so a
                    // worker from an earlier start leaves its loop.
                    worker = new BackgroundWorker();

                    listener.Start();
                    worker.DoWork += workHandler;
                    worker.RunWorkerAsync();

                    try
                    {
                        // Start up our app
                        Process.Start(remotePollExecutable, "port " + _port);
                        // Gives the app five seconds to send its first message; UpdateStatus or
                        // DoCommand stop the timer, otherwise its handler marks the launch as
                        // failed.
                        connectTimer.Start();
                        connectTimer.Elapsed += ConnectTimer_Elapsed;
                    }
                    catch (Exception e)
                    {
                        hasFailed = true;
                        uiContext?.Post(UpdateStatus, null);
                        logger.Error(e, "Failed to launch RemotePoll application");
                    }
                }
                catch (Exception e)
                {
                    hasFailed = true;
                    throw e;
                }
            }
        }

        /// <summary>
        /// The executable is expected under AppDirectory in a RemotePoll subfolder named
        /// RemotePoll.exe.
        /// </summary>
        public static void Start(string AppDirectory)
        {
            remotePollExecutable = AppDirectory + "\\RemotePoll\\RemotePoll.exe";
            InternalStart();

            if (uiContext != null)
            {
                uiContext.Post(UpdateStatus, null);
            }
        }

        /// <summary>
        /// Stops itself so it fires once per start, then posts a status update and marks the launch
        /// as failed.
        /// </summary>
        private static void ConnectTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            connectTimer.Stop();
            uiContext?.Post(UpdateStatus, null);
            hasFailed = true;
        }

        /// <summary>
        /// Clears the running flag and closes the client so ClientHandler's loop ends, resets
        /// connection state, waits for Listen to report its exit, then detaches and disposes the
        /// worker and stops the listener. While Listen is blocked in AcceptTcpClient it cannot
        /// report exit until the listener stops, so with no client connected the wait usually runs
        /// its full second.
        /// </summary>
        public static void Stop()
        {
            DateTime now = DateTime.Now;
            if (isRunning)
            {
                // Cleared before the wait so a true left from an earlier shutdown does not end it
                // early.
                isShutdown = false;
                isRunning = false;
                if (client != null)
                {
                    client.Close();
                }
            }

            client = null;
            _receivers.Clear();
            isJoined = false;

            // Give the worker up to a second to shut down before the listener is stopped
            DateTime timeout = DateTime.Now.AddSeconds(1);
            // Polls every 10 ms for at most one second.
            while (!isShutdown && timeout > DateTime.Now)
            {
                Thread.Sleep(10);
            }

            worker.DoWork -= workHandler;
            worker.Dispose();
            if (listener != null)
            {
                listener.Stop();
            }
            logger.Info("RemotePoll shutdown took " + (DateTime.Now - now).TotalMilliseconds + "ms");

            if (ReceiversChanged != null)
            {
                uiContext?.Post(TriggerReceiversChanged, null);
            }
        }

        /// <summary>
        /// Returns to the caller at the first await, and JOIN_SESSION is queued 500 ms later.
        /// Repeats of the same session within 1000 ms are dropped, while a different id is always
        /// sent: joining "A" at 0 ms, "A" at 400 ms and "B" at 600 ms sends "A" and "B".
        /// </summary>
        public static async void JoinSession(string url, string sessionId)
        {
            // Don't try and join the same session more than once in under a second
            if (lastJoin == null || lastJoin.Item1 != sessionId || (DateTime.Now - lastJoin.Item2).TotalMilliseconds > 1000)
            {
                logger.Info("Sending JoinSession for '" + sessionId + "'");
                // Recorded before the delay, so IsJoining turns true and duplicate calls are
                // filtered even before the message is queued; InternalStart resets this to null.
                lastJoin = new Tuple<string, DateTime>(sessionId, DateTime.Now);

                // Start the queue loading...
                await Task.Delay(500);

                SendMessage(new ControlMessage.JoinSession(sessionId, url));
            }
        }

        #endregion // Control functions

        #region Worker thread functions

        /// <summary>
        /// Runs on the worker: accepts one client, stays in ClientHandler until it drops, posts a
        /// status update and, if still running, a disconnect notice, then loops to accept the next
        /// connection.
        /// </summary>
        private static void Listen(Object sender, DoWorkEventArgs args)
        {

            // A worker left over from a restart on another port ends once a new one has taken its place
            while (isRunning && sender == worker)
            {
                try
                {
                    // Blocks until a client connects; the exception thrown when the listener is
                    // stopped is swallowed and the loop condition is rechecked.
                    client = listener.AcceptTcpClient();
                }
                catch (Exception)
                {
                    // ignore
                }

                if (client != null)
                {
                    ClientHandler();

                    // Cleared before posting so IsConnected already reads false when the status
                    // update runs.
                    client = null;
                    uiContext?.Post(UpdateStatus, null);
                    

                    if (isRunning) // if we stopped it wasn't a disconnect
                    {
                        uiContext?.Post(ShowDisconnect, null);
                    }
                }

                Thread.Sleep(100);
            }

            // Signals Stop that the loop has ended.
            isShutdown = true;
        }

        /// <summary>
        /// One pass every 20 ms: read and dispatch input, send queued output, send a keep-alive
        /// after 2000 ms without output, and close the client when an ENQ waits over 2000 ms for
        /// its ACK or input has been silent too long. Closing the client ends the loop once
        /// Connected reads false.
        /// </summary>
        private static void ClientHandler()
        {
            // Setup client loop
            lastInput = DateTime.Now;
            lastOutput = DateTime.Now;
            // Acknowledgements from an earlier session cannot match this one, so pending entries
            // are dropped.
            awaitingResponse.Clear();
            NetworkStream stream = client.GetStream();
            
            while (client != null && client.Connected)
            {
                // Recieve new messages
                try 
                {
                    readStream(stream);
    
                    // NUL frames are dequeued and dropped; only ENQ and ACK frames have effects.
                    while (messages.Count > 0)
                    {
                        messages.Dequeue();
                    }
                } catch (Exception)
                {
                }
                
                // Write out new messages
                try
                {
                    while (output.Count > 0)
                    {
                        TCPWrapperMessage toSend;
                        // Dequeues and wraps under the output lock, so a SendMessage from another
                        // thread cannot interleave with the dequeue.
                        lock (output) toSend = TCPWrapperMessage.CreateControlMessage(output.Dequeue());

                        // Don't expect any response to a ACK message
                        if (toSend.messageType != ACK)
                        {
                            // Every frame built from the queue is an ENQ, so each is tracked here
                            // until its ACK removes it.
                            awaitingResponse.Add(toSend.packetId, toSend);
                        }

                        writeStream(stream, toSend);
                        lastOutput = DateTime.Now;
                    }
                    
                    // Keep connection alive
                    if ((DateTime.Now - lastOutput).TotalMilliseconds > KEEPALIVE_DELAY)
                    {
                        // Keep-alives are written directly and never added to awaitingResponse, so
                        // an unanswered keep-alive does not close the connection.
                        writeStream(stream, TCPWrapperMessage.CreateControlMessage(ControlMessage.Create(ControlMessage.KEEP_ALIVE)));
                        lastOutput = DateTime.Now;
                    }
                }
                catch (Exception)
                {
                    client?.Close();
                }

                // Check loop
                if (awaitingResponse.Count > 0)
                {
                    // Check if we got our ACKs, if some are missing after the wait time the connection (or client)
                    //  may have been lost.
                    List<TCPWrapperMessage> timedOut = new List<TCPWrapperMessage>();
                    foreach (TCPWrapperMessage message in awaitingResponse.Values)
                    {
                        // sentTime is set when the wrapper is created, just before it is written,
                        // so this measures the wait for its ACK.
                        if ((DateTime.Now - message.sentTime).TotalMilliseconds > KEEPALIVE_DELAY)
                        {
                            timedOut.Add(message);
                        }
                    }

                    if (timedOut.Count > 0)
                    {
                        client.Close();
                    }
                }

                // check when we last got anything
                if (!client.Connected || (DateTime.Now - lastInput).TotalSeconds > PING_TIMEOUT)
                {
                    // Also closes a client that already reports disconnected, so the loop
                    // condition ends the session.
                    client.Close();
                }
                
                // Let other things run every so often...
                try
                {
                    Thread.Sleep(20);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Raises StatusChanged directly on the calling thread; an exception from a handler marks
        /// the server as failed.
        /// </summary>
        private static void Client_Disconnected(object sender, EventArgs e)
        {
            try
            {
                StatusChanged?.Invoke(sender, e);
            }
            catch (Exception)
            {
                hasFailed = true;
            }
        }

        #endregion // Worker thread functions

        #region Low level functions (based on the TCP Protocol document)


        // See Protocol document
        private static void writeStream(NetworkStream stream, TCPWrapperMessage message)
        {
            // Writes a whole frame in one call; an exception propagates, and ClientHandler's catch
            // blocks either close the client or ignore it when it came from input handling.
            byte[] outgoing = message.GetBytes();
            stream.Write(outgoing, 0, outgoing.Length);
        }

        /// <summary>
        /// Scans one read for STX and ETX, passing each complete frame to Load and HandleMessage
        /// and keeping an unterminated tail in buffer for the next call; an STX discards any saved
        /// partial frame. Example: a 10-byte read with STX at 0 and no ETX saves all 10 bytes; a
        /// next read with ETX at index 4 builds a 10 + 4 - 0 + 1 = 15-byte frame from the saved
        /// bytes and data[0..4].
        /// </summary>
        internal static void ProcessInputBytes(int bytesRead, byte[] data)
        {
            // Look for starting and ending sequences
            int i = 0, startingIndex = 0;
            int terminatingIndex = -1;
            for (; i < bytesRead; i++)
            {
                // We got something from the other side, update out keepalive timer
                lastInput = DateTime.Now;

                // check against available bytes 
                switch (data[i])
                {
                    // STX also resets bufferSize so the saved length matches the now empty buffer.
                    case 0x02:  // STX
                        buffer.Clear();
                        if (bufferSize > 0) bufferSize = 0;
                        startingIndex = i;
                        break;
                    case 0x03:  // ETX
                        terminatingIndex = i;
                        break;
                }

                if (terminatingIndex > -1)
                {
                    // Saved bytes plus the inclusive span from startingIndex to the ETX.
                    byte[] full = new byte[bufferSize + terminatingIndex - startingIndex + 1];
                    int j = 0;
                    while (buffer.Count > 0)
                    {
                        byte[] prependMessage = buffer.Dequeue();
                        Array.Copy(prependMessage, 0, full, j, prependMessage.Length);
                        j += prependMessage.Length;
                    }

                    // Copy from data
                    Array.Copy(data, startingIndex, full, j, terminatingIndex - startingIndex + 1);

                    // Convert and add to message list
                    TCPWrapperMessage message = TCPWrapperMessage.Load(full);
                    if (message != null)
                    {
                        HandleMessage(message);
                    }

                    // reset terminating (loop for multiple buffers in data)
                    terminatingIndex = -1;
                    bufferSize = 0;
                }
            }

            // Check anything that came in with our last buffer
            if (startingIndex >= terminatingIndex)
            {
                // Saves the bytes from the last STX, or from index 0 when the read had none, to
                // the end of the read; the next STX clears them and the next ETX prepends them.
                byte[] saving = new byte[bytesRead - startingIndex];
                Array.Copy(data, startingIndex, saving, 0, bytesRead - startingIndex);
                buffer.Enqueue(saving);
                bufferSize += saving.Length;
            }
        }

        /// <summary>
        /// Reads only while data is available, up to 8192 bytes per call, so the worker loop never
        /// blocks waiting for input.
        /// </summary>
        internal static void readStream(NetworkStream stream)
        {
            Byte[] data = new Byte[8192];
            int bytesRead = 0;

            while (stream.DataAvailable && (bytesRead = stream.Read(data, 0, data.Length)) != 0)
            {
                ProcessInputBytes(bytesRead, data);
            }
        }

        /// <summary>
        /// An ACK for an unknown packetId is ignored, and frames of any other type byte are
        /// dropped.
        /// </summary>
        internal static void HandleMessage(TCPWrapperMessage message)
        {
            if (message.messageType == NUL)
            {
                messages.Enqueue(message);
            }
            else if (message.messageType == ACK)
            {
                // Remove referenced message
                if (awaitingResponse.ContainsKey(message.packetId))
                {
                    // Records the reply and removes the entry, which is what keeps ClientHandler
                    // from closing the connection for this packet.
                    awaitingResponse[message.packetId].response = message.message;
                    awaitingResponse[message.packetId].wasAcknowledged = true;
                    awaitingResponse.Remove(message.packetId);
                }
            }
            else if (message.messageType == ENQ)
            {
                HandleCommandMessage(message);
            }
        }

        #endregion // Low level functions


        #region High-level functions

        /// <summary>
        /// CONNECTION_REQUEST is acknowledged and answered with CONNECTION_ACCEPTED written
        /// directly, bypassing the output queue and so not tracked for an ACK. Types not listed are
        /// neither acknowledged nor handled.
        /// </summary>
        internal static void HandleCommandMessage(TCPWrapperMessage message)
        {
            ControlMessage command = JsonConvert.DeserializeObject<ControlMessage>(message.message, _controlJSONConverter);
            switch (command.messageType)
            {
                // Handshake:
                //  Send ACK of message and return INIT if not already understood!
                case ControlMessage.CONNECTION_REQUEST:
                    writeStream(client.GetStream(), TCPWrapperMessage.CreateAckMessage(message.packetId));
                    writeStream(client.GetStream(), TCPWrapperMessage.CreateControlMessage(ControlMessage.Create(ControlMessage.CONNECTION_ACCEPTED)));
                    var connectionRequest = (ControlMessage.ConnectionRequest)command;
                    uiContext?.Post(UpdateStatus, null);
                    break;

                case ControlMessage.CONTROL_STATUS:
                    var controlStatus = (ControlMessage.ControlStatus)command;
                    // The status is handed to the UI thread before the ACK is written, so
                    // UpdateStatus may run after the reply has gone out.
                    uiContext?.Post(UpdateStatus, controlStatus);
                    writeStream(client.GetStream(), TCPWrapperMessage.CreateAckMessage(message.packetId));
                    break;

                // Respond to ping (and status) without invoking anything
                case ControlMessage.KEEP_ALIVE:
                case ControlMessage.STATUS:
                    writeStream(client.GetStream(), TCPWrapperMessage.CreateAckMessage(message.packetId));
                    break;

                // Commands are forwarded to the UI thread through DoCommand and then acknowledged.
                case ControlMessage.START_STOP:
                case ControlMessage.SHOW_HIDE:
                case ControlMessage.FORWARD:
                case ControlMessage.BACK:
                    uiContext?.Post(DoCommand, command);
                    writeStream(client.GetStream(), TCPWrapperMessage.CreateAckMessage(message.packetId));
                    break;
            }
        }

        private static void ShowDisconnect(Object nothing)
        {
            Disconnected?.Invoke(null, null);

            if (ReceiversChanged != null)
            {
                uiContext?.Post(TriggerReceiversChanged, null);
            }
        }

        /// <summary>
        /// Runs on the UI thread and stops the connect timer on any message. A null argument raises
        /// only StatusChanged; a ControlStatus updates the joined flag, receivers and error
        /// handling without raising StatusChanged.
        /// </summary>
        private static void UpdateStatus(Object data)
        {
            connectTimer.Stop();
            if (data == null)
            {
                StatusChanged?.Invoke(null, null);
            }
            else
            {
                ControlMessage.ControlStatus message = (ControlMessage.ControlStatus)data;

                // Example: sessionId "" or null counts as not joined, while any non-empty id
                // counts as joined.
                isJoined = !String.IsNullOrEmpty(message.sessionId);

                // Refilled in place, so the BindingList raises its own list-change events besides
                // ReceiversChanged.
                _receivers.Clear();
                if (message.receivers != null)
                {
                    foreach (ReceiverModel receiver in message.receivers)
                    {
                        receiver.watcher = true;
                        _receivers.Add(receiver);
                    }
                }

                if (ReceiversChanged != null)
                {
                    uiContext?.Post(TriggerReceiversChanged, null);
                }
                
                // How it should be handled in the UI
                switch (message.errorCode)
                {
                    // DISCONNECTED, JOIN_REJECTED and JOIN_TIMEOUT all raise Disconnected;
                    // RECONNECTING only logs.
                    case ControlMessage.ControlErrorCodes.DISCONNECTED:
                        logger.Info("Status message contained ErrorCode of 'DISCONNECTED'");
                        Disconnected?.Invoke(null, null);
                        break;
                    case ControlMessage.ControlErrorCodes.JOIN_REJECTED:
                    case ControlMessage.ControlErrorCodes.JOIN_TIMEOUT:
                        logger.Info("Status message contained ErrorCode of '" + message.errorCode + "'");
                        Disconnected?.Invoke(null, null);
                        break;
                    case ControlMessage.ControlErrorCodes.RECONNECTING:
                        logger.Info("Status message contained ErrorCode of 'RECONNECTING'");
                        break;
                }
            }
        }

        /// <summary>
        /// Posted rather than called directly so handlers run after the current UI work finishes.
        /// </summary>
        private static void TriggerReceiversChanged(Object data)
        {
            ReceiversChanged?.Invoke(null, null);
        }

        /// <summary>
        /// Runs on the UI thread, stops the connect timer, and raises CommandReceived only for the
        /// four COMMAND_ message types; anything else is ignored.
        /// </summary>
        private static void DoCommand(Object commandMsg)
        {
            connectTimer.Stop();

            if (commandMsg != null)
            {
                CommandArgs commandData = null;
                ControlMessage control = (ControlMessage)commandMsg;
                switch (control.messageType)
                {
                    case ControlMessage.FORWARD:
                        commandData = new CommandArgs(PresenterCardCommands.FORWARD);
                        break;
                    case ControlMessage.BACK:
                        commandData = new CommandArgs(PresenterCardCommands.BACKWARD);
                        break;
                    case ControlMessage.SHOW_HIDE:
                        commandData = new CommandArgs(PresenterCardCommands.SHOW_HIDE);
                        break;
                    case ControlMessage.START_STOP:
                        commandData = new CommandArgs(PresenterCardCommands.START_STOP);
                        break;
                }

                if (commandData != null)
                {
                    CommandReceived?.Invoke(null, commandData);
                }
            }

        }
        #endregion


        #region Misc functions

        // Just return a new packetId
        public static int GetPacketId()
        {
            // Counts 1, 2, … up to 30001 and then wraps to 1: at 30000 it returns 30001, and the
            // next call returns 1. Every value fits in the four hex digits of the frame header.
            if (packetId > 30000)
            {
                packetId = 1;
            }
            else
            {
                packetId++;
            }

            return packetId;
        }

        #endregion
    }

    /// <summary>
    /// One frame on the wire; it also tracks, for sent requests, the acknowledgement and any reply
    /// text.
    /// </summary>
    class TCPWrapperMessage
    {
        public byte messageType;
        public int packetId;
        public string message;

        // used by requests
        public bool wasAcknowledged = false;
        /// <summary>
        /// Filled from the ACK's payload by HandleMessage along with wasAcknowledged.
        /// </summary>
        public string response;

        // track when the message was sent
        [JsonIgnore]
        internal DateTime sentTime = DateTime.Now;
        
        // General format is:
        //  -------------------------------------------------------------
        //  |  0  |      1      |   2-5    |   6 .. n-2   |  n-1  |
        //  -------------------------------------------------------------
        //  | STX | messageType | packetId |   message    |  ETX  |
        //  -------------------------------------------------------------

        // where packetId = 4 hex characters and message = json data
        public static TCPWrapperMessage Load(byte[] data)
        {
            // Expects a frame from STX to ETX; the message is everything between the header and
            // the final byte. Frames shorter than 7 bytes or with a non-hex id return null.
            // Example: STX, 0x05, "002a", "{}", ETX gives an ENQ with packetId 42 and message
            // "{}".
            TCPWrapperMessage toReturn = new TCPWrapperMessage();

            try
            {
                toReturn.messageType = data[1];
                toReturn.packetId = int.Parse(Encoding.UTF8.GetString(data, 2, 4), NumberStyles.HexNumber);
                toReturn.message = Encoding.UTF8.GetString(data, 6, data.Length - 7);
            }
            catch (Exception)
            {
                toReturn = null;
            }

            return toReturn;
        }

        /// <summary>
        /// Serializes with the default settings, and each call consumes a new packetId.
        /// </summary>
        public static TCPWrapperMessage CreateControlMessage(ControlMessage internalMessage)
        {
            TCPWrapperMessage toReturn = new TCPWrapperMessage();

            toReturn.messageType = RemotePollServer.ENQ;
            toReturn.message = JsonConvert.SerializeObject(internalMessage);
            toReturn.packetId = RemotePollServer.GetPacketId();

            return toReturn;
        }

        /// <summary>
        /// Has no message body, so GetBytes produces a 7-byte frame.
        /// </summary>
        public static TCPWrapperMessage CreateAckMessage(int PacketId)
        {
            TCPWrapperMessage toReturn = new TCPWrapperMessage();

            toReturn.messageType = RemotePollServer.ACK;
            toReturn.packetId = PacketId;

            return toReturn;
        }

        // Manual function since direct bit conversion doesn't work (want to make sure it's a string of the hex numbers)
        public byte[] GetBytes()
        {
            // Frame length is the UTF-8 body length plus 7 bytes of framing, or exactly 7 when
            // there is no message.
            byte[] data;

            if (message != null)
            {
                var utf8body = Encoding.UTF8.GetBytes(message);
                data = new byte[utf8body.Length + 7];
                Array.Copy(utf8body, 0, data, 6, utf8body.Length);
            }
            else
            {
                data = new byte[7];
            }

            data[0] = 0x02;     // STX
            data[1] = messageType;
            // Writes the id as four lowercase hex characters: packetId 42 becomes "002a", so an
            // ACK for 42 is 02 06 '0' '0' '2' 'a' 03. Only four characters are copied, so ids must
            // stay at or below 0xFFFF, which GetPacketId keeps to.
            Array.Copy(Encoding.UTF8.GetBytes(packetId.ToString("x4")), 0, data, 2, 4);
            data[data.Length - 1] = 0x03;   // etx


            return data;
        }
    }
}
