/*
 * Captures the full bounds of the monitor that contains a given window and scales the image to fit
 * within the hotspot question's maximum width and height. It encodes the result as JPEG at quality
 * 80 and can upload it to the content server as image.jpg. GetWindowRect supplies the window's
 * rectangle, and that rectangle is used only to pick the monitor. The capture covers the whole
 * monitor, not just the window.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using ValvoTia.TWQuestion;
using BelviTroApi.Servers;

namespace QualeNo.Utilities
{
    public static class ScreenShot
    {
        public static string UploadScreenShort(IntPtr hWnd)
        {
            return ContentServer.Instance.UploadImage("image.jpg", TakeScreenShot(hWnd), true);
        }

        public static Rectangle GetWindowRect(IntPtr hWnd)
        {
            WindowsApi.RECT extendedFrameBounds;
            // For OS major versions below 6, only the plain window rectangle is used.
            if (Environment.OSVersion.Version.Major < 6)
            {
                WindowsApi.GetWindowRect(hWnd, out extendedFrameBounds);
            }   
            else
            {
                // A nonzero return from DwmGetWindowAttribute means the call failed, and the
                // rectangle is then read with GetWindowRect instead.
                if (WindowsApi.DwmGetWindowAttribute(hWnd, 9, out extendedFrameBounds, Marshal.SizeOf(typeof(WindowsApi.RECT))) != 0)
                    WindowsApi.GetWindowRect(hWnd, out extendedFrameBounds);
            }
            // RECT stores edges rather than a size, so the width is right minus left; for example,
            // left 100 and right 900 give a width of 800.
            return new Rectangle(extendedFrameBounds.left, extendedFrameBounds.top, extendedFrameBounds.right - extendedFrameBounds.left, extendedFrameBounds.bottom - extendedFrameBounds.top);
        }

        public static byte[] TakeScreenShot(IntPtr hWnd)
        {
            byte[] jpegEncoded;
            // Screen.FromRectangle picks the monitor that holds the window, and its Bounds become
            // the capture area.
            Rectangle rect = System.Windows.Forms.Screen.FromRectangle(ScreenShot.GetWindowRect(hWnd)).Bounds;
            Image image = new Bitmap(rect.Width, rect.Height);
            // Taking the smaller of the two ratios keeps the aspect ratio while meeting both
            // limits. With limits of 800x600 on a 1920x1080 screen, the ratios are 0.417 and
            // 0.556, so the scale is 0.417. The scale is above 1 when the screen is smaller than
            // the limits.
            float scale = Math.Min((float)TWHotSpotQuestion.MAX_HOTSPOT_WIDTH / (float)(rect.Width), (float)TWHotSpotQuestion.MAX_HOTSPOT_HEIGHT / (float)(rect.Height));
            Graphics.FromImage(image).CopyFromScreen(rect.Left, rect.Top, 0, 0, rect.Size);
            image = RenriBex.DrawingCommon.ScaleImage(ref image, new SizeF(scale, scale));
            using (MemoryStream ms = new MemoryStream())
            {
                // Finds the installed JPEG encoder by matching its format GUID, so the quality
                // parameter on the next lines can be applied.
                ImageCodecInfo jpegCodecInfo = ImageCodecInfo.GetImageEncoders().FirstOrDefault(x => x.FormatID == ImageFormat.Jpeg.Guid);
                EncoderParameters encoderParameters = new EncoderParameters(1);
                encoderParameters.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 80L);
                image.Save(ms, jpegCodecInfo, encoderParameters);
                jpegEncoded = ms.GetBuffer();
            }
            return jpegEncoded;
        }
    }
}
