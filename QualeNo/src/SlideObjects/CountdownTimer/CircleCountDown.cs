/*
 * Builds and restores the visible countdown: a grouped oval and a centred text box, together named
 * "TPCountdown". Create deletes any earlier countdown on the slide, builds the two shapes and
 * groups them by name. It sizes the group from a base shape, from saved user fractions or from a
 * bottom-left default, then tags it with its type and seconds and draws the starting number. Load
 * finds an existing group and its text child and reads the seconds back from the tag. Recreate
 * rebuilds the group in place by passing the old group to Create as the base shape, which keeps
 * its bounds and seconds.
 */
using Microsoft.Office.Interop.PowerPoint;
using PelvoZo;
using Microsoft.Office.Core;
using QualeNo.Utilities;
using ControlModule = QualeNo.ControlModule;

namespace QualeNo.SlideObjects.CountdownTimer
{
    internal class CircleCountDown : TWCountdown
    {
        //private constructor only called by Create and Load
        private CircleCountDown(TWASlide myParent, Shape shape, Shape myTextShape)
        {
            myShape = shape;
            this.parent = myParent;
            this.textShape = myTextShape;
        }

        /// <summary>
        /// Returns null when the group or its "CountdownText" child is missing. int.Parse throws if
        /// the seconds tag is missing or not a number.
        /// </summary>
        public static CircleCountDown Load(PollingSlide myParent)
        {
            Shape mainShape = myParent.FindShape(COUNTDOWN_SHAPE);
            if (mainShape != null)
            {
                for (int i = 1; i <= mainShape.GroupItems.Count; i++)
                {
                    if (mainShape.GroupItems[i].Name == COUNTDOWN_TEXT_SHAPE)
                    {
                        return new CircleCountDown(myParent, mainShape, mainShape.GroupItems[i])
                        {
                            countdownTime = int.Parse(mainShape.Tags[COUNTDOWN_SECONDS])
                        };
                    }
                }
            }
            return null;
        }

        public static CircleCountDown Create(TWASlide myParent, Shape baseShape = null)
        {
            TWSlideObject.Delete(myParent, COUNTDOWN_SHAPE);
            // The shapes are created off-slide at -1000 and moved into place only after they are
            // fully styled.
            Shape circleShape = myParent.PPSlide.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeOval, -1000, -1000, 66, 66);
            circleShape.Name = "TWInternalCountdownShape";
            circleShape.Fill.ForeColor.SchemeColor = Microsoft.Office.Interop.PowerPoint.PpColorSchemeIndex.ppFill;
            circleShape.Fill.BackColor.SchemeColor = Microsoft.Office.Interop.PowerPoint.PpColorSchemeIndex.ppFill;
            circleShape.Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse;
            circleShape.Top = 475; circleShape.Left = 655;

            Shape textShape = myParent.PPSlide.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, -1000, -1000, 200, 50);
            textShape.Name = COUNTDOWN_TEXT_SHAPE;
            textShape.TextFrame.TextRange.ParagraphFormat.Bullet.Type = Microsoft.Office.Interop.PowerPoint.PpBulletType.ppBulletNone;
            textShape.TextFrame.AutoSize = Microsoft.Office.Interop.PowerPoint.PpAutoSize.ppAutoSizeNone;
            textShape.TextFrame.TextRange.Paragraphs(1, 1).ParagraphFormat.Alignment = Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment.ppAlignCenter;
            textShape.TextFrame.TextRange.Font.Name = "Segoe UI";
            textShape.TextFrame.TextRange.Font.Bold = Microsoft.Office.Core.MsoTriState.msoTrue;
            textShape.TextFrame.TextRange.Font.Color.SchemeColor = Microsoft.Office.Interop.PowerPoint.PpColorSchemeIndex.ppForeground;
            textShape.TextFrame.TextRange.Font.Size = 20;
            textShape.TextFrame.TextRange.Text = "";
            textShape.Height = 66; textShape.Width = 66;
            textShape.Top = 475; textShape.Left = 655;
            textShape.TextFrame.VerticalAnchor = Microsoft.Office.Core.MsoVerticalAnchor.msoAnchorMiddle;
            textShape.TextFrame.HorizontalAnchor = Microsoft.Office.Core.MsoHorizontalAnchor.msoAnchorCenter;

