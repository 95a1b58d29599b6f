/*
 * Base class for objects that wrap one named PowerPoint shape on a slide, with helpers for the
 * slide's animation timeline and for painting rendered text into a shape's fill. Each
 * Add...Animation method appends an effect to the end of the main sequence and then calls the
 * subclass's PositionAnimationEffect to move it, so subclasses decide the ordering. The Find...
 * methods scan the main sequence in order to locate reference effects for those moves. Subclass
 * constructors set parent and myShape, which the instance helpers rely on. The static text-image
 * helpers draw text into a temporary PNG with System.Drawing, set it as a picture fill and delete
 * the file.
 */
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Linq;
using System.Timers;
using QualeNo.Utilities;
using Microsoft.Office.Core;
using Tasks = System.Threading.Tasks;
using System.Windows.Forms;
using System.Drawing.Imaging;
using Font = System.Drawing.Font;

namespace QualeNo.SlideObjects
{
    /// <summary>
    /// Base class for slide objects
    /// </summary>
    abstract class TWSlideObject
    {
        /// <summary>
        /// Slide that owns the shape; its PPSlide supplies the timeline that every animation helper
        /// reads.
        /// </summary>
        protected TWASlide parent;
        /// <summary>
        /// Wrapped shape; effects are matched to this object by comparing their shape against it.
        /// </summary>
        protected Shape myShape;

        #region abstract methods
        /// <summary>
        /// Receives each newly appended effect; implementations move it to its proper place in the
        /// sequence.
        /// </summary>
        public abstract void PositionAnimationEffect(Effect myEffect);
        #endregion

        #region Properties
        /// <summary>
        /// Releases the COM reference to the wrapped shape through the shared helper; the shape
        /// itself stays on the slide.
        /// </summary>
        public void Dispose()
        {
            if (myShape != null)
            {
                Utilities.Common.ReleaseCOMObjects(myShape);
            }
        }

        public Shape Shape
        {
            get { return myShape; }
        }

        #endregion
        /*
         * Class Methods
         */
        public static void Delete(TWASlide myParent, string ShapeName)
        {
            // Does nothing when no shape with that name is on the slide.
            Shape shape = null;
            shape = myParent.FindShape(ShapeName);
            if (shape != null)
            {
                shape.Delete();
            }
        }

        /// <summary>
        /// Geometry is stored as fractions of the slide master's size, so a shape at left 96 on a
        /// 960-point-wide master records 0.1.
        /// </summary>
        public static PelvoZo.UserSettings.SizePosition GetSizePosition(Shape shape, Slide slide)
        {
            return new PelvoZo.UserSettings.SizePosition(shape.Name, shape.Left / (float)slide.Master.Width, shape.Top / (float)slide.Master.Height, shape.Width / (float)slide.Master.Width, shape.Height / (float)slide.Master.Height);
        }

        public void AddAppearAnimation(MsoAnimEffect effectType = MsoAnimEffect.msoAnimEffectAppear, bool requireClick = false)
        {
            Sequence sequence = parent.PPSlide.TimeLine.MainSequence;
            Effect effect = null;
            // Appended at the end of the main sequence (index -1) with an on-click trigger, then
            // switched to with-previous unless a click is required.
            effect = sequence.AddEffect(myShape, effectType, MsoAnimateByLevel.msoAnimateLevelNone, MsoAnimTriggerType.msoAnimTriggerOnPageClick, -1);
            if (!requireClick)
            {
                effect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerWithPrevious;
            }
            else
            {
                effect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerOnPageClick;
            }

            // Lets the subclass move the effect; without this call the effect would stay last.
            PositionAnimationEffect(effect);
        }

        public void AddToggleAnimation(MsoAnimEffect effectType = MsoAnimEffect.msoAnimEffectWave)
        {
            // Creates a new interactive sequence whose bold-flash effect fires when the shape
            // itself is clicked and lasts one second.
            Effect effect = parent.PPSlide.TimeLine.InteractiveSequences.Add(-1).AddEffect(myShape, MsoAnimEffect.msoAnimEffectBoldFlash, MsoAnimateByLevel.msoAnimateLevelNone, MsoAnimTriggerType.msoAnimTriggerOnShapeClick, -1);
            effect.Timing.TriggerShape = myShape;
            effect.Timing.Duration = 1.0f;
        }

