using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Microsoft.Office.Interop.PowerPoint;
using QualeNo.Slides;
using ValvoTia;

namespace QualeNo.Utilities
{
    /// <summary> How the add-in's values are written to and read from tags, and shape lookups by name. </summary>
    static class Extensions
    {
        public static TPSlideType ToTPSlideType(TWAPollingType pollingType)
        {
            switch (pollingType)
            {
                case TWAPollingType.SHORT_ANSWER:
                    return TPSlideType.ShortAnswerSlide;
                case TWAPollingType.WORDCLOUD:
                    return TPSlideType.WordCloudSlideV2;
                case TWAPollingType.NUMERIC_RESPONSE:
                    return TPSlideType.NumericSlide;
                case TWAPollingType.HOTSPOT:
                    return TPSlideType.HotSpot;
                default:
                    return TPSlideType.MultiChoiceSlide;
            }
        }

        /// <summary> Whether the add-in polls slides of this kind. </summary>
        public static bool IsSupportedPolling(this TPSlideType slideType)
        {
            switch (slideType)
            {
                case TPSlideType.MultiChoiceSlide:
                case TPSlideType.ShortAnswerSlide:
                case TPSlideType.NumericSlide:
                case TPSlideType.WordCloudSlideV2:
                case TPSlideType.HotSpot:
                case TPSlideType.TrueFalse:
                case TPSlideType.YesNo:
                    return true;
                default:
                    return false;
            }
        }

        public static string SaveValue(this TPSlideType value) { return value.ToString(); }
        public static string SaveValue(this TWLabelFormat value) { return value.ToString(); }
        public static string SaveValue(this TWDataValueFormat value) { return value.ToString(); }
        public static string SaveValue(this TWColorType value) { return value.ToString(); }

        /// <summary> The colours as comma-separated ARGB values. </summary>
        public static string SaveValue(this List<Color> colors)
        {
            return colors == null ? string.Empty : string.Join(",", colors.Select(c => c.ToArgb()));
        }

        public static void LoadValue(this List<Color> colors, string value)
        {
            colors.Clear();
            foreach (string argb in (value ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int color;
                if (int.TryParse(argb, out color))
                {
                    colors.Add(Color.FromArgb(color));
                }
            }
        }

        /// <summary> The slide's shape of that name, or null. </summary>
        public static Shape FindShape(this Slide slide, string name)
        {
            foreach (Shape shape in slide.Shapes)
            {
                if (shape.Name == name)
                {
                    return shape;
                }
            }
            return null;
        }

        public static List<Shape> FindAllShapeStartsWith(this Slide slide, string namePrefix)
        {
            List<Shape> shapes = new List<Shape>();
            foreach (Shape shape in slide.Shapes)
            {
                if (shape.Name.StartsWith(namePrefix))
                {
                    shapes.Add(shape);
                }
            }
            return shapes;
        }
    }
}
