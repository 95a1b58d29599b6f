/*
 * Represents one rectangle marker laid over the hot-spot image, named with a shared prefix plus a
 * number. Create centres a new rectangle on the hot-spot group at one fifth of its width and
 * height, takes the lowest number not already used on the slide, styles it and sets its animation.
 * Load rewraps an existing shape only when its name carries the prefix, and the constructor turns
 * that number into a zero-based index.
 */
using System;

using PP = Microsoft.Office.Interop.PowerPoint;

using ValvoTia;
using ValvoTia.Results;
using QualeNo.Slides;

namespace QualeNo.SlideObjects
{
    internal class HotSpotIndicator : TWSlideObject
    {
        private HotSpotSlide hsParent;
        private int index;

        internal const string HOTSPOT_INDICATOR_SHAPE = "TWHSIShape_";

        private HotSpotIndicator(HotSpotSlide myParent, PP.Shape shape)
        {
            hsParent = myParent;
            parent = myParent;

            myShape = shape;

            // A shape named TWHSIShape_3 gives index 2; a suffix that is not an integer makes
            // Convert.ToInt32 throw.
            index = Convert.ToInt32(shape.Name.Replace(HOTSPOT_INDICATOR_SHAPE, string.Empty)) - 1;
        }

        /// <summary>
        /// Returns null when either argument is null or the name lacks the prefix.
        /// </summary>
        public static HotSpotIndicator Load(HotSpotSlide myParent, PP.Shape shape)
        {
            HotSpotIndicator hsi = null;
            if ((myParent != null) && (shape != null))
            {
                if (shape.Name.StartsWith(HOTSPOT_INDICATOR_SHAPE))
                    hsi = new HotSpotIndicator(myParent, shape);
            }
            return hsi;
        }

        public static HotSpotIndicator Create(HotSpotSlide myParent)
        {
            HotSpotIndicator hsi = null;

            // Without a hot-spot group on the slide no shape is added and null is returned.
            var baseShape = myParent.FindShape(HotSpotImage.HOTSPOT_SHAPE);

            if (baseShape != null)
            {
                // Offsetting by 40% and sizing at 20% centres the rectangle: on a 500-point-wide
                // group it spans 200 to 300 points from the group's left edge.
                var shape = myParent.PPSlide.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle,
                    baseShape.Left + (baseShape.Width * 0.40f), baseShape.Top + (baseShape.Height * 0.40f),
                    (baseShape.Width * 0.20f), (baseShape.Height * 0.20f));

                PP.Shape s;
                int suffix = 0;
                // Tries 1, 2, 3 and so on until no shape has that name, so a number freed by a
                // deleted indicator is reused first.
                do
                {
                    suffix++;
                    s = myParent.FindShape(HOTSPOT_INDICATOR_SHAPE + suffix.ToString());
                } while (s != null);

                shape.Name = HOTSPOT_INDICATOR_SHAPE + suffix.ToString();

                shape.Fill.ForeColor.RGB = (int)42<<16 | (int)141<<8 | (int)242<<0;
                shape.Line.ForeColor.RGB = (int)255<<16 | (int)255<<8 | (int)255<<0;
                shape.Line.Weight = (float)0.25;
                shape.Line.Transparency = (float)0.0;
                // Half-transparent fill lets the picture show through the marker.
                shape.Fill.Transparency = (float)0.5;

                hsi = new HotSpotIndicator(myParent, shape);
                hsi.SetAnimations();
            }
            return hsi;
        }

        public override void SetAnimations()
        {
            ClearAnimations();
            AddHideAnimation();
        }

        /// <summary>
        /// Any effect passed in is moved to the front of the slide's main sequence.
        /// </summary>
        public override void PositionAnimationEffect(PP.Effect myEffect)
        {
            myEffect.MoveTo(1); // just make it the first place.
        }
    }
}
