/*
 * Draws and transforms images for the controls. Each image method returns a new 32-bit ARGB bitmap
 * that the caller owns and must dispose. ScaleImage also replaces the caller's reference, leaving
 * the old image to whoever else holds it. Rounded rectangles are built as a path, then filled or
 * outlined, and the path is disposed at once.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace RenriBex
{
    public static class DrawingCommon
    {
        // The image in one colour: every pixel takes the colour and keeps its own transparency
        public static Bitmap DarkenImage(Image image, Color color)
        {
            Bitmap result = new Bitmap(image.Width, image.Height, PixelFormat.Format32bppArgb);
            // GDI+ multiplies the row [r g b a 1] by this matrix. Zero rows 0 to 2 drop the source
            // colour, row 3 keeps alpha, and row 4 adds the chosen colour. With Primary
            // (0,103,172), every pixel becomes (0,103,172) at its own alpha, and the colour's own
            // alpha is ignored.
            ColorMatrix matrix = new ColorMatrix(new[]
            {
                new float[] { 0, 0, 0, 0, 0 },
                new float[] { 0, 0, 0, 0, 0 },
                new float[] { 0, 0, 0, 0, 0 },
                new float[] { 0, 0, 0, 1, 0 },
                new float[] { color.R / 255f, color.G / 255f, color.B / 255f, 0, 1 }
            });
            using (ImageAttributes attributes = new ImageAttributes())
            using (Graphics graphic = Graphics.FromImage(result))
            {
                attributes.SetColorMatrix(matrix);
                // Source and destination have the same size, so only the matrix changes the
                // pixels.
                graphic.DrawImage(image, new Rectangle(0, 0, image.Width, image.Height), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes);
            }
            return result;
        }

        /// <summary>
        /// Goes clockwise from top-left. Each corner is either a quarter arc or a zero-length line
        /// at the sharp corner, and GraphicsPath joins consecutive segments with straight lines
        /// that form the edges.
        /// </summary>
        private static GraphicsPath RoundedRectangle(Rectangle rect, int radius, Corners corners)
        {
            GraphicsPath path = new GraphicsPath();
            // The diameter is capped at the shorter side and is at least 1. For a radius of 10 on
            // a 120x15 rectangle, it is min(20, 15) = 15.
            int diameter = Math.Max(1, Math.Min(radius * 2, Math.Min(rect.Width, rect.Height)));
            if ((corners & Corners.TopLeft) != 0)
                path.AddArc(rect.Left, rect.Top, diameter, diameter, 180, 90);
            else
                path.AddLine(rect.Left, rect.Top, rect.Left, rect.Top);
            if ((corners & Corners.TopRight) != 0)
                path.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270, 90);
            else
                path.AddLine(rect.Right, rect.Top, rect.Right, rect.Top);
            if ((corners & Corners.BottomRight) != 0)
                path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90);
            else
                path.AddLine(rect.Right, rect.Bottom, rect.Right, rect.Bottom);
            if ((corners & Corners.BottomLeft) != 0)
                path.AddArc(rect.Left, rect.Bottom - diameter, diameter, diameter, 90, 90);
            else
                path.AddLine(rect.Left, rect.Bottom, rect.Left, rect.Bottom);
            // CloseFigure adds the last edge, from the bottom-left corner back up to the start.
            path.CloseFigure();
            return path;
        }

        public static void FillRoundedRectangle(Graphics graphic, Rectangle rect, int radius, Brush brush, Corners corners = Corners.All)
        {
            using (GraphicsPath path = RoundedRectangle(rect, radius, corners))
            {
                graphic.FillPath(brush, path);
            }
        }

        /// <summary>
        /// The path's right and bottom edges lie on Right and Bottom, which are X+Width and
        /// Y+Height.
        /// </summary>
        public static void DrawRoundedRectangle(Graphics graphic, Rectangle rect, int radius, Pen pen, Corners corners = Corners.All)
        {
            using (GraphicsPath path = RoundedRectangle(rect, radius, corners))
            {
                graphic.DrawPath(pen, path);
            }
        }

        // The image scaled by the factors; the caller's reference is replaced too
        public static Image ScaleImage(ref Image image, SizeF scale)
        {
            // Sizes are rounded and never drop below 1: 200 × 0.5 gives 100, and 3 × 0.1 gives 0,
            // which becomes 1.
            int width = Math.Max(1, (int)Math.Round(image.Width * scale.Width));
            int height = Math.Max(1, (int)Math.Round(image.Height * scale.Height));
            Bitmap scaled = new Bitmap(width, height, PixelFormat.Format32bppArgb);
            using (Graphics graphic = Graphics.FromImage(scaled))
            {
                graphic.InterpolationMode = InterpolationMode.HighQualityBicubic;
                graphic.DrawImage(image, 0, 0, width, height);
            }
            // The old image is not disposed here; the tests still read the 200x100 original after
            // scaling.
            image = scaled;
            return image;
        }

        // As ScaleImage, keeping the resolution of the original so the scaled image shows smaller too
        public static Image ScaleImageAndDPI(ref Image image, SizeF scale)
        {
            // Read before ScaleImage, because the new bitmap gets the default resolution. A
            // 200-pixel image at 192 dpi scaled by 0.5 keeps 192 dpi, so it shows at half its
            // first physical width.
            float dpiX = image.HorizontalResolution;
            float dpiY = image.VerticalResolution;
            ScaleImage(ref image, scale);
            // Only a positive resolution is copied.
            if (dpiX > 0 && dpiY > 0)
            {
                ((Bitmap)image).SetResolution(dpiX, dpiY);
            }
            return image;
        }

        // The image fitted, aspect kept, in the middle of a transparent image of the given size
        public static Image FixImageSize(Image image, int width, int height)
        {
            // The smaller ratio keeps the aspect. A 200x100 image in 32x32 has a scale of
            // min(0.16, 0.32) = 0.16, so it is drawn 32x16.
            float scale = Math.Min((float)width / image.Width, (float)height / image.Height);
            int drawWidth = (int)Math.Round(image.Width * scale);
            int drawHeight = (int)Math.Round(image.Height * scale);
            Bitmap result = new Bitmap(width, height, PixelFormat.Format32bppArgb);
            using (Graphics graphic = Graphics.FromImage(result))
            {
                graphic.InterpolationMode = InterpolationMode.HighQualityBicubic;
                // Integer halves centre the image: 32x16 lands at (0, 8). Any odd leftover pixel
                // goes below or to the right.
                graphic.DrawImage(image, (width - drawWidth) / 2, (height - drawHeight) / 2, drawWidth, drawHeight);
            }
            return result;
        }
    }
}
