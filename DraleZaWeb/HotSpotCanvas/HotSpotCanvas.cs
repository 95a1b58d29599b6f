/*
 * A WPF control for editing rectangles over an image, with coordinates stored as fractions of the
 * image from 0 to 1. The image and a transparent canvas share one grid cell. Draw rebuilds one WPF
 * rectangle per area whenever the canvas resizes or the areas change, and tags each rectangle with
 * its index. Pressing a rectangle records its index, whether the press hit its corner, the start
 * point and the rectangle as it was, then captures the mouse. Each move recomputes the area from
 * that starting rectangle plus the total offset, and releasing the button ends the drag.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using HotSpotGroup = ValvoTia.TWQuestion.Models.TWHotSpotQuestionModel.HotSpotGroup;
using HotSpotRectangle = ValvoTia.TWQuestion.Models.TWHotSpotQuestionModel.HotSpotRectangle;

namespace HotSpotCanvas
{
    /// <summary>
    /// An image with an editable set of rectangles over it: the correct areas of a hot-spot question, in units of the
    /// image (0 to 1). Dragging a rectangle moves it; dragging its lower right corner sizes it. Setting Areas to null
    /// clears them.
    /// </summary>
    public class HotSpotCanvas : UserControl
    {
        /// <summary>
        /// Side length in pixels of the square at a rectangle's lower right corner where a press
        /// sizes the rectangle instead of moving it.
        /// </summary>
        private const double CORNER = 12;
        /// <summary>
        /// Stretch.Fill makes the image fill the same cell as the canvas, so fractions of the
        /// canvas size are also fractions of the image.
        /// </summary>
        private readonly Image background = new Image { Stretch = Stretch.Fill };
        /// <summary>
        /// A non-null background, even a transparent one, makes the whole canvas respond to mouse
        /// hit tests.
        /// </summary>
        private readonly Canvas canvas = new Canvas { Background = Brushes.Transparent };
        private HotSpotGroup areas = new HotSpotGroup();
        /// <summary>
        /// -1 means no drag is in progress; any other value is an index into areas.shapes.
        /// </summary>
        private int dragged = -1;
        private bool sizing;
        private Point dragStart;
        /// <summary>
        /// The area as it was at the press. Each move adds the total offset since the press to this
        /// copy, not to the current area.
        /// </summary>
        private System.Drawing.RectangleF dragRectangle;

        public HotSpotCanvas()
        {
            Grid grid = new Grid();
            grid.Children.Add(background);
            grid.Children.Add(canvas);
            Content = grid;
            canvas.SizeChanged += (sender, e) => Draw();
            canvas.MouseMove += Canvas_MouseMove;
            // Because the canvas holds mouse capture during a drag, releasing the button anywhere
            // ends the drag.
            canvas.MouseLeftButtonUp += (sender, e) => { dragged = -1; canvas.ReleaseMouseCapture(); };
        }

        public HotSpotGroup Areas
        {
            get { return areas; }
            set
            {
                // Null becomes an empty group, so Draw and InsertArea can rely on a non-null
                // value.
                areas = value ?? new HotSpotGroup();
                Draw();
            }
        }

        /// <summary> Shows the image and a copy of the given areas to edit. </summary>
        public void LoadData(System.Drawing.Image image, HotSpotGroup correctArea)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                // The System.Drawing image is turned into PNG bytes because WPF cannot show a
                // System.Drawing.Image directly.
                image.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                stream.Position = 0;
                BitmapImage source = new BitmapImage();
                source.BeginInit();
                // OnLoad reads the whole stream during EndInit, so the stream can be disposed when
                // the using block ends.
                source.CacheOption = BitmapCacheOption.OnLoad;
                source.StreamSource = stream;
                source.EndInit();
                background.Source = source;
            }
            // The copy gets its own shape list, so adding or replacing areas leaves correctArea's
            // list alone. The shape objects themselves are shared between the two lists.
            HotSpotGroup copy = new HotSpotGroup();
            if (correctArea != null)
            {
                copy.name = correctArea.name;
                copy.value = correctArea.value;
                copy.valueType = correctArea.valueType;
                copy.shapes.AddRange(correctArea.shapes);
            }
            Areas = copy;
        }

        /// <summary> Adds an area in the middle of the image. </summary>
        public void InsertArea()
        {
            // Covers 0.4 to 0.6 in both directions: a centered square one fifth of the image wide.
            areas.Add(new HotSpotRectangle(new System.Drawing.RectangleF(0.4f, 0.4f, 0.2f, 0.2f)));
            Draw();
        }

        private void Draw()
        {
            // Rebuilding everything keeps each rectangle's Tag index in step with areas.shapes
            // after any change.
            canvas.Children.Clear();
            for (int i = 0; i < areas.shapes.Count; i++)
            {
                System.Drawing.RectangleF area = areas.shapes[i].RawRectangle;
                // Width and height are at least one pixel, so a canvas that has not been laid out
                // yet still gives valid shapes.
                Rectangle shape = new Rectangle
                {
                    Width = Math.Max(1, area.Width * canvas.ActualWidth),
                    Height = Math.Max(1, area.Height * canvas.ActualHeight),
                    Stroke = Brushes.LimeGreen,
                    StrokeThickness = 2,
                    Fill = new SolidColorBrush(Color.FromArgb(64, 0, 255, 0)),
                    Tag = i
                };
                Canvas.SetLeft(shape, area.Left * canvas.ActualWidth);
                Canvas.SetTop(shape, area.Top * canvas.ActualHeight);
                shape.MouseLeftButtonDown += Area_MouseLeftButtonDown;
                canvas.Children.Add(shape);
            }
        }

        private void Area_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            Rectangle shape = (Rectangle)sender;
            Point inShape = e.GetPosition(shape);
            dragged = (int)shape.Tag;
            // Example: on a 100 by 80 shape, a press at (95, 75) lies within the last 12 pixels in
            // both directions and sizes the shape, while a press at (50, 75) moves it.
            sizing = inShape.X > shape.Width - CORNER && inShape.Y > shape.Height - CORNER;
            dragStart = e.GetPosition(canvas);
            dragRectangle = areas.shapes[dragged].RawRectangle;
            canvas.CaptureMouse();
            // Marking the press as handled keeps it from bubbling further up the element tree.
            e.Handled = true;
        }

        private void Canvas_MouseMove(object sender, MouseEventArgs e)
        {
            // Ignored when no drag is in progress, or when the canvas has no size and the division
            // below would not be finite.
            if (dragged < 0 || canvas.ActualWidth <= 0 || canvas.ActualHeight <= 0)
            {
                return;
            }
            Point now = e.GetPosition(canvas);
            // Pixel offsets become fractions: 50 pixels on a 500-pixel-wide canvas is 0.1.
            float dx = (float)((now.X - dragStart.X) / canvas.ActualWidth);
            float dy = (float)((now.Y - dragStart.Y) / canvas.ActualHeight);
            System.Drawing.RectangleF area = dragRectangle;
            if (sizing)
            {
                // Sizing keeps the corner inside the image and each side at least 0.01. Example:
                // left 0.8, width 0.1 and dx 0.3 give min(0.2, 0.4) = 0.2.
                area.Width = Math.Max(0.01f, Math.Min(1 - area.Left, area.Width + dx));
                area.Height = Math.Max(0.01f, Math.Min(1 - area.Top, area.Height + dy));
            }
            else
            {
                // Moving keeps the whole rectangle inside 0 to 1. Example: width 0.2, X 0.7 and dx
                // 0.3 clamp X to 0.8.
                area.X = Math.Max(0, Math.Min(1 - area.Width, area.X + dx));
                area.Y = Math.Max(0, Math.Min(1 - area.Height, area.Y + dy));
            }
            // The slot gets a new HotSpotRectangle. The object it held before, which may be shared
            // with the group passed to LoadData, is left unchanged.
            areas.shapes[dragged] = new HotSpotRectangle(area);
            // Draw removes the rectangle that was pressed, but the canvas keeps mouse capture, so
            // the drag continues across rebuilds.
            Draw();
        }
    }
}