        public void ClearAnimations()
        {
            Effect effect = null;
            int index = 1;
            // Count is re-read on each pass, and the index is not advanced after a deletion
            // because deleting shifts the following effects down one place; indices are 1-based.
            while (index <= parent.PPSlide.TimeLine.MainSequence.Count)
            {
                effect = parent.PPSlide.TimeLine.MainSequence[index];
                if (effect.Shape == myShape)
                {
                    effect.Delete();
                }
                else
                {
                    index++;
                }
            }
        }

        public virtual void SetAnimations()
        {

        }

        public void AddDisppearAnimation(MsoAnimEffect effectType = MsoAnimEffect.msoAnimEffectAppear, bool requireClick = false)
        {
            Sequence sequence = parent.PPSlide.TimeLine.MainSequence;
            Effect effect = null;
            effect = sequence.AddEffect(myShape, effectType, MsoAnimateByLevel.msoAnimateLevelNone, MsoAnimTriggerType.msoAnimTriggerOnPageClick, -1);
            // Marking the effect as an exit turns the chosen effect type into a disappearance.
            effect.Exit = MsoTriState.msoTrue;
            if (!requireClick)
            {
                effect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerWithPrevious;
            }
            else
            {
                effect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerOnPageClick;
            }

            PositionAnimationEffect(effect);
        }

        public void AddHideAnimation()
        {
            Sequence sequence = parent.PPSlide.TimeLine.MainSequence;
            Effect effect = null;
            effect = sequence.AddEffect(myShape, MsoAnimEffect.msoAnimEffectTransparency, MsoAnimateByLevel.msoAnimateLevelNone, MsoAnimTriggerType.msoAnimTriggerOnPageClick, -1);
            // Runs after the previous effect finishes.
            effect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious;
            foreach (AnimationBehavior animationBehavior in effect.Behaviors)
            {
                // Setting the opacity target of the set behaviour to 0 leaves the shape fully
                // transparent.
                if (animationBehavior.Type == MsoAnimType.msoAnimTypeSet && animationBehavior.SetEffect.Property == MsoAnimProperty.msoAnimOpacity)
                {
                    animationBehavior.SetEffect.To = "0";
                }
            }


            PositionAnimationEffect(effect);
        }

        /// <summary>
        /// Walks the main sequence in order and returns the first effect whose shape name matches.
        /// Entrance effects are checked against appearList and exit effects against disappearList,
        /// and a null list skips that kind. The entry "CAI" matches any name starting with it,
        /// while every other entry, including "CAI_", must match exactly. Effects without a shape
        /// are skipped, and null is returned when nothing matches.
        /// </summary>
        internal Microsoft.Office.Interop.PowerPoint.Effect FindFirstEffectOf(List<string> appearList, List<string> disappearList)
        {
            Microsoft.Office.Interop.PowerPoint.Effect result = null;
            List<string> toCheck = null;
            // find the first such possible effect on the slide
            foreach (Microsoft.Office.Interop.PowerPoint.Effect myEffect in parent.PPSlide.TimeLine.MainSequence)
            {
                if (myEffect.Shape != null)
                {
                    if (myEffect.Exit == MsoTriState.msoFalse)
                    {
                        toCheck = appearList;
                    }
                    else
                    {
                        toCheck = disappearList;
                    }
                    if (toCheck != null)
                    {
                        foreach (var name in toCheck)
                        {
                            if (name == "CAI")
                            {
                                if (myEffect.Shape.Name.StartsWith(name))
                                {
                                    result = myEffect;
                                }
                            }
                            else
                            {
                                if (myEffect.Shape.Name == name)
                                {
                                    result = myEffect;
                                }
                            }
                        }
                    }
                }
                if (result != null) break;
            }
            return result;
        }

