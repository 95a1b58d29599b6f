/*
 * Extends the WinForms check box so that, when CheckBoxStyle is anything other than None, it
 * paints its own glyph, hover effects and text instead of the system look. OnPaint reads
 * CheckBoxStyle to choose between the system path and the custom path, and setting the property
 * repaints at once. The mouse enter and leave overrides keep a hover flag that the custom path
 * reads to enlarge the font and icon and to draw a grey highlight. ScaleControl records the layout
 * scale, which GetPreferredSize uses to size the icon, while OnPaint derives its own scale from
 * the graphics DPI.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;

namespace RenriBex
{
    #region StandardCheckBox
    /// <summary>
    /// Display a standard or styled check box
    /// </summary>
    public class StandardCheckBox : CheckBox
    {
        #region Member Variables

        /// <summary>
        /// Determines whether to use our own drawing method or the windows method
        /// </summary>
        private LorvoniaCheckBoxStyle lorvoniaCheckBoxStyle;

        /// <summary>
        /// Determines if the cursor is over the control
        /// </summary>
        private bool mouseOver;

        /// <summary>
        /// Determine whether to scale our images and drawing attributes based on the resolution of the device
        /// </summary>
        private SizeF scaleFactor = new SizeF(1F, 1F);

        #endregion Member Variables

        #region Properties

        /// <summary>
        /// Determines whether to use our own drawing method or the windows method
        /// </summary>
        [Category("Appearance")]
        [Description("Lorvonia CheckBox default style")]
        [DefaultValue(LorvoniaCheckBoxStyle.None)]
        public LorvoniaCheckBoxStyle CheckBoxStyle
        {
            get { return this.lorvoniaCheckBoxStyle; }
            // Invalidate makes the new style take effect at the next paint, since OnPaint chooses
            // between system and custom drawing from this field.
            set { this.lorvoniaCheckBoxStyle = value; this.Invalidate(); }
        }
        #endregion Properties

        #region Overrides
        /// <summary>
        /// Monitor scale change events
        /// </summary>
        /// <param name="factor">Scale factor</param>
        /// <param name="specified">Bounds changed</param>
        protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
        {
            base.ScaleControl(factor, specified);
            // The stored factor is read only by GetPreferredSize, which uses it to fetch the
            // checked-box icon at the matching size.
            this.scaleFactor = factor;
        }

        /// <summary>
        /// Gets the preferred size of this checkbox
        /// </summary>
        /// <param name="proposedSize"></param>
        /// <returns></returns>
        public override Size GetPreferredSize(Size proposedSize)
        {
            Size size = base.GetPreferredSize(proposedSize);
            // With the system style the base size is returned unchanged. For custom styles, room
            // is added for the icon and the result is padded by 20%. For example, a base of 80x17
            // with a 16x16 icon becomes 96x17, then 115x20 after the (int) truncations.
            if (this.lorvoniaCheckBoxStyle != LorvoniaCheckBoxStyle.None)
            {
                Image image = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.checked_box, this.scaleFactor.Width);
                // If no icon comes back, only the 20% padding applies.
                if (image != null)
                {
                    size.Width += image.Width;
                    if (size.Height < image.Height)
                        size.Height = image.Height;
                }

                size.Height = (int)(size.Height * 1.2);
                size.Width = (int)(size.Width * 1.2);
            }
            return size;
        }

        /// <summary>
        /// Paint this control how we see it
        /// </summary>
        /// <param name="pevent"></param>
        protected override void OnPaint(PaintEventArgs pevent)
        {
            // Both scales are relative to 96 DPI, so at 144 DPI each is 1.5; imageScale multiplies
            // horizontal offsets and lookScale vertical ones.
            float imageScale = pevent.Graphics.DpiX / 96F;
            float lookScale = pevent.Graphics.DpiY / 96F;
            if (lorvoniaCheckBoxStyle == LorvoniaCheckBoxStyle.None)
            {
                base.OnPaint(pevent);

                //work around for an intermittent error
                if (this.CheckState == CheckState.Indeterminate)
                {
                    ContentAlignment alignment = this.CheckAlign;
                    // At 96 DPI the square is 9x9, starting one pixel right of the left padding
                    // and 4 pixels above the vertical centre (Height / 2 is integer division). The
                    // dash is 7x3, starting one pixel further right and 1 pixel above centre.
                    if (alignment == ContentAlignment.MiddleLeft)
                    {
                        //turn into a checkbox by slapping a square box on top of it
                        //box
                        pevent.Graphics.FillRectangle(new SolidBrush(this.BackColor),
                            this.Padding.Left + 1, ((this.Height / 2) - (4F * lookScale)), 9 * imageScale, 9 * lookScale);

                        //dash
                        pevent.Graphics.FillRectangle(new SolidBrush(this.ForeColor),
                            this.Padding.Left + (2 * imageScale), this.Height / 2 - (1F * lookScale), 7 * imageScale, 3 * lookScale);
                    }
                }
            }
            else
            {
                SolidBrush brush = null;
                SolidBrush foreBrush = new SolidBrush(this.ForeColor);
                // The custom path clears the whole surface first, so nothing from the system look
                // remains beneath the glyph and text.
                pevent.Graphics.Clear(this.BackColor);
                Rectangle rect = this.ClientRectangle;
                Rectangle textRect;

                // The state brush is grey when disabled, primary when checked and fore color
                // otherwise. Checked is also true for Indeterminate, so that state gets primary
                // too. This brush tints the icon and colors the focus rectangle, while the text
                // always uses foreBrush.
                if (!this.Enabled)
                {
                    brush = new SolidBrush(Branding.DarkGrey);
                }
                else if (this.Checked)
                {
                    brush = new SolidBrush(Branding.Primary);
                }
                else
                {
                    brush = new SolidBrush(this.ForeColor);
                }

                Font buttonFont = this.Font;

                // Hover enlarges the font by Branding.hoverMagnify only while the control is
                // enabled.
                if (this.mouseOver && this.Enabled)
                {
                    buttonFont = new Font(this.Font.FontFamily, (float)(this.Font.Size * Branding.hoverMagnify), this.Font.Style);
                }

                Image bitmapHover = null;
                Image bitmap = null;

                // A disabled control always shows the unchecked icon, whatever the check state.
                // Each icon is fetched at the DPI scale and tinted with the state brush color.
                if (!this.Enabled)
                {
                    bitmap = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.unchecked_box, imageScale), brush.Color);
                }
                else if (this.CheckState == CheckState.Checked)
                {
                    bitmap = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.checked_box, imageScale), brush.Color);
                }
                else if (this.CheckState == CheckState.Indeterminate)
                {
                    bitmap = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.indeterminate_box, imageScale), brush.Color);
                }
                else
                {
                    bitmap = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.unchecked_box, imageScale), brush.Color);
                }

                // On hover the icon is magnified by the same factor as the font. Otherwise both
                // variables refer to the same image, so the width differences used below become
                // zero.
                if (this.mouseOver && this.Enabled)
                {
                    bitmapHover = DrawingCommon.ScaleImage(ref bitmap, new SizeF((float)Branding.hoverMagnify, (float)Branding.hoverMagnify));
                }
                else
                {
                    bitmapHover = bitmap;
                }

                // Every relation falls through to one layout, with the icon on the left and the
                // text beyond it.
                switch (this.TextImageRelation)
                {
                    case TextImageRelation.ImageAboveText:
                    case TextImageRelation.ImageBeforeText:
                    case TextImageRelation.Overlay:
                    case TextImageRelation.TextAboveImage:
                    case TextImageRelation.TextBeforeImage:
                    default:
                        {
                            // The text starts at 6 scaled pixels plus twice the normal icon width
                            // minus the hovered width, so a larger hover icon moves the text left.
                            // At 96 DPI with a 16 pixel icon it starts at 22, or at 20 if hovering
                            // grows the icon to 18.
                            textRect = new Rectangle((int)(((6 * imageScale) + (bitmap.Width * 2 - bitmapHover.Width))),
                                (int)(2 * lookScale), this.Width - 8 - bitmapHover.Width, this.Height - (int)(4 * lookScale));
                            break;
                        }
                }

                // The grey highlight behind the icon is drawn whenever the cursor is over the
                // control, including when it is disabled. Its size comes from the plain unchecked
                // icon scaled to 90%.
                if (this.mouseOver)
                {
                    Image clearSpace = LorvoniaIcon.getIcon(LorvoniaIcon.LorvoniaIconEnum.unchecked_box, imageScale);
                    var circle = new RectangleF((3 * imageScale) +
                        (int)(bitmap.Width - bitmapHover.Width * 0.9F) / 2, (this.Height - bitmapHover.Height * 0.9f) / 2, (clearSpace.Width - 4) * 0.9f, clearSpace.Height * 0.9f);
                    pevent.Graphics.FillRectangle(new SolidBrush(Color.LightGray), circle);
                }

                // The icon is placed 3 scaled pixels from the left and shifted back by half the
                // extra hover width, so an enlarged icon stays centred on the normal position.
                // Vertically it is centred in the control.
                pevent.Graphics.DrawImage(bitmapHover, (3 * imageScale) +
                        (bitmap.Width - bitmapHover.Width) / 2, (this.Height - bitmapHover.Height) / 2);

                pevent.Graphics.DrawString(this.Text, buttonFont, foreBrush, textRect, Branding.ImageButtonStringFormat);

                // The focus rectangle is inset one scaled pixel at the top left, made 4 scaled
                // pixels smaller, and drawn in the state color.
                if (this.Focused)
                {
                    rect = new Rectangle(rect.Left + (int)(1 * imageScale), rect.Top + (int)(1 * lookScale),
                        rect.Width - (int)(4 * imageScale), rect.Height - (int)(4 * lookScale));
                    ControlPaint.DrawFocusRectangle(pevent.Graphics, rect, brush.Color, Color.Black);
                }
            }
        }
        #endregion Overrides

        #region Screen Events

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            // Only the flag is set here; it changes the drawing at the next paint.
            this.mouseOver = true;
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            this.mouseOver = false;
        }

        #endregion Screen Events
    }
    #endregion StandardCheckBox
}
