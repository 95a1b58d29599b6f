/*
 * Base class and factory for the shapes that mark the correct answer on a multiple-choice slide.
 * Subclasses are found by shape name: current indicators are named "CAI_" plus a 1-based answer
 * position, and legacy ones start with "CAI" but lack the underscore. Create chooses a subclass
 * from the user's setting, while Load chooses one from a shape's "Type" tag. RemoveLegacy and
 * Delete clear old shapes before new ones are made, and RePosition either moves an existing
 * indicator or creates a missing one. Indicator animations are placed after the polling and chart
 * effects.
 */
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using PelvoZo;
using ValvoTia;

namespace QualeNo.SlideObjects.CorrectAnswerIndicator
{
    internal abstract class CorrectAnswerIndicator : TWSlideObject
    {
        public static string IndicatorTypeTag = "Type";
        public static string IsCAITag = "IsCAI";

        internal const string LEGACY_CORRECT_SHAPE = "CAI";
        internal const string CORRECT_SHAPE = "CAI_";
        protected MultipleChoiceSlide mcParent;
        /// <summary>
        /// Zero-based answer index parsed from the shape name. It stays -1 for legacy names, and
        /// Position skips such shapes.
        /// </summary>
        protected int index = -1;

        public abstract void Position();

        public static CorrectAnswerIndicator Create(MultipleChoiceSlide myParent, int position)
        {
            CorrectAnswerIndicator retVal = null;
            if (myParent != null)
            {
                // Any setting other than BLINKING_RECTANGLE produces a checkmark.
                CAIType indicatorType = UserSettings.CorrectAnswerIndicator;
                switch (indicatorType)
                {
                    case CAIType.BLINKING_RECTANGLE:
                        retVal = BlinkingRectangleIndicator.Create(myParent, position);
                        break;

                    default:
                        retVal = CheckmarkIndicator.Create(myParent, position);
                        break;
                }
            }
            return retVal;
        }

        public static CorrectAnswerIndicator Load(MultipleChoiceSlide myParent, Shape shape)
        {
            CorrectAnswerIndicator retVal = null;
            if (myParent != null && shape != null)
            {
                // The "CAI" prefix also matches "CAI_", so both legacy and current indicators
                // load. Any tag value other than "5" yields a checkmark.
                if (shape.Name.StartsWith(LEGACY_CORRECT_SHAPE))
                {
                    switch (shape.Tags[IndicatorTypeTag])
                    {
                        case "5":
                            retVal = new BlinkingRectangleIndicator(myParent, shape);
                            break;

                        case "1":
                        default:
                            retVal = new CheckmarkIndicator(myParent, shape);
                            break;
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Counts legacy shapes as well, since every "CAI_" name also starts with "CAI".
        /// </summary>
        public static bool HasIndicators(MultipleChoiceSlide myParent)
        {
            for (int i = 1; i <= myParent.PPSlide.Shapes.Count; i++)
            {
                if (myParent.PPSlide.Shapes[i].Name.StartsWith(LEGACY_CORRECT_SHAPE))
                {
                    return true;
                }
            }
            return false;
        }

        public static void RemoveLegacy(MultipleChoiceSlide myParent)
        {
            // The index only advances when nothing was deleted, because deleting shifts the
            // following shapes down in the 1-based collection.
            for (int i = 1; i <= myParent.PPSlide.Shapes.Count;)
            {
                string name = myParent.PPSlide.Shapes[i].Name;
                if (name.StartsWith(LEGACY_CORRECT_SHAPE) && !name.StartsWith(CORRECT_SHAPE))
                {
                    myParent.PPSlide.Shapes[i].Delete();
                }
                else
                {
                    i++;
                }
            }
        }

        /// <summary>
        /// Position is zero-based, so position 0 removes "CAI_1".
        /// </summary>
        public static void Delete(MultipleChoiceSlide myParent, int position)
        {
            Shape myShape = null;
            RemoveLegacy(myParent);
            myShape = myParent.FindShape(CORRECT_SHAPE + (position + 1));
            if (myShape != null)
            {
                myShape.Delete();
            }
        }

        public override void SetAnimations()
        {
            ClearAnimations();
            AddAppearAnimation(MsoAnimEffect.msoAnimEffectAppear, false);
        }

        public static void RePosition(MultipleChoiceSlide myParent, int position)
        {
            Shape myShape = null;

            myShape = myParent.FindShape(CORRECT_SHAPE + (position + 1));

            if (myShape != null)
            {
                // Load always succeeds here because the name found starts with "CAI".
                Load(myParent, myShape).Position();
            }
            else
            {
                Create(myParent, position);
            }
        }

        /// <summary>
        /// Puts the indicator's effect after the "TPChart" effect that follows the "TPPolling"
        /// effect FindEffect returns. If there is no such chart effect it goes directly after the
        /// polling effect, and if neither exists it stays where it is.
        /// </summary>
        public override void PositionAnimationEffect(Effect myEffect)
        {
            Effect bdat = null;
            Effect chartAnim = null;

            chartAnim = FindEffect("TPPolling", MsoTriState.msoTrue, false);
            if (chartAnim != null)
            {
                bdat = FindEffectAfterEffect("TPChart", chartAnim, MsoTriState.msoFalse, false);
            }

            if (bdat != null)
            {
                myEffect.MoveAfter(bdat);
            }
            else if (chartAnim != null)
            {
                myEffect.MoveAfter(chartAnim);
            }
        }
    }
}