        /// <summary>
        /// Matches by shape name and exit state, with "CAI" matched as a prefix. When last is false
        /// the first match is returned; when last is true the scan runs to the end and the final
        /// match wins.
        /// </summary>
        internal Microsoft.Office.Interop.PowerPoint.Effect FindEffect(string findShapeName, MsoTriState isExit, bool last = false)
        {
            Microsoft.Office.Interop.PowerPoint.Effect result = null;
            foreach (Microsoft.Office.Interop.PowerPoint.Effect myEffect in parent.PPSlide.TimeLine.MainSequence)
            {
                if (myEffect.Shape != null)
                {
                    if (myEffect.Exit == isExit)
                    {
                        if (findShapeName == "CAI")
                        {
                            if (myEffect.Shape.Name.StartsWith(findShapeName))
                            {
                                result = myEffect;
                            }
                        }
                        else
                        {
                            if (myEffect.Shape.Name == findShapeName)
                            {
                                result = myEffect;
                            }
                        }
                    }
                }
                if (result != null && !last) break;
            }
            return result;
        }

        /// <summary>
        /// Same first-or-last rule as FindEffect, but it matches effects on this object's own
        /// shape.
        /// </summary>
        internal Microsoft.Office.Interop.PowerPoint.Effect FindEffectForShape(MsoTriState isExit, bool last = false)
        {
            Microsoft.Office.Interop.PowerPoint.Effect result = null;
            foreach (Microsoft.Office.Interop.PowerPoint.Effect myEffect in parent.PPSlide.TimeLine.MainSequence)
            {
                if (myEffect.Shape == myShape)
                {
                    if (myEffect.Exit == isExit)
                    {
                        result = myEffect;
                    }
                }
                if (result != null && !last) break;
            }
            return result;
        }

        /// <summary>
        /// Finds the first effect matching the name and exit state as FindEffect does, then extends
        /// through following effects triggered with or after the previous one and returns the last
        /// of that chain. For [match on click, B with previous, C after previous, D on click] it
        /// returns C. It returns the match itself when the next effect is on click.
        /// </summary>
        internal Microsoft.Office.Interop.PowerPoint.Effect FindLastEffectWith(string findShapeName, MsoTriState isExit)
        {
            Microsoft.Office.Interop.PowerPoint.Effect result = null;
            foreach (Microsoft.Office.Interop.PowerPoint.Effect myEffect in parent.PPSlide.TimeLine.MainSequence)
            {
                if (result == null)
                {
                    if (myEffect.Shape != null)
                    {
                        if (myEffect.Exit == isExit)
                        {
                            if (findShapeName == "CAI")
                            {
                                if (myEffect.Shape.Name.StartsWith(findShapeName))
                                {
                                    result = myEffect;
                                }
                            }
                            else
                            {
                                if (myEffect.Shape.Name == findShapeName)
                                {
                                    result = myEffect;
                                }
                            }
                        }
                    }
                } else
                {
                    if (myEffect.Timing.TriggerType != MsoAnimTriggerType.msoAnimTriggerWithPrevious && myEffect.Timing.TriggerType != MsoAnimTriggerType.msoAnimTriggerAfterPrevious)
                    {
                        break;
                    } else
                    {
                        result = myEffect;
                    }
                }
            }
            return result;

        }


        /// <summary>
        /// Skips effects up to and including the one whose Index equals afterEffect's, then
        /// searches only later effects; here the prefix case is "CAI_" rather than "CAI". Returns
        /// null when afterEffect is not found or nothing later matches, and last picks the final
        /// match as in FindEffect.
        /// </summary>
        internal Microsoft.Office.Interop.PowerPoint.Effect FindEffectAfterEffect(string findShapeName, Microsoft.Office.Interop.PowerPoint.Effect afterEffect,  MsoTriState isExit, bool last = false)
        {
            Microsoft.Office.Interop.PowerPoint.Effect result = null;
            Boolean found = false;
            foreach (Microsoft.Office.Interop.PowerPoint.Effect myEffect in parent.PPSlide.TimeLine.MainSequence)
            {
                if (!found)
                {
                    if (afterEffect.Index == myEffect.Index)
                    {
                        found = true;
                    }
                } else
                {
                    if (myEffect.Shape != null)
                    {
                        if (myEffect.Exit == isExit)
                        {
                            if (findShapeName == "CAI_")
                            {
                                if (myEffect.Shape.Name.StartsWith("CAI_"))
                                {
                                    result = myEffect;
                                }
                            }
                            else
                            {
                                if (myEffect.Shape.Name == findShapeName)
                                {
                                    result = myEffect;
                                }
                            }
                        }
                    }
                    if (result != null && !last) break;
                }
            }
            return result;
        }



