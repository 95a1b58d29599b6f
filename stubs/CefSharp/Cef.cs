// Stand-in for CefSharp, the embedded Chromium browser (a browser engine, not to be had here): the members DraleZaWeb
// uses, and the handler hooks its own handlers fill. No page is rendered.
using System;
using System.Collections.Generic;

namespace CefSharp
{
    public enum LogSeverity
    {
        Info
    }

    public class CefSettings
    {
        public string LogFile { get; set; }
        public LogSeverity LogSeverity { get; set; }
    }

    public static class Cef
    {
        public static bool IsInitialized { get; private set; }

        public static bool Initialize(CefSettings settings)
        {
            IsInitialized = true;
            return true;
        }

        public static void Shutdown()
        {
            IsInitialized = false;
        }
    }

    public class LoadingStateChangedEventArgs : EventArgs
    {
        public bool IsLoading { get; private set; }

        public LoadingStateChangedEventArgs(bool isLoading)
        {
            IsLoading = isLoading;
        }
    }

    /// <summary> Shapes the page's context menu: the commands it offers, by name. </summary>
    public interface IContextMenuHandler
    {
        void OnBeforeContextMenu(IList<string> commands);
    }

    /// <summary> Sees each navigation (true cancels it) and the headers of each request. </summary>
    public interface IRequestHandler
    {
        bool OnBeforeBrowse(string url, bool userGesture);
        void OnBeforeResourceLoad(IDictionary<string, string> headers);
    }

    /// <summary> Asked before a page opens a new window (true: no window). </summary>
    public interface ILifeSpanHandler
    {
        bool OnBeforePopup(string targetUrl);
    }

    /// <summary> Told when a page can't be loaded. </summary>
    public interface ILoadHandler
    {
        void OnLoadError(string failedUrl, string errorText);
    }
}
