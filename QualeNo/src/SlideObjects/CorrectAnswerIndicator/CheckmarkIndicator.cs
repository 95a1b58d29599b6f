/*
 * Marks a correct multiple-choice answer with a green checkmark placed just left of that answer's
 * paragraph in the "TPAnswers" text box. Create draws the checkmark as a freeform shape and names
 * it CAI_ plus the 1-based position. It tags it with type "1" and then calls Position to place it.
 * Position either reapplies a user-saved size and offset from UserSettings or falls back to a
 * square the size of the answer font. GetSizePosition performs the inverse conversion, turning the
 * current shape into slide-relative fractions suitable for saving.
 */
using System;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using PelvoZo;
using ValvoTia;
using QualeNo.Utilities;
using ControlModule = QualeNo.ControlModule;

namespace QualeNo.SlideObjects.CorrectAnswerIndicator
{
    internal class CheckmarkIndicator : QualeNo.SlideObjects.CorrectAnswerIndicator.CorrectAnswerIndicator
    {
        internal CheckmarkIndicator(MultipleChoiceSlide myParent, Shape shape)
        {
            this.mcParent = myParent;
            this.parent = myParent;
            myShape = shape;

            // A name such as "CAI_2" gives index 1. A name without the "CAI_" prefix leaves index
            // at -1.
            if (shape.Name.StartsWith(CORRECT_SHAPE))
            {
                index = Convert.ToInt32(shape.Name.Replace(CORRECT_SHAPE, string.Empty)) - 1;
            }
        }

        /// <summary>
        /// Width and height are fractions of the master slide size. Top is stored as the offset
        /// from the paragraph's vertical middle, and left as the offset from the answer box's left
        /// edge, both divided by the master size. For example, with shape Top 130, paragraph
        /// BoundTop 100, height 40 and master height 540, the middle is 120, so top = 10 / 540.
        /// Returns null when there is no answer box.
        /// </summary>
        public PelvoZo.UserSettings.SizePosition GetSizePosition()
        {
            PelvoZo.UserSettings.SizePosition sp = new PelvoZo.UserSettings.SizePosition(CORRECT_SHAPE, myShape.Left / parent.PPSlide.Master.Width, myShape.Top / parent.PPSlide.Master.Height, myShape.Width / parent.PPSlide.Master.Width, myShape.Height / parent.PPSlide.Master.Height);
            Shape shapeAnswers = mcParent.FindShape("TPAnswers");
            if (shapeAnswers != null)
            {
                TextRange rgText = shapeAnswers.TextFrame.TextRange;
                if (index == 0)
                {
                    sp.top = ((myShape.Top - (int)(rgText.Paragraphs(index + 1, -1).BoundTop + (rgText.Paragraphs(index + 1, -1).BoundHeight / 2))));
                }
                else
                {
                    sp.top = ((myShape.Top - (int)(rgText.Paragraphs(index + 1, -1).BoundTop + (rgText.Paragraphs(index + 1, -1).BoundHeight / 2))));
                }
                sp.top = sp.top / parent.PPSlide.Master.Height;
                sp.left = ((myShape.Left - shapeAnswers.Left) / parent.PPSlide.Master.Width);
            }
            else
            {
                sp = null;
            }
            return sp;
        }