            // Range selects the shapes by name, so these names must be unique on the slide when
            // grouping. Recreate renames the old group's children beforehand for that reason.
            Shape compositeCircleCountdown = myParent.PPSlide.Shapes.Range(new[] { COUNTDOWN_TEXT_SHAPE, "TWInternalCountdownShape" }).Group();
            compositeCircleCountdown.Name = COUNTDOWN_SHAPE;
            // The group stays hidden while it is being resized and moved, and is shown once it is
            // in place.
            compositeCircleCountdown.Visible = Microsoft.Office.Core.MsoTriState.msoFalse;
            if (baseShape != null)
            {
                // Used by Recreate: the new group takes over the old one's bounds.
                compositeCircleCountdown.Left = baseShape.Left;
                compositeCircleCountdown.Top = baseShape.Top;
                compositeCircleCountdown.Width = baseShape.Width;
                compositeCircleCountdown.Height = baseShape.Height;
            }
            else
            {
                UserSettings.SizePosition sizePosition = UserSettings.GetCustomSizePosition(COUNTDOWN_SHAPE);
                if(sizePosition != null)
                {
                    // Saved values are fractions of the master slide size, so they scale to any
                    // slide size.
                    compositeCircleCountdown.Left = myParent.PPSlide.Master.Width * sizePosition.left;
                    compositeCircleCountdown.Top = myParent.PPSlide.Master.Height * sizePosition.top;
                    compositeCircleCountdown.Width = myParent.PPSlide.Master.Width * sizePosition.width;
                    compositeCircleCountdown.Height = myParent.PPSlide.Master.Height * sizePosition.height;
                }else // Default size and position
                {
                    // The default places the group 10 points from the bottom and left edges of the
                    // slide.
                    compositeCircleCountdown.Top = ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideHeight - compositeCircleCountdown.Height - 10;
                    compositeCircleCountdown.Left = 10;
                }

            }
            // Locking the aspect ratio keeps the circle round when the user resizes the group.
            compositeCircleCountdown.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue;
            compositeCircleCountdown.Visible = Microsoft.Office.Core.MsoTriState.msoTrue;
            compositeCircleCountdown.Tags.Add(COUNTDOWN_TYPE, "0");
            // The seconds are copied from the base shape when one is given, so a rebuilt countdown
            // keeps its time; otherwise the user's default time is used.
            compositeCircleCountdown.Tags.Add(COUNTDOWN_SECONDS, baseShape != null ? baseShape.Tags[COUNTDOWN_SECONDS] : PelvoZo.UserSettings.CountdownTime.ToString());
            // The scale is the text box width divided by 66. A 132-point-wide box draws the text
            // at scale 2.
            TWSlideObject.WriteTextImageToShape(textShape, myParent.PollingSlide.CountdownTime.ToString(), textShape.Width / DEFAULT_WIDTH);
            CircleCountDown retVal = new CircleCountDown(myParent, compositeCircleCountdown, textShape);
            retVal.SetAnimations();

            Effect myEffect = retVal.FindEffect(TWCountdown.COUNTDOWN_SHAPE, Microsoft.Office.Core.MsoTriState.msoFalse, false);
            if (myEffect != null)
            {
                // With auto-start on, the countdown's entry effect runs after the previous effect
                // instead of waiting for a click.
                myEffect.Timing.TriggerType = PelvoZo.UserSettings.AutoStartCountdown ? Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerAfterPrevious : Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerOnPageClick;
            }
            return retVal;
        }

        /// <summary>
        /// The old group and its children are renamed first so that Create's delete-by-name and its
        /// Range-by-name lookup only ever see the new shapes. The old group is deleted after its
        /// bounds and tags have been copied.
        /// </summary>
        internal override void Recreate()
        {
            Shape oldShape = this.myShape;
            oldShape.Name = "OldShape";
            foreach(Microsoft.Office.Interop.PowerPoint.Shape subShapes in oldShape.GroupItems)
            {
                subShapes.Name = System.Guid.NewGuid().ToString();
            }
            CircleCountDown newCountdown = Create(this.parent, oldShape);
            myShape = newCountdown.myShape;
            textShape = newCountdown.textShape;
            oldShape.Delete();
        }
    }
}
