/*
 * Keeps a single WebSocket connection to an Atmosphere-style server and raises events for received
 * messages and lost connections. OpenConnection replaces any earlier socket, sets cookies and
 * Atmosphere headers, and waits up to two seconds for the handshake. It then starts a
 * BackgroundWorker whose loop joins frames into whole text messages and raises ReceivedMessage.
 * Sends are serialized by a lock and block until written. Network address or availability changes
 * abort an open socket; then the running worker, or else the change handler, releases it and
 * raises ConnectionDisruption.
 */
using Newtonsoft.Json;
using NLog;
using static QualeNo.ResponseSource.ResponseWare.Atmosphere;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.WebSockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace ResponseWare
{

  internal class WebsocketTransport : ITransport
  {
    /// <summary>
    /// Replaced on each OpenConnection and set to null whenever the connection is torn down, so
    /// every use here checks for null first.
    /// </summary>
    private ClientWebSocket socket;
    private BackgroundWorker _worker;

    public event ConnectionDisruptionEventHandler ConnectionDisruption;

    public event ReceivedMessageEventHandler ReceivedMessage;

    public event ParsingErrorEventHandler ParsingError;

    /// <summary>
    /// The setter moves the DoWork handler from the old worker to the new one. This keeps the loop
    /// from being attached twice and stops an old worker from running it again.
    /// </summary>
    private BackgroundWorker worker
    {
      get
      {
        return this._worker;
      }
      set
      {
        if (this._worker != null)
          this._worker.DoWork -= new DoWorkEventHandler(this.worker_DoWork);
        this._worker = value;
        if (this._worker == null)
          return;
        this._worker.DoWork += new DoWorkEventHandler(this.worker_DoWork);
      }
    }

    /// <summary>
    /// Set on a successful open and after each complete message; exposed as LastMessage.
    /// </summary>
    private DateTime _lastMessage = DateTime.Now;
    /// <summary>
    /// Sent as the X-Atmosphere-tracking-id header. This class only reads it, so each connection
    /// sends the initial value.
    /// </summary>
    private string _trackingId = "0";
    /// <summary>
    /// Cancels a handshake that runs too long. After cancelling it is replaced, because a cancelled
    /// source stays cancelled.
    /// </summary>
    private CancellationTokenSource cancelTokenSource = new CancellationTokenSource();
    private static Logger logger = LogManager.GetCurrentClassLogger();
    /// <summary>
    /// Serializes SendMessage calls, since a ClientWebSocket allows only one send at a time.
    /// </summary>
    private readonly object sendLock = new object();

    private class myWebHeaderCollection : WebHeaderCollection
    {
      public void AddOverride(string headername, string headerValue)
      {
        this.AddWithoutValidate(headername, headerValue);
      }
    }

    /// <summary>
    /// Hooks system-wide static network events, which keep this object reachable until Dispose
    /// unhooks them.
    /// </summary>
    public WebsocketTransport()
    {
      NetworkChange.NetworkAddressChanged += new NetworkAddressChangedEventHandler(this.networkchange_NetworkAddressChanged);
      NetworkChange.NetworkAvailabilityChanged += new NetworkAvailabilityChangedEventHandler(this.networkchange_NetworkAvailabilityChanged);

    }

    public string Name
    {
      get
      {
        return ".NET Websockets";
      }
    }

    /// <summary>
    /// Aborts and releases the socket only when it is open; in every case it removes the network
    /// event handlers.
    /// </summary>
    public void Dispose()
    {
      if (this.socket != null && this.socket.State == WebSocketState.Open)
      {
        this.socket.Abort();
        this.socket.Dispose();
        this.socket = null;
      }
      NetworkChange.NetworkAddressChanged -= new NetworkAddressChangedEventHandler(this.networkchange_NetworkAddressChanged);
      NetworkChange.NetworkAvailabilityChanged -= new NetworkAvailabilityChangedEventHandler(this.networkchange_NetworkAvailabilityChanged);
    }

    public bool IsConnected
    {
      get
      {
        if (this.socket == null)
          return false;
        return this.socket.State == WebSocketState.Open;
      }
    }

    public DateTime LastMessage
    {
      get
      {
        return this._lastMessage;
      }
    }

    private string MakeCookie(List<Cookie> cookies)
    {
      string cookieHeader = null;
      foreach (Cookie cookie in cookies)
      {
        if (!string.IsNullOrEmpty(cookieHeader))
          cookieHeader += "; ";
        cookieHeader = cookieHeader + cookie.Name + "=" + cookie.Value;
      }
      return cookieHeader;
    }

    /// <summary>
    /// Returns true only when the socket reaches Open within about two seconds. It returns false
    /// for a timeout, a close received during the handshake, or any other end state.
    /// </summary>
    public bool OpenConnection(Uri url, List<Cookie> cookies)
    {
      string socketUri = url.ToString().Replace("https://", "wss://").Replace("http://", "ws://");
      // A previous socket that is still live is closed first. The loop polls for Closed for up to
      // 5000 ms and drops the reference either way.
      if (this.socket != null && this.socket.State != WebSocketState.Aborted && (this.socket.State != WebSocketState.Closed && this.socket.State != WebSocketState.None))
      {
        if (this.socket.State != WebSocketState.CloseSent && this.socket.State != WebSocketState.Closed)
          this.socket.CloseAsync(WebSocketCloseStatus.NormalClosure, "Closing", new CancellationToken());
        DateTime now = DateTime.Now;
        while (this.socket.State != WebSocketState.Closed && (DateTime.Now - now).TotalMilliseconds < 5000.0)
          Thread.Sleep(1);
        this.socket = null;
      }
      this.socket = new ClientWebSocket();
      // The cookie container is created lazily, only when there is at least one cookie. Each
      // cookie is registered against the ws/wss form of the URL.
      foreach (Cookie cookie in cookies)
      {
        if (this.socket.Options.Cookies == null)
        {
          this.socket.Options.Cookies = new CookieContainer();
        }
        this.socket.Options.Cookies.Add(new Uri(socketUri), cookie);
      }
      // Handshake headers for the Atmosphere protocol. The API version is the same constant
      // messages use as their default Version.
      this.socket.Options.SetRequestHeader("API-Version", ResponseWareServer.API_VERSION);
      this.socket.Options.SetRequestHeader("X-Atmosphere-Framework", "2.2.1");
      this.socket.Options.SetRequestHeader("X-Atmosphere-Transport", "websocket");
      this.socket.Options.SetRequestHeader("X-Atmosphere-tracking-id", this._trackingId);
      this.socket.Options.SetRequestHeader("X-Atmosphere-TrackMessageSize", "true");
      this.socket.Options.SetRequestHeader("X-Atmo-Protocol", "true");
      // Uses the system default proxy unless it bypasses this URL; the else branch only logs a
      // proxy already set on the options.
      IWebProxy defaultWebProxy = WebRequest.DefaultWebProxy;
      if (defaultWebProxy != null && !defaultWebProxy.IsBypassed(url))
      {
        this.socket.Options.Proxy = defaultWebProxy;
        WebsocketTransport.logger.Warn("ResponseWareServer using Default Proxy '" + defaultWebProxy.GetProxy(url).ToString() + "'");
      }
      else if (this.socket.Options.Proxy != null)
        WebsocketTransport.logger.Warn("ResponseWareServer using Proxy '" + this.socket.Options.Proxy.GetProxy(url).ToString() + "'");
      CancellationToken cancellationToken = this.cancelTokenSource.Token;
      // Not awaited: the loop below polls the state every 10 ms. After two seconds it cancels the
      // connect, renews the token source and drops the socket.
      this.socket.ConnectAsync(new Uri(socketUri), cancellationToken);
      DateTime dt = DateTime.Now.AddSeconds(2.0);
      while (this.socket.State == WebSocketState.Connecting)
      {
        Thread.Sleep(10);
        if (DateTime.Now > dt)
        {
          this.cancelTokenSource.Cancel();
          this.cancelTokenSource = new CancellationTokenSource();
          this.socket = null;
          return false;
        }
      }
      // If the server closes during the handshake, the close is answered and the open counts as
      // failed.
      if (this.socket.State == WebSocketState.CloseReceived)
      {
        this.socket.CloseAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None);
        WebsocketTransport.logger.Trace("ResponseWareServer received Close message");
        return false;
      }
      if (this.socket.State != WebSocketState.Open)
      {
        WebsocketTransport.logger.Trace("ResponseWareServer received " + this.socket.State + " message");
        return false;
      }
      WebsocketTransport.logger.Trace("ResponseWareServer received Open message");
      // The receive loop starts only after a successful open; assigning worker attaches DoWork to
      // the new instance.
      this.worker = new BackgroundWorker();
      this.worker.RunWorkerAsync();
      this._lastMessage = DateTime.Now;
      return true;
    }

    /// <summary>
    /// Silently drops the data when no socket is open. Otherwise it encodes the text as UTF-8 and
    /// sends it as one complete text frame, blocking until done. A failed send is logged, not
    /// thrown.
    /// </summary>
    public void SendMessage(string data)
    {
      if (this.socket == null || this.socket.State != WebSocketState.Open)
        return;

      ArraySegment<byte> buffer = new ArraySegment<byte>(Encoding.UTF8.GetBytes(data));

      lock (this.sendLock)
      {
        try
        {
          this.socket.SendAsync(buffer, WebSocketMessageType.Text, true, CancellationToken.None).Wait();
        }
        catch (AggregateException ex)
        {
          WebsocketTransport.logger.Error(ex, "Exception fired during socket send " + ex.Message);
        }
      }
    }


    /// <summary>
    /// Always reports true without contacting the server.
    /// </summary>
    public bool TestConnection()
    {
      return true;
    }

    /// <summary>
    /// Sends a close frame, waits up to five seconds for it to finish, then releases the socket. It
    /// does nothing unless the socket is open.
    /// </summary>
    public void CloseConnection()
    {
      if (this.socket == null || this.socket.State != WebSocketState.Open)
        return;
      this.socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None).Wait(5000);
      this.socket.Dispose();
      this.socket = null;
    }

    /// <summary>
    /// Treats any address change as fatal to an open socket; with no socket open it returns at
    /// once.
    /// </summary>
    private void networkchange_NetworkAddressChanged(object sender, EventArgs e)
    {
      if (this.socket == null || this.socket.State != WebSocketState.Open)
        return;
      this.socket.Abort();
      // A running worker sees the aborted socket, releases it and reports the disruption itself
      if (this.worker != null && this.worker.IsBusy)
        return;
      // No receive loop is running, so this handler frees the socket and reports the disruption.
      this.socket.Dispose();
      this.socket = null;
      ConnectionDisruptionEventHandler disruption = this.ConnectionDisruption;
      if (disruption == null)
        return;
      disruption();
    }

    /// <summary>
    /// Same teardown as the address-change handler, run whether the network became available or
    /// unavailable.
    /// </summary>
    private void networkchange_NetworkAvailabilityChanged(
      object sender,
      NetworkAvailabilityEventArgs e)
    {
      if (this.socket == null || this.socket.State != WebSocketState.Open)
        return;
      this.socket.Abort();
      // A running worker sees the aborted socket, releases it and reports the disruption itself
      if (this.worker != null && this.worker.IsBusy)
        return;
      this.socket.Dispose();
      this.socket = null;
      ConnectionDisruptionEventHandler disruption = this.ConnectionDisruption;
      if (disruption == null)
        return;
      disruption();
    }

    /// <summary>
    /// Receive loop run on the worker thread. While the socket is open it reads frames into the
    /// buffer and appends their text until EndOfMessage. It then raises ReceivedMessage with the
    /// whole text and stamps LastMessage. However the loop ends, the socket is released and
    /// ConnectionDisruption is raised.
    /// </summary>
    private void worker_DoWork(object sender, DoWorkEventArgs e)
    {
      WebSocketReceiveResult result = null;
      byte[] received = new byte[8193];
      ArraySegment<byte> buffer = new ArraySegment<byte>(received);
      // The token is taken once at start; a renewal in a later OpenConnection does not reach this
      // loop.
      CancellationToken cancellationToken = this.cancelTokenSource.Token;
      StringBuilder stringBuilder = new StringBuilder();
      string message = null;
      while (this.socket != null && this.socket.State == WebSocketState.Open)
      {
        try
        {
          do
          {
            Task<WebSocketReceiveResult> receiveAsync = this.socket.ReceiveAsync(buffer, cancellationToken);
            receiveAsync.Wait();
            result = receiveAsync.Result;
            Thread.Sleep(10);
            // A Close frame from the server is answered with a close handshake and reported as a
            // disruption.
            if (result.MessageType == WebSocketMessageType.Close)
            {
              if (this.socket != null)
              {
                WebsocketTransport.logger.Warn("Atmosphere WebSocket closed");
                this.socket.CloseAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None).Wait();
                ConnectionDisruptionEventHandler disruption = this.ConnectionDisruption;
                if (disruption != null)
                  disruption();
              }
            }
            else
              stringBuilder.Append(Encoding.UTF8.GetString(received, 0, result.Count));
          }
          while (!result.EndOfMessage);
          WebsocketTransport.logger.Trace("Atmosphere Message Received (" + stringBuilder.Length + ")");
          message = stringBuilder.ToString();
          // Cleared before the handlers run so the next message starts from empty.
          stringBuilder.Clear();
          ReceivedMessageEventHandler receivedMessage = this.ReceivedMessage;
          if (receivedMessage != null)
            receivedMessage(message);
          this._lastMessage = DateTime.Now;
        }
        catch (Exception ex)
        {
          // Only an exception whose inner cause is an IOException ends the loop here, with cleanup
          // and a disruption. Any other exception is logged, and the loop rechecks the socket
          // state.
          WebsocketTransport.logger.Error(ex, "Exception fired during socket loop " + ex.Message, ex.StackTrace);
          if (ex.InnerException != null && ex.InnerException is System.IO.IOException)
          {
            if (this.socket != null)
            {
              if (this.socket.State == WebSocketState.Open)
                this.socket.Abort();
              this.socket.Dispose();
              this.socket = null;
            }
            ConnectionDisruptionEventHandler disruption = this.ConnectionDisruption;
            if (disruption != null)
              disruption();
            return;
          }
        }
      }
      // Reached once the socket is gone or no longer open, e.g. after a network handler aborted
      // it. Whatever socket remains is released before the disruption is raised.
      if (this.socket != null)
      {
        if (this.socket.State == WebSocketState.Open)
          this.socket.Abort();
        this.socket.Dispose();
        this.socket = null;
      }
      ConnectionDisruptionEventHandler disruption1 = this.ConnectionDisruption;
      if (disruption1 == null)
        return;
      disruption1();
    }
  }
}