        /// <summary>
        /// Does nothing for index -1. The anchor is the answer paragraph's vertical middle,
        /// truncated to a whole point.
        /// </summary>
        public override void Position()
        {
            if (index == -1)
            {
                return;
            }

            Shape shapeAnswers = mcParent.FindShape("TPAnswers");
            int offset = -1;
            if(shapeAnswers != null)
            {
                TextRange rgText = shapeAnswers.TextFrame.TextRange;
                // Colour and line settings are reapplied on every call, so a repositioned
                // checkmark always regains its green fill and loses its outline.
                myShape.Fill.ForeColor.RGB = PPConvience.FixColor(0x00C800);
                myShape.Line.Visible = MsoTriState.msoFalse;

                PelvoZo.UserSettings.SizePosition sp = PelvoZo.UserSettings.GetCustomSizePosition(CORRECT_SHAPE);
                float top;
                if (index == 0)
                {
                    top = (int)(rgText.Paragraphs(index + 1, -1).BoundTop + (rgText.Paragraphs(index + 1, -1).BoundHeight / 2));
                }
                else
                {
                    top = (int)(rgText.Paragraphs(index + 1, -1).BoundTop + (rgText.Paragraphs(index + 1, -1).BoundHeight / 2));
                }
                // A saved size and position is the reverse of GetSizePosition, with fractions
                // scaled back by the master slide size and the offsets added to the same anchors.
                if (sp != null)
                {
                    myShape.Width = parent.PPSlide.Master.Width * sp.width;
                    myShape.Height = parent.PPSlide.Master.Height * sp.height;
                    myShape.Left = shapeAnswers.Left + parent.PPSlide.Master.Width * sp.left;
                    myShape.Top = top + parent.PPSlide.Master.Height * sp.top;
                }
                else
                {
                    // Default layout is a square whose side equals the font size. For example,
                    // with font 20 and answer box left 100, the checkmark is 20×20 at left 84, and
                    // its top is the paragraph middle minus 10, since offset / 2 is integer
                    // division.
                    offset = (int)rgText.Font.Size;
                    myShape.Height = offset; myShape.Width = offset;
                    myShape.Left = (float)(shapeAnswers.Left - offset * 0.8);
                    myShape.Top = top - offset / 2;
                }
            }
        }

        /// <summary>
        /// Returns null when the slide has no "TPAnswers" shape.
        /// </summary>
        public static CheckmarkIndicator Create(MultipleChoiceSlide myParent, int position)
        {
            RemoveLegacy(myParent);
            CheckmarkIndicator retVal = null;
            CorrectAnswerIndicator.Delete(myParent, position);
            int iSize = -1;
            Shape shapeCAI;

            Shape shapeQuestions = myParent.FindShape("TPAnswers");
            if (shapeQuestions != null)
            {
                iSize = (int)shapeQuestions.TextFrame.TextRange.Font.Size;

                // The node coordinates only set the outline's proportions. The shape is rotated,
                // resized to the font size and moved by Position right after.
                FreeformBuilder freeforms = myParent.PPSlide.Shapes.BuildFreeform(MsoEditingType.msoEditingCorner, -48, -426);
                freeforms.AddNodes(MsoSegmentType.msoSegmentLine, MsoEditingType.msoEditingAuto, -30, -468);
                freeforms.AddNodes(MsoSegmentType.msoSegmentLine, MsoEditingType.msoEditingAuto, -78, -510);
                freeforms.AddNodes(MsoSegmentType.msoSegmentLine, MsoEditingType.msoEditingAuto, -150, -396);
                freeforms.AddNodes(MsoSegmentType.msoSegmentLine, MsoEditingType.msoEditingAuto, -150, -372);
                freeforms.AddNodes(MsoSegmentType.msoSegmentLine, MsoEditingType.msoEditingAuto, -72, -468);
                freeforms.AddNodes(MsoSegmentType.msoSegmentLine, MsoEditingType.msoEditingAuto, -48, -426);

                shapeCAI = freeforms.ConvertToShape();
                shapeCAI.Name = CORRECT_SHAPE + (position + 1).ToString();
                shapeCAI.Rotation = 180;
                shapeCAI.Height = iSize; shapeCAI.Width = iSize;
                shapeCAI.Fill.ForeColor.RGB = PPConvience.FixColor(0x00C800);
                shapeCAI.Line.Visible = MsoTriState.msoFalse;
                shapeCAI.Tags.Add(IsCAITag, "True");
                // Type "1" is the value Load maps back to CheckmarkIndicator.
                shapeCAI.Tags.Add(IndicatorTypeTag, "1");
                shapeCAI.ZOrder(MsoZOrderCmd.msoBringToFront);
                retVal = new CheckmarkIndicator(myParent, shapeCAI);
                retVal.Position();
                retVal.AddAppearAnimation(MsoAnimEffect.msoAnimEffectAppear, false);
            }
            return retVal;
        }
    }
}
