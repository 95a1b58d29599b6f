/*
 * Declares Win32 calls to find a window's owning process and read its screen rectangle through
 * user32 or the Desktop Window Manager.
 */
using System;
using System.Runtime.InteropServices;

namespace QualeNo.Utilities
{
    public static class WindowsApi
    {
        /// <summary>
        /// Asks for the visible frame, which can be smaller than GetWindowRect's result.
        /// </summary>
        public const int DWMWA_EXTENDED_FRAME_BOUNDS = 9;

        [DllImport("user32.dll", SetLastError = true)]
        internal static extern int GetWindowThreadProcessId(IntPtr hWnd, ref int lpdwProcessId);

        [DllImport("user32.dll", SetLastError = true)]
        public static extern bool GetWindowRect(IntPtr hwnd, out RECT lpRect);

        [DllImport("dwmapi.dll")]
        public static extern int DwmGetWindowAttribute(IntPtr hwnd, int dwAttribute, out RECT pvAttribute, int cbAttribute);        

        /// <summary>
        /// Field order must match the native RECT.
        /// </summary>
        public struct RECT
        {
            public int left;
            public int top;
            public int right;
            public int bottom;
        }
    }
}
