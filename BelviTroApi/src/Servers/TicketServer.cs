/*
 * Keeps the gateway url and request handler for the ticket service in a single instance that
 * Initialize creates. No member shown here reads them or exposes the instance.
 */
using System;

namespace BelviTroApi.Servers
{
    /// <summary> The support-ticket service; the program only points it at the gateway. </summary>
    public class TicketServer
    {
        static private TicketServer _instance;
        private string _url;
        private IRequestHandler requestHandler;

        /// <summary>
        /// An empty url throws; otherwise any earlier instance is replaced.
        /// </summary>
        public static void Initialize(string url, IRequestHandler requestHandler)
        {
            if (string.IsNullOrEmpty(url))
            {
                throw new ArgumentException("url is required to use the TicketServer");
            }

            _instance = new TicketServer(url, requestHandler);
        }

        private TicketServer(string url, IRequestHandler serverHandler)
        {
            _url = url;
            requestHandler = serverHandler;
        }
    }
}
