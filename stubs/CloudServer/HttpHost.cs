// Stand-in for the web services: a small HTTP/1.1 server on a loopback port (one request a connection).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace CloudServer
{
    public class Request
    {
        public string Method;
        public string Path;
        public Dictionary<string, string> Query = new Dictionary<string, string>();
        public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public byte[] Body = new byte[0];
        public NetworkStream Stream;

        public string Header(string name)
        {
            string value;
            return Headers.TryGetValue(name, out value) ? value : null;
        }

        public string Cookie(string name)
        {
            return (Header("Cookie") ?? "").Split(';').Select(c => c.Trim().Split(new[] { '=' }, 2))
                .Where(c => c.Length == 2 && c[0] == name).Select(c => c[1]).FirstOrDefault();
        }
    }

    public class Response
    {
        public int Status = 200;
        public string ContentType = "application/json";
        public byte[] Body = new byte[0];
        public List<string> Cookies = new List<string>();
        // Set when the handler took the connection over (a websocket)
        public bool Upgraded;

        public static Response Json(string json, int status = 200)
        {
            return new Response { Status = status, Body = Encoding.UTF8.GetBytes(json) };
        }

        public static Response Error(int status, string message)
        {
            return Json("{\"error\":" + Newtonsoft.Json.JsonConvert.ToString(message) + "}", status);
        }
    }

    public abstract class HttpHost : IDisposable
    {
        private readonly TcpListener listener;

        public int Port { get; }
        public string BaseUrl { get { return "http://127.0.0.1:" + Port; } }

        protected HttpHost(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            new Thread(Accept) { IsBackground = true }.Start();
        }

        protected abstract Response Handle(Request request);

        private void Accept()
        {
            while (true)
            {
                TcpClient client;
                try
                {
                    client = listener.AcceptTcpClient();
                }
                catch (Exception)
                {
                    return;
                }
                ThreadPool.QueueUserWorkItem(_ => Serve(client));
            }
        }

        private void Serve(TcpClient client)
        {
            try
            {
                NetworkStream stream = client.GetStream();
                Request request = ReadRequest(stream);
                Response response;
                try
                {
                    response = Handle(request);
                }
                catch (Exception e)
                {
                    response = Response.Error(500, e.Message);
                }
                if (response.Upgraded)
                {
                    return;
                }
                var head = new StringBuilder();
                head.Append("HTTP/1.1 " + response.Status + " " + ((HttpStatusCode)response.Status) + "\r\n");
                head.Append("Content-Type: " + response.ContentType + "\r\n");
                head.Append("Content-Length: " + response.Body.Length + "\r\n");
                foreach (string cookie in response.Cookies)
                {
                    head.Append("Set-Cookie: " + cookie + "\r\n");
                }
                head.Append("Connection: close\r\n\r\n");
                byte[] headBytes = Encoding.ASCII.GetBytes(head.ToString());
                stream.Write(headBytes, 0, headBytes.Length);
                stream.Write(response.Body, 0, response.Body.Length);
                stream.Flush();
                client.Close();
            }
            catch (Exception)
            {
                client.Close();
            }
        }

        private static Request ReadRequest(NetworkStream stream)
        {
            var request = new Request { Stream = stream };
            string[] requestLine = ReadLine(stream).Split(' ');
            request.Method = requestLine[0];
            string target = requestLine[1];
            int query = target.IndexOf('?');
            request.Path = Uri.UnescapeDataString(query < 0 ? target : target.Substring(0, query));
            if (query >= 0)
            {
                foreach (string pair in target.Substring(query + 1).Split('&'))
                {
                    string[] parts = pair.Split(new[] { '=' }, 2);
                    request.Query[Uri.UnescapeDataString(parts[0])] = parts.Length > 1 ? Uri.UnescapeDataString(parts[1]) : "";
                }
            }
            string line;
            while ((line = ReadLine(stream)) != "")
            {
                int colon = line.IndexOf(':');
                request.Headers[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
            }
            if (string.Equals(request.Header("Expect"), "100-continue", StringComparison.OrdinalIgnoreCase))
            {
                byte[] goOn = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue\r\n\r\n");
                stream.Write(goOn, 0, goOn.Length);
            }
            // Only Content-Length sets the body here, so a body sent with chunked
            // Transfer-Encoding reads as empty, unlike an HTTP/1.1 server, which must decode
            // chunked request bodies.
            int length = int.Parse(request.Header("Content-Length") ?? "0");
            request.Body = new byte[length];
            for (int read = 0; read < length;)
            {
                int n = stream.Read(request.Body, read, length - read);
                if (n == 0) throw new EndOfStreamException();
                read += n;
            }
            return request;
        }

        private static string ReadLine(Stream stream)
        {
            var line = new StringBuilder();
            int b;
            while ((b = stream.ReadByte()) != '\n')
            {
                if (b == -1) throw new EndOfStreamException();
                if (b != '\r') line.Append((char)b);
            }
            return line.ToString();
        }

        public void Dispose()
        {
            listener.Stop();
        }
    }
}
