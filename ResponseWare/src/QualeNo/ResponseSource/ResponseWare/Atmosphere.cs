/*
 * Wraps a websocket transport so callers can connect, send and receive text frames written as a
 * length, a '|' and the payload. Connect picks a transport by OS version and opens it. It then
 * blocks until SetConnectionResult reports whether the server accepted the connection, or until 15
 * seconds pass. Incoming chunks reach ProcessMessage through the handlers attached in the
 * transport setter, and it rebuilds frames that span chunk boundaries. The first complete frame
 * after Connect is kept, and each later one raises ReceivedMessage. A transport disruption tears
 * the transport down and raises LostConnection.
 */
using ResponseWare;
using NLog;
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Threading;

namespace QualeNo.ResponseSource.ResponseWare
{
    class Atmosphere
    {
        private static Logger logger = LogManager.GetCurrentClassLogger();

        #region Enums

        public enum SupportedTransports
        {
            NONE = 0,
            WEBSOCKETS = 1,
            WEBSOCKET4NET = 2
        }

        #endregion

        #region Private and protected

        /// <summary>
        /// Starts at construction time, so LastMessageTimeStamp has a real value before any data
        /// arrives. ProcessMessage refreshes it after every chunk, even one that fails to parse.
        /// </summary>
        private DateTime _lastMessageTime = DateTime.Now;
        /// <summary>
        /// Collects the payload of the frame being read across chunks and is emptied after each
        /// complete frame; 2000 is only its starting capacity.
        /// </summary>
        readonly StringBuilder _MsgBuilder = new StringBuilder(2000);
        private List<SupportedTransports> _transportsToTry = new List<SupportedTransports>();

        #endregion

        #region Public

        public const string TRACKING_ID = "X-Atmosphere-tracking-id";
        public const string FRAMEWORK = "X-Atmosphere-Framework";
        public const string TRANSPORT = "X-Atmosphere-Transport";
        public const string TRACK_MESSAGE_SIZE = "X-Atmosphere-TrackMessageSize";
        public const string PROTOCOL = "X-Atmo-Protocol";

        #endregion

        #region Events

        internal delegate void ConnectionDisruptionEventHandler();
        internal delegate void ParsingErrorEventHandler(string message, string data);
        internal delegate void ReceivedMessageEventHandler(string data);

        public delegate void LostConnectionEventHandler();
        public event ReceivedMessageEventHandler ReceivedMessage;
        public event ParsingErrorEventHandler ParsingError;
        public event LostConnectionEventHandler LostConnection;

        #endregion

        #region Private variables

        private ITransport _transportField;
        /// <summary>
        /// Every assignment in the class goes through this setter. It detaches the old transport's
        /// events before attaching the new one's, so a replaced or nulled transport can no longer
        /// call into this instance.
        /// </summary>
        private ITransport _transport
        {
            get
            {
                return _transportField;
            }
            set
            {
                if (_transportField != null)
                {
                    _transportField.ConnectionDisruption -= TransportConnectionDisruption;
                    _transportField.ReceivedMessage -= TransportReceivedData;
                }
                _transportField = value;
                if (_transportField != null)
                {
                    _transportField.ConnectionDisruption += TransportConnectionDisruption;
                    _transportField.ReceivedMessage += TransportReceivedData;
                }
            }
        }
        /// <summary>
        /// True from reading a length header until that many payload characters have arrived;
        /// together with _MsgTotalChars and _MsgBuilder it carries a split frame into the next
        /// chunk.
        /// </summary>
        private bool _ReadingMessage;
        private int _MsgTotalChars;
        private bool _isConnected;
        private bool _connectionAccepted;
        private bool _connectionRejected;
        private ITransport _websocketTransport;
        /// <summary>
        /// Holds the first complete frame after Connect, which is stored here instead of being
        /// raised through ReceivedMessage.
        /// </summary>
        private string firstMessage;
        #endregion

        #region Public function
        public bool Connect(Uri url, List<Cookie> cookies)
        {
            // Both flags are reset so the wait below ends only on a SetConnectionResult call or a
            // disruption during this attempt.
            _connectionAccepted = false;
            _connectionRejected = false;
            if (_transport != null && _transport.IsConnected)
            {
                _transport.CloseConnection();
            }
            try
            {
                // Version 6.1 fails both comparisons and gets Websocket4NetTransport; 6.2 or 10.0
                // passes and gets WebsocketTransport.
                if (Environment.OSVersion.Platform == PlatformID.Win32NT && (Environment.OSVersion.Version.Major > 6 || Environment.OSVersion.Version.Minor > 1)) // after Win 7
                {
                    _transport = new WebsocketTransport();
                } else
                {
                    _transport = new Websocket4NetTransport();
                }
                logger.Trace("Atmosphere using " + _transport.Name);

                // Cleared before opening: the handshake may arrive before OpenConnection returns
                firstMessage = null;
                _isConnected = _transport.OpenConnection(url, cookies);
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Exception trying to open a websocket connection.");
            }

            if (IsConnected)
            {
                logger.Trace("Atmosphere connection established");
                DateTime time = DateTime.Now;
                // Polls every 10 ms for up to 15 seconds, blocking the calling thread, until
                // another thread calls SetConnectionResult or a disruption sets
                // _connectionRejected.
                while (!_connectionAccepted && !_connectionRejected && (DateTime.Now - time).TotalSeconds < 15)
                {
                    Thread.Sleep(10);
                }
                // A timeout counts as a rejection: the transport is closed and Connect returns
                // false.
                if (!_connectionAccepted)
                {
                    _connectionRejected = true;
                    _isConnected = false;
                    if (_transport != null)
                    {
                        _transport.CloseConnection();
                    }
                }
            }
            else
            {
                logger.Trace("Atmosphere connection failed");
            }
            return _isConnected;
        }

