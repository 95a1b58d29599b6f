/*
 * Wraps a grouped PowerPoint shape that pairs a hot-spot picture with a same-sized rectangle laid
 * over it, where response plots are drawn. Create renames the chosen picture, adds the unfilled
 * result rectangle at its bounds, groups the two under a fixed name and builds the reveal
 * animation, while Load finds that group again on a polling slide. The constructor recovers both
 * children from the group by name, so the renaming in Create must happen before any wrapper is
 * built. ShowPlots and Clear render an image and set it as the rectangle's picture fill, and
 * FetchImageData exports the underlying picture as JPEG bytes.
 */
using System;
using System.IO;
using System.Collections.Generic;

using NLog;
using Newtonsoft.Json;
using PP = Microsoft.Office.Interop.PowerPoint;

using ValvoTia;
using QualeNo.Slides;
using QualeNo.Utilities;
using ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;
using ValvoTia.Results;

using System.Drawing;
using TTChartEngine;
using System.Reflection;
using Microsoft.Office.Core;

namespace QualeNo.SlideObjects
{
    internal class HotSpotImage : TWSlideObject
    {
        /// <summary>
        /// Set by the constructor from the group child with the matching name; it stays null if the
        /// group has no such child.
        /// </summary>
        private PP.Shape imageShape;
        private PP.Shape resultShape;
        /// <summary>
        /// Shared by every instance and created on the first ShowPlots call; its point and area
        /// settings are overwritten on each call.
        /// </summary>
        private static TTChartGenerator chartGenerator;

        /// <summary>
        /// These names tie the group and its children together: the constructor, Load and
        /// HotSpotIndicator.Create all find shapes by these strings.
        /// </summary>
        internal const string IMAGE_SHAPE = "TWHotSpotImageShape";
        internal const string RESULT_SHAPE = "TWHotSpotResultShape";
        internal const string HOTSPOT_SHAPE = "TWHotSpotShape";

        private HotSpotImage(TWASlide myParent, PP.Shape shape)
        {
            parent = myParent;
            myShape = shape;

            // GroupItems is a one-based COM collection, so the loop runs from 1 to Count
            // inclusive.
            for (int i = 1; i <= myShape.GroupItems.Count; i++)
            {
                if (myShape.GroupItems[i].Name == IMAGE_SHAPE)
                    imageShape = myShape.GroupItems[i];
                else if (myShape.GroupItems[i].Name == RESULT_SHAPE)
                    resultShape = myShape.GroupItems[i];
            }
        }

        /// <summary>
        /// Returns null when the slide has no shape named HOTSPOT_SHAPE.
        /// </summary>
        public static HotSpotImage Load(PollingSlide myParent)
        {
            var shape = myParent.FindShape(HOTSPOT_SHAPE);
            if (shape != null)
                return new HotSpotImage(myParent, shape);
            else
                return null;
        }

        public static HotSpotImage Create(TWASlide myParent, PP.Shape baseShape)
        {
            // Deletes an existing hot-spot group through the base helper before a new one is
            // built.
            TWSlideObject.Delete(myParent, HOTSPOT_SHAPE);

            baseShape.Name = IMAGE_SHAPE;

            // The rectangle takes the picture's exact left, top, width and height, so plots drawn
            // into it line up with the image underneath.
            PP.Shape resultShape = baseShape.Parent.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle, 
                baseShape.Left, baseShape.Top, baseShape.Width, baseShape.Height);
            // No fill until results are drawn, so at first only the picture shows.
            resultShape.Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse;
            resultShape.Name = RESULT_SHAPE;

            // Selecting a range by name relies on both names being unique on the slide; the
            // rectangle and the picture become one group.
            var shape = myParent.PPSlide.Shapes.Range(new string[] { RESULT_SHAPE, IMAGE_SHAPE }).Group();
            shape.Name = HOTSPOT_SHAPE;
            shape.Visible = Microsoft.Office.Core.MsoTriState.msoFalse;
            shape.Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse;
            // Locking the aspect ratio keeps the picture and the result rectangle scaling together
            // when the group is resized.
            shape.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue;
            shape.Visible = Microsoft.Office.Core.MsoTriState.msoTrue;

            var hotSpotImage = new HotSpotImage(myParent, shape);
            hotSpotImage.SetAnimations();
            
            return hotSpotImage;
        }

        public override void SetAnimations()
        {
            // Old effects on the result rectangle are removed first, so repeated calls do not
            // stack duplicate effects.
            ClearResultAnimations();
            AddResultAnimation();
        }

        private void AddResultAnimation()
        {
            PP.Sequence seq = parent.PPSlide.TimeLine.MainSequence;
            PP.Effect resultFx = null;
            // For DURING_POLLING the rectangle gets a transparency effect whose set-opacity
            // behavior targets "0"; otherwise it gets a plain appear effect.
            if (((HotSpotSlide)parent).ResultDisplay == TWResultDisplay.DURING_POLLING)
            {
                resultFx = seq.AddEffect(resultShape, PP.MsoAnimEffect.msoAnimEffectTransparency,
                    PP.MsoAnimateByLevel.msoAnimateLevelNone, PP.MsoAnimTriggerType.msoAnimTriggerOnPageClick, -1);
                // After-previous timing means the effect runs as soon as the one before it ends,
                // with no extra click.
                resultFx.Timing.TriggerType = PP.MsoAnimTriggerType.msoAnimTriggerAfterPrevious;

                foreach (PP.AnimationBehavior behavior in resultFx.Behaviors)
                {
                    if (behavior.Type == PP.MsoAnimType.msoAnimTypeSet)
                    {
                        if (behavior.SetEffect.Property == PP.MsoAnimProperty.msoAnimOpacity)
                            behavior.SetEffect.To = "0";
                    }
                }
            }
            else
            {
                resultFx = seq.AddEffect(resultShape, PP.MsoAnimEffect.msoAnimEffectAppear, 
                    PP.MsoAnimateByLevel.msoAnimateLevelNone, PP.MsoAnimTriggerType.msoAnimTriggerOnPageClick, -1);
                resultFx.Timing.TriggerType = PP.MsoAnimTriggerType.msoAnimTriggerAfterPrevious;
            }
            // AddEffect with index -1 appends at the end; PositionAnimationEffect then moves it to
            // its proper place.
            PositionAnimationEffect(resultFx);
        }

