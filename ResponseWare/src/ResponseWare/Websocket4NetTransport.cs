/*
 * Carries text messages between the client and the server's Atmosphere presenter endpoint over a
 * WebSocket4Net socket, implementing ITransport. OpenConnection rewrites the URL when the server
 * singleton holds an old base URL, closes any previous socket, and opens a new one with Atmosphere
 * headers and cookies. It then blocks up to two seconds for the handshake. The private socket
 * property moves event handlers on every assignment; text frames go to ReceivedMessage, and closes
 * or network changes raise ConnectionDisruption.
 */
using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Net;
using System.Threading;
using NLog;
using static QualeNo.ResponseSource.ResponseWare.Atmosphere;
using WebSocket4Net;
using SuperSocket.ClientEngine;

namespace ResponseWare
{
    internal class Websocket4NetTransport : ITransport
    {
        private static Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Exposes the protected AddWithoutValidate, which adds a header without
        /// WebHeaderCollection's restricted-header checks.
        /// </summary>
        private class myWebHeaderCollection : WebHeaderCollection
        {
            public void AddOverride(string headername, string headerValue)
            {
                base.AddWithoutValidate(headername, headerValue);
            }
        }
        #region membervariables

        private WebSocket internalSocket;
        private CancellationTokenSource cancelTokenSource = new CancellationTokenSource();
        #endregion

        /// <summary>
        /// ConnectionDisruption is raised when the socket closes or when an open socket is torn
        /// down after a network change; ReceivedMessage gets each text frame as a string.
        /// </summary>
        public event ConnectionDisruptionEventHandler ConnectionDisruption;
        public event ReceivedMessageEventHandler ReceivedMessage;
        public event ParsingErrorEventHandler ParsingError;

        /// <summary>
        /// Sent as X-Atmosphere-tracking-id; no code in this class assigns it again, so each
        /// connection sends 0.
        /// </summary>
        string _trackingId = "0";


        /// <summary>
        /// NetworkChange events are static and keep this instance reachable until Dispose removes
        /// the handlers.
        /// </summary>
        public Websocket4NetTransport()
        {
            NetworkChange.NetworkAddressChanged += new NetworkAddressChangedEventHandler(networkchange_NetworkAddressChanged);
            NetworkChange.NetworkAvailabilityChanged += new NetworkAvailabilityChangedEventHandler(networkchange_NetworkAvailabilityChanged);
        }

        public string Name
        {
            get
            {
                return "Websocket4Net Websockets";
            }
        }

        public void Dispose()
        {
            if (socket != null)
            {
                if (socket.State == WebSocketState.Open)
                {
                    socket.Dispose();
                    socket = null;
                }
            }

            // Removal with new delegate objects works because delegates compare equal by target
            // and method.
            NetworkChange.NetworkAddressChanged -= new NetworkAddressChangedEventHandler(networkchange_NetworkAddressChanged);
            NetworkChange.NetworkAvailabilityChanged -= new NetworkAvailabilityChangedEventHandler(networkchange_NetworkAvailabilityChanged);
        }

        public bool IsConnected
        {
            get
            {
                if (socket == null)
                {
                    return false;
                }
                else
                {
                    return (socket.State == WebSocketState.Open);
                }
            }
        }

        public DateTime LastMessage
        {
            get
            {
                return socket.LastActiveTime;
            }
        }

        /// <summary>
        /// Joins cookies as name=value pairs with "; " between them: cookies a=1 and b=2 give "a=1;
        /// b=2", and an empty list gives null.
        /// </summary>
        private string MakeCookie(List<Cookie> cookies)
        {
            string cookieHeader = null;
            foreach (Cookie cookie in cookies)
            {
                if (! String.IsNullOrEmpty(cookieHeader))
                {
                    cookieHeader += "; ";
                }

                cookieHeader += cookie.Name + "=" + cookie.Value;
            }

            return cookieHeader;
        }