        /// <summary>
        /// Only closes the transport; _isConnected changes only if the transport then raises
        /// ConnectionDisruption.
        /// </summary>
        public void Disconnect()
        {
            logger.Trace("Disconnect");
            if (_transport != null)
            {
                _transport.CloseConnection();
            }
        }

        /// <summary>
        /// Setting the two flags as opposites ends the wait loop in Connect.
        /// </summary>
        public void SetConnectionResult(bool accepted)
        {
            _connectionAccepted = accepted;
            _connectionRejected = !accepted;
        }

        public void AddTransport(SupportedTransports newTransport)
        {
            if (!_transportsToTry.Contains(newTransport))
            {
                _transportsToTry.Add(newTransport);
            }
        }

        public bool IsConnected
        {
            get
            {
                return _isConnected;
            }
        }

        public SupportedTransports TransportUsed
        {
            get
            {
                return SupportedTransports.WEBSOCKETS;
            }
        }

        public DateTime LastMessageTimeStamp
        {
            get
            {
                return _lastMessageTime;
            }
        }

        public bool ConnectionRejected
        {
            get
            {
                return _connectionRejected;
            }
        }

        #endregion

        public void SendMessage(string data)
        {

            // Data is dropped without notice when there is no open transport.
            if (_transport != null && _transport.IsConnected)
            {
                _transport.SendMessage(data);
            }
        }

        /// <summary>
        /// Frames each string with its character count and a '|', the framing ProcessMessage
        /// parses, and sends them all as one message; for example, ab and xyz become 2|ab3|xyz.
        /// </summary>
        public void SendMessages(string[] data)
        {
            StringBuilder builder = new StringBuilder(1000);
            foreach (string msg in data)
            {
                builder.Append(msg.Length + "|" + msg);
            }
            _transport.SendMessage(builder.ToString());
        }


        #region Helper functions

        private void TransportConnectionDisruption()
        {
            // Acts only while connected, so disruption events after the first do nothing. It
            // disposes and clears the transport and sets _connectionRejected, which also ends a
            // pending wait in Connect.
            if (_isConnected)
            {
                _isConnected = false;

                _transport.Dispose();
                _transport = null;
                _connectionAccepted = false;
                _connectionRejected = true;

                if (LostConnection != null)
                {
                    LostConnection();
                }
            }
        }

        private void TransportReceivedData(string data)
        {
            ProcessMessage(data);
            
        }

        /// <summary>
        /// Parses a chunk that may hold several frames or part of one. For example, chunk
        /// 5|hello3|ab yields hello (stored as firstMessage if unset), then reads header 3 and
        /// buffers ab. A following chunk c completes abc, which is raised.
        /// </summary>
        private void ProcessMessage(string message)
        {
            int i = 0;

            try
            {
                while (i < message.Length)
                {
                    if (_ReadingMessage)
                    {
                        //Reading a message, check if full message has been read
                        //i represents the current string, and is only offset per doWork call (saves a substring call of the message string)
                        if (_MsgTotalChars <= (message.Length - i) + _MsgBuilder.Length)
                        {
                            // Takes only the characters the frame still lacks, so anything after
                            // them is parsed as the next header.
                            int contribution = _MsgTotalChars - _MsgBuilder.Length;
                            _MsgBuilder.Append(message.Substring(i, contribution));

                            i += contribution;
                            if (firstMessage == null)
                            {
                                firstMessage = _MsgBuilder.ToString();
                            }
                            else
                            {
                                ReceivedMessage?.Invoke(_MsgBuilder.ToString());
                            }
                            _ReadingMessage = false;
                            _MsgBuilder.Remove(0, _MsgBuilder.Length);
                        }
                        else
                        {
                            _MsgBuilder.Append(message.Substring(i)); //read rest of message
                            i = message.Length;
                        }
                    }
                    else
                    {
                        int time = i;
                        for (; (time < message.Length) && (message[time] != '|'); time++);

                        if (time < message.Length)
                        {
                            // The text before '|' is trimmed and must be a decimal integer, or
                            // Convert throws and parsing of this chunk stops.
                            _MsgTotalChars = Convert.ToInt32(message.Substring(i, time - i).Trim());
                            _ReadingMessage = true;
                            i = time + 1;
                        }
                        else
                        {
                            // With no '|' left, the rest of the chunk is discarded rather than
                            // kept for the next chunk.
                            i = message.Length;
                        }

                    }
                }
            }
            catch (Exception exception)
            {
                // Errors are reported with the exception message and stack trace instead of being
                // rethrown, and the partial-frame state stays as it was.
                if (ParsingError != null)
                {
                    ParsingError(exception.Message, exception.StackTrace);
                }
            }

            _lastMessageTime = DateTime.Now;
        }

        #endregion
    }
}