        private void ClearResultAnimations()
        {
            PP.Effect anim = null;
            // The index only advances when nothing was deleted, because Delete shifts later
            // effects down one place; Count is read again on each pass.
            for (int i = 1; i <= parent.PPSlide.TimeLine.MainSequence.Count; )
            {
                anim = parent.PPSlide.TimeLine.MainSequence[i];

                if (anim.Shape == resultShape)
                    anim.Delete();
                else
                    i++;
            }
        }

        /// <summary>
        /// Transparency effects go to position 1. For AFTER_POLLING the effect moves after the one
        /// FindEffect returns for TPPolling; otherwise it follows the last TPPolling effect from
        /// FindLastEffectWith, and if that sits at index 1 a one-second delay is added. With no
        /// match the effect stays at the end of the sequence.
        /// </summary>
        public override void PositionAnimationEffect(PP.Effect myEffect)
        {
            PP.Effect match = null;
            var hspSlide = (HotSpotSlide)parent;

            if (myEffect.EffectType == PP.MsoAnimEffect.msoAnimEffectTransparency)
                myEffect.MoveTo(1);
            else
            {
                if (hspSlide.ResultDisplay == TWResultDisplay.AFTER_POLLING)
                    match = FindEffect("TPPolling", Microsoft.Office.Core.MsoTriState.msoTrue, false);
                else
                {
                    match = FindLastEffectWith("TPPolling", Microsoft.Office.Core.MsoTriState.msoFalse);
                    if ((match != null) && (match.Index == 1))
                        myEffect.Timing.TriggerDelayTime = 1.0f;
                }
            }
            if (match != null)
                myEffect.MoveAfter(match);
        }

        /// <summary>
        /// Calls Shape.Export late-bound through reflection with the JPG format, zero width and
        /// height arguments and scale-XY mode, then reads the written file back as bytes.
        /// </summary>
        public byte[] FetchImageData()
        {
            string tempFileName = Path.GetTempFileName() + ".jpg";
            object[] args = { tempFileName, PP.PpShapeFormat.ppShapeFormatJPG, 0, 0, PP.PpExportMode.ppScaleXY };

            imageShape.GetType().InvokeMember("Export", System.Reflection.BindingFlags.InvokeMethod,
                null, imageShape, args);

            return File.ReadAllBytes(tempFileName);
        }

        internal bool Clear()
        {
            // The blank image matches the rectangle's size in points, truncated to whole numbers;
            // it is saved as PNG, used as the fill, and the temporary file is removed. The method
            // always returns true.
            Image image = TTChartGenerator.GenerateBlankImage(new Size((int)resultShape.Width, (int)resultShape.Height));
            var tempFileName = Common.GetTempFileName("png");
            image.Save(tempFileName, System.Drawing.Imaging.ImageFormat.Png);
            resultShape.Fill.UserPicture(tempFileName);
            resultShape.Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue;

            File.Delete(tempFileName);

            return true;
        }

        public void ShowPlots(TWResults results, TWHotSpotQuestionModel question)
        {
            if (chartGenerator == null)
            {
                chartGenerator = new TTChartEngine.TTChartGenerator();
                chartGenerator.UsingScale = false;
            }

            // Both branches merge correct and incorrect points into otherPoints and clear the
            // separate lists, so every point is drawn the same way; they differ only in
            // correctAreas, which stays null until results are final.
            if (!results.FinalResults)
            {
                chartGenerator.correctAreas = null;
                chartGenerator.otherPoints = results.otherPoints;
                if (results.correctPoints != null)
                    chartGenerator.otherPoints.AddRange(results.correctPoints);
                if (results.incorrectPoints != null)
                    chartGenerator.otherPoints.AddRange(results.incorrectPoints);
                chartGenerator.correctPoints = null;
                chartGenerator.incorrectPoints = null;
            }
            else
            {
                // Final results add each shape rectangle of each area group from the question, so
                // the correct regions are drawn too.
                chartGenerator.correctAreas = new List<RectangleF>();
                foreach (var group in question.areas.group)
                {
                    foreach (var shape in group.shapes)
                        chartGenerator.correctAreas.Add(shape.RawRectangle);
                }
                chartGenerator.otherPoints = results.otherPoints;
                if (results.correctPoints != null)
                    chartGenerator.otherPoints.AddRange(results.correctPoints);
                if (results.incorrectPoints != null)
                    chartGenerator.otherPoints.AddRange(results.incorrectPoints);
                chartGenerator.correctPoints = null;
                chartGenerator.incorrectPoints = null;
            }

            // Renders at twice the rectangle's size, so a 300 by 200 point rectangle gives a 600
            // by 400 pixel image, which the picture fill then scales into the shape.
            Image image = chartGenerator.GenerateImage(null, new Size((int)resultShape.Width * 2, (int)resultShape.Height * 2), 
                TTChartGenerator.TTChartEngineType.HotSpot);
            
            string tempFileName = Path.GetTempFileName();
            image.Save(tempFileName + ".png", System.Drawing.Imaging.ImageFormat.Png);
            resultShape.Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue;
            resultShape.Fill.UserPicture(tempFileName + ".png");
        }
    }
}