        public bool OpenConnection(Uri url, List<Cookie> cookies)
        {
            // When the server singleton holds an old base URL, only the text after the last slash
            // of the path and query is kept: /legacy/pollingPresenter/abc becomes the old base
            // plus /pollingPresenter/abc.
            if(ResponseWareServer.GetInstance()._oldUrl != null)
            {
                string lastSegment = url.PathAndQuery;
                lastSegment = lastSegment.Substring(lastSegment.LastIndexOf("/") + 1);
                url = new Uri(ResponseWareServer.GetInstance()._oldUrl + MethodUris.OldAtmospherePresenterService + lastSegment);
            }

            // The socket URL takes ws or wss in place of http or https.
            string path = url.ToString();
            path = path.Replace("https://", "wss://");
            path = path.Replace("http://", "ws://");


            // A previous socket that is not already closed or closing is asked to close and polled
            // every 1 ms for up to 5000 ms; assigning null then detaches its handlers through the
            // socket property.
            if (socket != null)
            {
                if (socket.State != WebSocketState.Closed && socket.State != WebSocketState.None && socket.State != WebSocketState.Closing)
                {
                    if (socket.State != WebSocketState.Closed && socket.State != WebSocketState.Closing)
                    {
                        socket.Close();
                    }

                    DateTime start = DateTime.Now;
                    while (socket.State != WebSocketState.Closed && (DateTime.Now - start).TotalMilliseconds < 5000)
                    {
                        Thread.Sleep(1);
                    }
                }
                socket = null;
            }

            // Headers announce the Atmosphere websocket transport and the API version, and carry
            // the cookies as one Cookie header.
            List<KeyValuePair<string, string>> headers = new List<KeyValuePair<string, string>>();
            headers.Add(new KeyValuePair<string, string>("Content-Type", "application/json"));
            headers.Add(new KeyValuePair<string, string>("Accept", "application/json"));
            headers.Add(new KeyValuePair<string, string>("API-Version", ResponseWareServer.API_VERSION));
            headers.Add(new KeyValuePair<string, string>("Connection", "keep-alive"));
            headers.Add(new KeyValuePair<string, string>("X-Atmosphere-Framework", "2.2.1"));
            headers.Add(new KeyValuePair<string, string>("X-Atmosphere-Transport", "websocket"));
            headers.Add(new KeyValuePair<string, string>("X-Atmosphere-tracking-id", _trackingId));
            headers.Add(new KeyValuePair<string, string>("X-Atmosphere-TrackMessageSize", "true"));
            headers.Add(new KeyValuePair<string, string>("X-Atmo-Protocol", "true"));
            headers.Add(new KeyValuePair<string, string>("Cookie", MakeCookie(cookies)));

            socket = new WebSocket(path, String.Empty, null, headers, null, "", WebSocketVersion.Rfc6455, null, System.Security.Authentication.SslProtocols.None, 0);

            //By default WebSocket will send a keep-alive message after no operation within a certain time period but the Response Ware server is not expecting this and will close the connection
            socket.EnableAutoSendPing = false;
            // Open returns before the handshake ends, so the loop below waits on State.
            socket.Open();

            // Polls every 10 ms while Connecting; after 2 seconds the attempt is abandoned and
            // false is returned.
            DateTime waitUntil = DateTime.Now.AddSeconds(2);
            while (socket.State == WebSocketState.Connecting)
            {
                Thread.Sleep(10);
                if (DateTime.Now > waitUntil)
                {
                    cancelTokenSource.Cancel();
                    socket = null;
                    return false;
                }
            }

            // Only the Open state yields true. A closed or closing socket is closed again and any
            // other state is logged; both give false.
            if (socket.State == WebSocketState.Closed || socket.State == WebSocketState.Closing)
            {
                socket.Close();
                logger.Trace("ResponseWareServer received Close message");
                return false;
            }
            else if (socket.State != WebSocketState.Open)
            {
                logger.Trace("ResponseWareServer received " + socket.State + " message");
                return false;
            }
            else
            {
                logger.Trace("ResponseWareServer received Open message");
                return true;
            }
        }

        /// <summary>
        /// Every assignment moves the five event handlers from the old socket to the new one, so
        /// code must assign here and not to internalSocket, or handlers would stay on a dropped
        /// socket or never reach a new one.
        /// </summary>
        private WebSocket socket
        {
            get
            {
                return internalSocket;
            }
            set
            {
                if (internalSocket != null)
                {
                    internalSocket.Closed -= Socket_Closed;
                    internalSocket.DataReceived -= Socket_DataReceived;
                    internalSocket.MessageReceived -= Socket_MessageReceived;
                    internalSocket.Error -= Socket_Error;
                    internalSocket.Opened -= Socket_Opened;
                }

                internalSocket = value;

                if (internalSocket != null)
                {
                    internalSocket.Closed += Socket_Closed;
                    internalSocket.DataReceived += Socket_DataReceived;
                    internalSocket.MessageReceived += Socket_MessageReceived;
                    internalSocket.Error += Socket_Error;
                    internalSocket.Opened += Socket_Opened;
                }

            }
        }

        private void Socket_Opened(object sender, EventArgs e)
        {
            
        }

        /// <summary>
        /// Errors are only logged; callers learn of a lost connection from the Closed event.
        /// </summary>
        private void Socket_Error(object sender, ErrorEventArgs e)
        {
            logger.Error(e.Exception, "Error from Websocket4Net socket");
        }

        /// <summary>
        /// Each text frame is passed on as the raw string, unparsed.
        /// </summary>
        private void Socket_MessageReceived(object sender, MessageReceivedEventArgs e)
        {
            if (ReceivedMessage != null)
            {
                ReceivedMessage(e.Message);
            }
        }

        /// <summary>
        /// Binary frames are logged as errors and dropped.
        /// </summary>
        private void Socket_DataReceived(object sender, DataReceivedEventArgs e)
        {
            logger.Error("Binary data received");
        }

        private void Socket_Closed(object sender, EventArgs e)
        {
            if (ConnectionDisruption != null)
            {
                ConnectionDisruption();
            }
        }

        /// <summary>
        /// When the socket is missing or not Open, the data is dropped without error or queueing.
        /// </summary>
        public void SendMessage(string data)
        {
            if (socket != null && socket.State == WebSocketState.Open)
            {
                socket.Send(data);
            }
        }

        public bool TestConnection()
        {
            return true;
        }

        /// <summary>
        /// Does nothing unless the socket is Open; clearing socket also detaches its handlers.
        /// </summary>
        public void CloseConnection()
        {
            if (socket != null && socket.State == WebSocketState.Open)
            {
                socket.Close();

                socket.EnableAutoSendPing = false;
                socket = null;
            }
        }

        /// <summary>
        /// An address change disposes an open socket, detaches it through the null assignment, and
        /// reports ConnectionDisruption directly.
        /// </summary>
        private void networkchange_NetworkAddressChanged(object sender, EventArgs e)
        {
            if (socket != null && socket.State == WebSocketState.Open)
            {
                socket.Dispose();
                socket = null;

                if (ConnectionDisruption != null)
                {
                    ConnectionDisruption();
                }
            }
        }

        /// <summary>
        /// Availability changes are handled the same way as address changes.
        /// </summary>
        private void networkchange_NetworkAvailabilityChanged(object sender, NetworkAvailabilityEventArgs e)
        {
            if (socket != null && socket.State == WebSocketState.Open)
            {
                socket.Dispose();
                socket = null;

                if (ConnectionDisruption != null)
                {
                    ConnectionDisruption();
                }
            }
        }
    }
}
