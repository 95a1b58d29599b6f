/*
 * Marks a correct multiple-choice answer with a glowing, outlined rounded rectangle drawn around
 * that answer's paragraph in the "TPAnswers" text box. Create removes any old indicator for the
 * same position, then builds and styles the shape. It names it CAI_ plus the 1-based position and
 * tags it with type "5", so that CorrectAnswerIndicator.Load can rebuild this class from a saved
 * slide. The constructor recovers the zero-based answer index from that name, and Position uses
 * the index to re-align the rectangle with its paragraph later.
 */
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using System;
using QualeNo.Utilities;
using PelvoZo;
using ValvoTia;
using ControlModule = QualeNo.ControlModule;

namespace QualeNo.SlideObjects.CorrectAnswerIndicator
{
    internal class BlinkingRectangleIndicator : QualeNo.SlideObjects.CorrectAnswerIndicator.CorrectAnswerIndicator
    {
        internal BlinkingRectangleIndicator(MultipleChoiceSlide myParent, Shape shape)
        {
            this.mcParent = myParent;
            this.parent = myParent;

            myShape = shape;

            // A name such as "CAI_3" gives index 2. Other names leave index at -1, which makes
            // Position do nothing.
            if (shape.Name.StartsWith(CORRECT_SHAPE))
            {
                index = Convert.ToInt32(shape.Name.Replace(CORRECT_SHAPE, string.Empty)) - 1;
            }
        }

        /// <summary>
        /// Paragraphs is 1-based, hence index + 1. The box is widened 2 points to the left so the
        /// outline clears the text. offset is 0, so top and height follow the paragraph bounds
        /// exactly.
        /// </summary>
        public override void Position()
        {
            if (index == -1)
            {
                return;
            }

            Shape shapeAnswers = this.mcParent.FindShape("TPAnswers");
            float offset = 0;

            if(shapeAnswers != null)
            {
                TextRange rgText = shapeAnswers.TextFrame.TextRange;
                myShape.Left = rgText.Paragraphs(index + 1, -1).BoundLeft - 2;
                myShape.Top = rgText.Paragraphs(index + 1, -1).BoundTop + offset;
                myShape.Width = rgText.Paragraphs(index + 1, -1).BoundWidth + 2;
                myShape.Height = rgText.Paragraphs(index + 1, -1).BoundHeight - offset;
            }
        }

        /// <summary>
        /// Returns null when the slide has no "TPAnswers" shape. In that case the old indicator at
        /// this position has still been deleted.
        /// </summary>
        public static BlinkingRectangleIndicator Create(MultipleChoiceSlide myParent, int position)
        {
            RemoveLegacy(myParent);
            BlinkingRectangleIndicator retVal = null;
            CorrectAnswerIndicator.Delete(myParent, position);
            Shape correctAnswer;

            Shape shapeQuestions = myParent.FindShape("TPAnswers");
            if (shapeQuestions != null)
            {
                TextRange textRange = shapeQuestions.TextFrame.TextRange;

                float fSize = textRange.Font.Size;

                // Position is zero-based, and the rectangle gets the same bounds as the Position
                // method produces.
                correctAnswer = myParent.PPSlide.Shapes.AddShape(MsoAutoShapeType.msoShapeRoundedRectangle,
                                                                        textRange.Paragraphs(position + 1, -1).BoundLeft - 2,
                                                                        textRange.Paragraphs(position + 1, -1).BoundTop,
                                                                        textRange.Paragraphs(position + 1, -1).BoundWidth + 2,
                                                                        textRange.Paragraphs(position + 1, -1).BoundHeight);

                // Without a fill, the answer text under the rectangle stays visible and only the
                // outline and glow show.
                correctAnswer.Fill.Visible = MsoTriState.msoFalse;

                correctAnswer.Line.Weight = 0.5f;
                correctAnswer.Glow.Radius = 5;
                correctAnswer.Glow.Color.RGB = PPConvience.FixColor(0x00C800);
                correctAnswer.Glow.Transparency = 0.6f;
                correctAnswer.Line.ForeColor.RGB = PPConvience.FixColor(0x00C800);
                correctAnswer.Name = CORRECT_SHAPE + (position + 1).ToString();
                correctAnswer.Tags.Add(IsCAITag, "True");
                // Type "5" is the value Load maps back to BlinkingRectangleIndicator.
                correctAnswer.Tags.Add(IndicatorTypeTag, "5");

                // The flash-bulb effect is added to the main sequence with a repeat count of 10
                // below. Its trigger ends up as WithPrevious because that is the last value
                // assigned.
                Effect myEffect = myParent.PPSlide.TimeLine.MainSequence.AddEffect(correctAnswer, MsoAnimEffect.msoAnimEffectFlashBulb, MsoAnimateByLevel.msoAnimateLevelNone, MsoAnimTriggerType.msoAnimTriggerOnPageClick);
                myEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious;
                myEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerWithPrevious;
                myEffect.Timing.RepeatCount = 10;

                correctAnswer.ZOrder(MsoZOrderCmd.msoBringToFront);
                retVal = new BlinkingRectangleIndicator(myParent, correctAnswer);
                retVal.AddAppearAnimation(MsoAnimEffect.msoAnimEffectAppear, false);
            }
            return retVal;
        }
    }
}
