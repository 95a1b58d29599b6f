// Stand-in for SharpRaven, the error-report client, with only the members LanbeRo calls. A report is sent as JSON to
// the store address of the DSN (scheme://key:secret@host:port/project). A DSN that is no address (the code's
// placeholder) is taken from the environment variable SENTRY_DSN instead; with neither, nothing is sent.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;
using SharpRaven.Data;

namespace SharpRaven
{
    public class RavenClient
    {
        private readonly Uri dsn;

        public string Release { get; set; }

        public RavenClient(string dsn)
        {
            Uri.TryCreate(dsn, UriKind.Absolute, out this.dsn);
            if (this.dsn == null)
            {
                Uri.TryCreate(Environment.GetEnvironmentVariable("SENTRY_DSN") ?? "", UriKind.Absolute, out this.dsn);
            }
        }

        // Sends the report; returns its id, or null when it could not be sent
        public string Capture(SentryEvent @event)
        {
            if (dsn == null)
            {
                return null;
            }
            string id = Guid.NewGuid().ToString("N");
            var report = new Dictionary<string, object>
            {
                ["event_id"] = id,
                ["timestamp"] = DateTime.UtcNow.ToString("s", CultureInfo.InvariantCulture),
                ["level"] = "error",
                ["platform"] = "csharp",
                ["release"] = Release,
                ["message"] = @event.Message?.ToString(),
                ["tags"] = @event.Tags,
                ["exception"] = new[] { new Dictionary<string, object> { ["type"] = @event.Exception.GetType().FullName, ["value"] = @event.Exception.Message, ["stacktrace"] = @event.Exception.StackTrace } },
                ["breadcrumbs"] = (@event.Breadcrumbs ?? new List<Breadcrumb>()).Select(crumb => new Dictionary<string, object>
                {
                    ["timestamp"] = crumb.Timestamp.ToString("s", CultureInfo.InvariantCulture),
                    ["category"] = crumb.Category,
                    ["type"] = crumb.Type.ToString().ToLowerInvariant(),
                    ["message"] = crumb.Message
                }).ToList()
            };
            string[] user = dsn.UserInfo.Split(':');
            var request = (HttpWebRequest)WebRequest.Create(new UriBuilder(dsn.Scheme, dsn.Host, dsn.Port, "/api" + dsn.AbsolutePath.TrimEnd('/') + "/store/").Uri);
            request.Method = "POST";
            request.ContentType = "application/json";
            request.Timeout = 5000;
            request.Headers["X-Sentry-Auth"] = "Sentry sentry_version=7, sentry_client=SharpRaven-stand-in, sentry_key=" + user[0] + (user.Length > 1 ? ", sentry_secret=" + user[1] : "");
            try
            {
                byte[] body = Encoding.UTF8.GetBytes(new JavaScriptSerializer().Serialize(report));
                using (Stream stream = request.GetRequestStream())
                {
                    stream.Write(body, 0, body.Length);
                }
                request.GetResponse().Close();
                return id;
            }
            catch (WebException)
            {
                return null;
            }
        }
    }
}

namespace SharpRaven.Data
{
    public enum BreadcrumbType
    {
        Navigation
    }

    public class Breadcrumb
    {
        public Breadcrumb(string category, BreadcrumbType type)
        {
            Category = category;
            Type = type;
            Timestamp = DateTime.UtcNow;
        }

        public string Category { get; }
        public BreadcrumbType Type { get; }
        public DateTime Timestamp { get; }
        public string Message { get; set; }
    }

    public class SentryMessage
    {
        private readonly string message;

        public SentryMessage(string message)
        {
            this.message = message;
        }

        public override string ToString()
        {
            return message;
        }
    }

    public class SentryEvent
    {
        public SentryEvent(Exception exception)
        {
            Exception = exception;
        }

        public Exception Exception { get; }
        public SentryMessage Message { get; set; }
        public IDictionary<string, string> Tags { get; } = new Dictionary<string, string>();
        public List<Breadcrumb> Breadcrumbs { get; set; }
    }
}
