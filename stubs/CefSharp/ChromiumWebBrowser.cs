// Stand-in for CefSharp.Wpf's ChromiumWebBrowser (a browser engine, not to be had here). Load asks the request handler,
// fetches the address to learn whether it loads (telling the load handler when it doesn't) and shows the address in
// place of the page: nothing is rendered.
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using System.Windows.Controls;

namespace CefSharp.Wpf
{
    public class ChromiumWebBrowser : ContentControl
    {
        public IContextMenuHandler MenuHandler { get; set; }
        public IRequestHandler RequestHandler { get; set; }
        public ILifeSpanHandler LifeSpanHandler { get; set; }
        public ILoadHandler LoadHandler { get; set; }
        public string Address { get; private set; }

        public event EventHandler<LoadingStateChangedEventArgs> LoadingStateChanged;

        public void Load(string url)
        {
            // Like the engine, the page loads after Load returns, with the handlers set by then
            Dispatcher.BeginInvoke(new Action(() => Navigate(url)));
        }

        private void Navigate(string url)
        {
            if (RequestHandler != null && RequestHandler.OnBeforeBrowse(url, false))
            {
                return;
            }
            Address = url;
            LoadingStateChanged?.Invoke(this, new LoadingStateChangedEventArgs(true));
            Dictionary<string, string> headers = new Dictionary<string, string>();
            RequestHandler?.OnBeforeResourceLoad(headers);
            Task.Run(() => Fetch(url, headers)).ContinueWith(fetched => Dispatcher.BeginInvoke(new Action(() =>
            {
                if (fetched.Result == null)
                {
                    Content = new TextBlock { Text = url };
                }
                else
                {
                    LoadHandler?.OnLoadError(url, fetched.Result);
                }
                LoadingStateChanged?.Invoke(this, new LoadingStateChangedEventArgs(false));
            })));
        }

        // Null when the address answers, else why not
        private static string Fetch(string url, Dictionary<string, string> headers)
        {
            try
            {
                WebRequest request = WebRequest.Create(url);
                if (request is HttpWebRequest)
                {
                    foreach (KeyValuePair<string, string> header in headers)
                    {
                        request.Headers[header.Key] = header.Value;
                    }
                }
                request.GetResponse().Dispose();
                return null;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }
    }
}
