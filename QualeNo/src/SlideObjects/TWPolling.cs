/*
 * Manages a small, nearly invisible rectangle on a polling slide whose entrance and exit effects
 * bracket the polling period in the slide's animation sequence. Create replaces any existing shape
 * with the same name, styles it and sets its animations, while Load wraps an existing one or
 * returns null.
 */
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;

namespace QualeNo.SlideObjects
{
    class TWPolling : TWSlideObject
    {
        internal const string POLLING_SHAPE = "TPPolling";

        /*
         * Constructor
         */
        private TWPolling(PollingSlide myParent, Shape shape)
        {
            parent = myParent;
            myShape = shape;
        }

        /*
         * Class Methods
         */
        public static TWPolling Load(PollingSlide myParent)
        {
            TWPolling item = null;
            var shape = myParent.FindShape(POLLING_SHAPE);
            if (shape != null)
            {
                item = new TWPolling(myParent, shape);
            }
            return item;
        }

        public static TWPolling Create(PollingSlide myParent)
        {
            // Removing any shape with this name first keeps the slide to a single polling shape.
            TWPolling.Delete(myParent, POLLING_SHAPE);

            // A 1-by-1-point rectangle at the slide origin, with a fixed fill colour at 90%
            // transparency and no outline.
            Shape item = myParent.PPSlide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 0, 0, 1, 1);
            item.Fill.BackColor.RGB = 8421504;
            item.Fill.Transparency = (float)0.9;
            item.Line.Visible = MsoTriState.msoFalse;
            item.Name = POLLING_SHAPE;

            TWPolling result = new TWPolling(myParent, item);
            result.SetAnimations();
            return result;
        }

        public override void SetAnimations()
        {
            ClearAnimations();
            AddAppearAnimation(MsoAnimEffect.msoAnimEffectAppear, false);
            // The entrance runs with the previous effect, and the exit waits for a click.
            AddDisppearAnimation(MsoAnimEffect.msoAnimEffectAppear, true);
        }


        public override void PositionAnimationEffect(Effect myEffect)
        {
            // The entrance effect moves to the start of the sequence. The exit moves ahead of the
            // first entrance of the chart or of a shape whose name starts with CAI, or ahead of
            // the first exit of the countdown, and stays at the end if there is none.
            if (myEffect.Exit == MsoTriState.msoFalse)
            {
                myEffect.MoveTo(1);
            } else
            {
                List<string> shapesToDo = new List<string>();
                List<string> appearList = new List<string>();
                shapesToDo.Add("TPCountdown");
                appearList.Add("TPChart");
                appearList.Add("CAI");
                appearList.Add("CAI_");
                Effect firstEffect = FindFirstEffectOf(appearList, shapesToDo);
                // move the item above the first effect
                if (firstEffect != null)
                {
                    myEffect.MoveBefore(firstEffect);
                }
            }

        }
    }
}