        internal static void WriteTextImageToShape(Shape shape, string text, float scale)
        {
            // For a group, the first member whose name contains "Text" supplies the font, colour
            // and size and receives the fill; otherwise the shape itself is used.
            if (shape.Type == MsoShapeType.msoGroup)
            {
                for (int i=1; i <=shape.GroupItems.Count; i++)
                {
                    if (shape.GroupItems[i].Name.Contains("Text"))
                    {
                        // found it! use that instead
                        shape = shape.GroupItems[i];
                        break;
                    }
                }
            }
            Font font = null;
            font = new Font(shape.TextEffect.FontName, shape.TextEffect.FontSize * scale, FontStyle.Bold);
            Color color = Color.FromArgb(PPConvience.FixColor(shape.TextFrame.TextRange.Font.Color.RGB));
            // font.Size is the size just requested, so factor comes to about 1.5 and the bitmap is
            // about 1.5 times the shape's size in points; a 200 by 50 shape gives roughly 300 by
            // 75 pixels.
            float factor = shape.TextEffect.FontSize * scale / font.Size * 1.5f;
            string filename = WriteTextToImage(text, font, color, (int)(shape.Width * factor), (int)(shape.Height * factor));
            shape.Fill.UserPicture(filename);
            // The temporary PNG is deleted once it has been loaded into the fill.
            System.IO.File.Delete(filename);
        }

        /// <summary>
        /// Works like the overload above, but takes the font size and the bitmap's pixel size
        /// directly instead of deriving them from the shape.
        /// </summary>
        internal static void WriteTextImageToShape(Shape shape, string text, float fontsize, Color color, int width, int height)
        {

            if (shape.Type == MsoShapeType.msoGroup)
            {
                for (int i = 1; i <= shape.GroupItems.Count; i++)
                {
                    if (shape.GroupItems[i].Name.Contains("Text"))
                    {
                        // found it! use that instead
                        shape = shape.GroupItems[i];
                        break;
                    }
                }
            }
            Font font = null;
            font = new Font(shape.TextEffect.FontName, fontsize, FontStyle.Bold);
            Color shapeColor = Color.FromArgb(PPConvience.FixColor(shape.TextFrame.TextRange.Font.Color.RGB));
            string filename = WriteTextToImage(text, font, shapeColor, width, height);
            shape.Fill.UserPicture(filename);
            System.IO.File.Delete(filename);
        }

        internal static void ClearImageOnShape(Shape shape)
        {
            // A solid fill replaces the picture fill set by WriteTextImageToShape.
            shape.Fill.Solid();
        }

        /// <summary>
        /// Draws the text centred both ways in a transparent 32-bit ARGB bitmap of the given pixel
        /// size at 96 DPI with anti-aliasing, saves it as a PNG to a new temporary file and returns
        /// the path; the caller deletes the file.
        /// </summary>
        internal static string WriteTextToImage(string text, Font myFont, Color color, int width, int height)
        {
            string tempFile = Utilities.Common.GetTempFileName("png");
            Bitmap image = new Bitmap(width, height, PixelFormat.Format32bppArgb);
            image.MakeTransparent();
            image.SetResolution(96, 96);
            Graphics g = Graphics.FromImage(image);
            StringFormat format = new StringFormat();
            format.Alignment = StringAlignment.Center;
            format.LineAlignment = StringAlignment.Center;
            g.TextRenderingHint = TextRenderingHint.AntiAlias;
            g.SmoothingMode = SmoothingMode.AntiAlias;
            g.InterpolationMode = InterpolationMode.HighQualityBicubic;
            g.PixelOffsetMode = PixelOffsetMode.HighQuality;
            g.DrawString(text, myFont, new SolidBrush(color), new RectangleF(0, 0, image.Width, image.Height), format);
            image.Save(tempFile, System.Drawing.Imaging.ImageFormat.Png);
            return tempFile;
        }

        /// <summary>
        /// Saves the image as a PNG to a new temporary file and returns its path; the caller is
        /// responsible for deleting it.
        /// </summary>
        internal static string WriteImageToFile(Image image)
        {
            string tempFile = Utilities.Common.GetTempFileName("png");
            image.Save(tempFile, System.Drawing.Imaging.ImageFormat.Png);
            return tempFile;
        }
    }
}
