using System;
using System.Collections.Generic;
using System.Diagnostics;
using CefSharp;

// The handlers the dashboard plugs into its start-page browser
namespace LanbeRoin
{
    /// <summary> The start page has no context menu. </summary>
    public class MenuHandler : IContextMenuHandler
    {
        public void OnBeforeContextMenu(IList<string> commands)
        {
            commands.Clear();
        }
    }

    /// <summary>
    /// Asks for pages in the user's language; links the user follows open in the system browser (or through the
    /// given action) instead of the start page's frame.
    /// </summary>
    public class RequestHandler : IRequestHandler
    {
        private string language;
        private Action<string> openLink;

        public RequestHandler(string language, Action<string> openLink)
        {
            this.language = language;
            this.openLink = openLink;
        }

        public bool OnBeforeBrowse(string url, bool userGesture)
        {
            if (!userGesture)
            {
                return false;
            }
            if (openLink != null)
            {
                openLink(url);
            }
            else
            {
                Process.Start(url);
            }
            return true;
        }

        public void OnBeforeResourceLoad(IDictionary<string, string> headers)
        {
            headers["Accept-Language"] = language;
        }
    }

    /// <summary> Pages that open a window open in the system browser. </summary>
    public class LifeSpanHandler : ILifeSpanHandler
    {
        public bool OnBeforePopup(string targetUrl)
        {
            Process.Start(targetUrl);
            return true;
        }
    }

    /// <summary> Tells the dashboard when the start page can't be loaded, so it shows its own page. </summary>
    public class LoadHandler : ILoadHandler
    {
        private EventHandler onCancel;

        public LoadHandler(EventHandler onCancel)
        {
            this.onCancel = onCancel;
        }

        public void OnLoadError(string failedUrl, string errorText)
        {
            onCancel?.Invoke(this, EventArgs.Empty);
        }
    }
}
