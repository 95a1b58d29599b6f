/*
 * A Button that draws itself in a branded look when custom drawing is on. That happens when
 * Branding.UseNewUI is set and a ButtonStyle other than None is chosen, or when ForceCustomDrawing
 * is true; otherwise it paints as a plain Button. In custom mode, GetPreferredSize grows the base
 * size to make room for the icon and a margin. OnPaint fills the body according to the style, then
 * draws the text, the icon or both, laid out by TextImageRelation, and a focus rectangle. The
 * hover flag set by the mouse handlers switches colors and enlarges the font and icon by
 * Branding.hoverMagnify. A ContextMenuStrip, when set, replaces the normal Click.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;

namespace RenriBex
{
    /// <summary>
    /// Basic Button that follows the product branding. Can have standard .NET button styles or one of the branded styles.
    /// </summary>
    public class StandardButton : Button
    {
        /// <summary>
        /// With None and ForceCustomDrawing off, all painting is left to the base Button.
        /// </summary>
        protected LorvoniaButtonStyle lorvoniaButtonStyle = LorvoniaButtonStyle.None;
        protected LorvoniaIcon.LorvoniaIconEnum lorvoniaIcon = LorvoniaIcon.LorvoniaIconEnum.None;

        /// <summary>
        /// Set while the pointer is over the button. OnPaint uses it for hover colors and for the
        /// enlarged font and icon.
        /// </summary>
        protected bool mouseOver = false;

        /// <summary>
        /// When false, the custom body is inset by Padding as well as by one pixel on each side.
        /// </summary>
        protected bool includePadding = false;
		
		protected bool forceCustomDrawing = false;

        /// <summary>
        /// Used on hover for the text of styles other than Dark and Light, and passed to
        /// DarkenImage for an icon drawn without text.
        /// </summary>
        protected Color hoverColor = Branding.DeepPrimary;

        /// <summary>
        /// Holds the last factor given to ScaleControl and stays 1,1 until that runs.
        /// GetPreferredSize sizes icons with it, while OnPaint uses the Graphics DPI instead.
        /// </summary>
        protected SizeF scaleFactor = new SizeF(1f, 1f);

        /// <summary>
        /// Extra gap, in 96-DPI pixels, between the icon and the text in side-by-side layouts;
        /// GetPreferredSize also adds it to the width of the stacked layout.
        /// </summary>
        protected int imageBuffer = 5;

        /// <summary>
        /// Creates a new default StandardButton
        /// </summary>
        public StandardButton()
        {
            // Double buffering keeps the full clear-and-redraw in OnPaint from flickering.
            this.DoubleBuffered = true;
        }

        #region Visual Properties

        /// <summary>
        /// Style of button.
        /// </summary>
        [Category("Appearance"), Description("Northwind Button default style"), DefaultValue(LorvoniaButtonStyle.None)]
        public LorvoniaButtonStyle ButtonStyle
        {
            get { return lorvoniaButtonStyle; }
            set
            {
                // Changing the style can also switch between base and custom painting, since
                // UseCustomDrawing depends on it.
                lorvoniaButtonStyle = value;
                Invalidate();
            }
        }

        /// <summary>
        /// Color to switch to on hover.
        /// </summary>
        [Category("Appearance"), Description("Color the image and font will take when the control is hovered over.")]
        public Color HoverColor
        {
            get { return hoverColor; }
            set
            {
                hoverColor = value;
                Invalidate();
            }
        }

        /// <summary>
        /// Include Control Padding being drawing
        /// </summary>
        [Category("Appearance"), Description("Padding will be included in button drawing."), DefaultValue(false)]
        public bool IncludePadding
        {
            get
            {
                return includePadding;
            }
            set
            {
                includePadding = value;
                Invalidate();
            }
        }

        /// <summary>
        /// Always use custom drawn button. Does not use the new UI setting if true
        /// </summary>
        [Category("Appearance"), Description("Ignore state of UseNewUI and always use custom drawing."), DefaultValue(false)]
        public bool ForceCustomDrawing
        {
            get
            {
                return forceCustomDrawing;
            }
            set
            {
                // Forcing custom drawing with style None runs OnPaint's borderless branch, which
                // draws no body and uses Primary for the text.
                forceCustomDrawing = value;
                Invalidate();
            }
        }

        /// <summary>
        /// Icon to use for button.
        /// </summary>
        [Category("Appearance"), Description("Northwind Icon to use for this button.")]
        public LorvoniaIcon.LorvoniaIconEnum Icon
        {
            get { return lorvoniaIcon; }
            set
            {
                lorvoniaIcon = value;
                // Any Image set through the base property is cleared, so only the icon is drawn.
                Image = null;
                Invalidate();
            }
        }

        #endregion

        #region ScaleControl

        protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
        {
            base.ScaleControl(factor, specified);

            // Keeps only the latest factor; each call replaces the previous one rather than
            // multiplying it.
            scaleFactor = factor;
        }

        #endregion

        #region OnClick

        protected override void OnClick(EventArgs e)
        {
            // With a ContextMenuStrip, the click opens the menu at the button's lower-left corner
            // and the Click event is not raised.
            if (ContextMenuStrip != null)
            {
                ContextMenuStrip.Show(this, new Point(0, this.Height));
            }
            else
            {
                base.OnClick(e);
            }
        }

        #endregion

        #region GetPreferredSize

		/// <summary>
		/// Gets value indicating if the button is using custom drawing if needed.
		/// </summary>
		private bool UseCustomDrawing
		{
			// Both GetPreferredSize and OnPaint check this, so sizing and painting switch modes
			// together.
			get { return (Branding.UseNewUI && (lorvoniaButtonStyle != LorvoniaButtonStyle.None)) || forceCustomDrawing; }
		}

        public override Size GetPreferredSize(Size proposedSize)
        {
            // Starts from the base Button size for the text and adds room for the icon only in
            // custom mode.
            Size retVal = base.GetPreferredSize(proposedSize);
			
            if (UseCustomDrawing)
            {
                Image icImage = null;
                if (lorvoniaIcon != LorvoniaIcon.LorvoniaIconEnum.None)
                {
                    // The icon is sized by scaleFactor from ScaleControl, not by the DPI used when
                    // painting.
                    icImage = LorvoniaIcon.getIcon(lorvoniaIcon, scaleFactor.Width);
                }

                // Stacked layout: the height adds the icon and the width is at least the icon's,
                // then both grow by 20% and the width also gains the scaled imageBuffer. Example
                // at factor 1: a base of 60x23 with a 32x32 icon gives 55 high, then a width of
                // 60*1.2+5 = 77 and a height of 55*1.2 = 66.
                if (icImage != null && TextImageRelation == TextImageRelation.ImageAboveText)
                {
                    retVal.Height += icImage.Height;
                    if (retVal.Width < icImage.Width)
                    {
                        retVal.Width = icImage.Width;
                    }
                    retVal.Width = (int)((retVal.Width * 1.2) + (imageBuffer * scaleFactor.Width));
                    retVal.Height = (int)(retVal.Height * 1.2);
                }
                else
                {

                    // Side-by-side layout: the width adds the icon plus 8 scaled pixels, the
                    // height is raised to at least the icon plus 6, then both grow by 20%. Example
                    // at factor 1: 60x23 with a 16x16 icon gives 84 wide and stays 23 high (22 is
                    // smaller), then 100x27. With no icon, 60x23 becomes 72x27.
                    if (icImage != null)
                    {
                        retVal.Width += icImage.Width + (int)(8 * scaleFactor.Width);
                        if (retVal.Height < icImage.Height + (6 * scaleFactor.Height))
                        {
                            retVal.Height = icImage.Height + (int)(6 * scaleFactor.Height);
                        }
                    }

                    retVal.Height = (int)(retVal.Height * 1.2);
                    retVal.Width = (int)(retVal.Width * 1.2);

                }
            }
            return retVal;
        }

        #endregion

        #region OnPaint

        protected override void OnPaint(PaintEventArgs pevent)
        {
            if (!UseCustomDrawing)
            {
                base.OnPaint(pevent);
                return;
            }

            // Corner radius in 96-DPI pixels, scaled by the horizontal DPI factor; at 120 DPI it
            // becomes 10.
            const int RADIUS = 8;
            Rectangle rect, textRect;
            float dpiScaleX = pevent.Graphics.DpiX / 96;
            float dpiScaleY = pevent.Graphics.DpiY / 96;
            int radius = (int)(RADIUS * dpiScaleX);

            pevent.Graphics.SmoothingMode = SmoothingMode.AntiAlias;

            //Surface clear is necessary for some reason.
            pevent.Graphics.Clear(this.BackColor);

            // The body is inset one pixel on each side, and also by Padding unless IncludePadding
            // is set. Example: 100x30 with Padding 3 gives a body at (4,4) sized 92x22.
            if (!includePadding)
            {
                rect = new Rectangle(this.ClientRectangle.Left + 1 + this.Padding.Left,
                this.ClientRectangle.Top + 1 + this.Padding.Top,
                this.ClientRectangle.Width - 2 - this.Padding.Left - this.Padding.Right,
                this.ClientRectangle.Height - 2 - this.Padding.Top - this.Padding.Bottom);
            }
            else
            {
                rect = new Rectangle(this.ClientRectangle.Left + 1, this.ClientRectangle.Top + 1,
                this.ClientRectangle.Width - 2,
                this.ClientRectangle.Height - 2);
            }

            SolidBrush textBrush;
            // Dark: filled and outlined in one color, which is deeper on hover and grey when
            // disabled, with white text.
            if (lorvoniaButtonStyle == LorvoniaButtonStyle.Dark)
            {
                Color drawColor;

                if (this.Enabled)
                {
                    drawColor = mouseOver ? Branding.DeepPrimary : Branding.Primary;
                }
                else
                {
                    drawColor = Branding.DarkGrey;
                }

                DrawingCommon.FillRoundedRectangle(pevent.Graphics, rect, radius, new SolidBrush(drawColor), Corners.All);
                DrawingCommon.DrawRoundedRectangle(pevent.Graphics, rect, radius, new Pen(drawColor), Corners.All);
                textBrush = new SolidBrush(Color.White);
            }
            else if (lorvoniaButtonStyle == LorvoniaButtonStyle.Light)
            {
                // Light: an off-white body with a Primary outline; on hover, only the text color
                // changes.
                DrawingCommon.FillRoundedRectangle(pevent.Graphics, rect, radius, new SolidBrush(Branding.OffWhite), Corners.All);
                DrawingCommon.DrawRoundedRectangle(pevent.Graphics, rect, radius, new Pen(Branding.Primary), Corners.All);
                textBrush = new SolidBrush(mouseOver ? Branding.DeepPrimary : Branding.Primary);
            }
            else
            {
                // Any other style draws no body, so the text and icon use the full client area and
                // only color shows the state. The checks run in order: disabled first, then hover,
                // then the white of NoBorderDark.
                rect = this.ClientRectangle;
                if (!this.Enabled)
                {
                    textBrush = new SolidBrush(Branding.DarkGrey);
                }
                else if (mouseOver)
                {
                    textBrush = new SolidBrush(hoverColor);
                }
                else if(lorvoniaButtonStyle == LorvoniaButtonStyle.NoBorderDark)
                {
                    textBrush = new SolidBrush(Color.White);
                }
                else
                {
                    textBrush = new SolidBrush(Branding.Primary);
                }
            }

            // Text only: the text box is the body shrunk 4 pixels on each side and moved one pixel
            // up and left. Example: a body of (4,4,92,22) gives (7,7,84,14).
            if (lorvoniaIcon == LorvoniaIcon.LorvoniaIconEnum.None)
            {
                Font useFont = this.Font;
                if (mouseOver && this.Enabled)
                {
                    // Hover enlarges the font by Branding.hoverMagnify while keeping its family
                    // and style.
                    useFont = new Font(this.Font.FontFamily, (float)(this.Font.Size * Branding.hoverMagnify), this.Font.Style);
                }

                textRect = rect;
                textRect.Inflate(-4, -4);
                textRect.Offset(-1, -1);

                pevent.Graphics.DrawString(this.Text, useFont, textBrush, textRect, Branding.ButtonStringFormat);
            }
            else
            {

                // Icon with text: standardImage is the resting icon and hoverImage is the one
                // actually drawn. The difference in their widths is used to offset an enlarged
                // hover icon around its resting position.
                if (!String.IsNullOrEmpty(this.Text))
                {
                    Font useFont = this.Font;
                    if (mouseOver && this.Enabled)
                    {
                        useFont = new Font(this.Font.FontFamily, (float)(this.Font.Size * Branding.hoverMagnify), this.Font.Style);
                    }
                    Image standardImage = null, hoverImage = null;
                    // When disabled, and for the Dark and NoBorderDark styles, the icon is passed
                    // through DarkenImage with the text color; other enabled styles draw it as
                    // loaded.
                    if (!this.Enabled)
                    {
                        standardImage = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(lorvoniaIcon, dpiScaleX), textBrush.Color);
                    }
                    else if (lorvoniaButtonStyle == LorvoniaButtonStyle.NoBorderDark || lorvoniaButtonStyle == LorvoniaButtonStyle.Dark)
                    {
                        standardImage = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(lorvoniaIcon, dpiScaleX), textBrush.Color);
                    }
                    else
                    {
                        standardImage = LorvoniaIcon.getIcon(lorvoniaIcon, dpiScaleX);
                    }

                    if (mouseOver && this.Enabled)
                    {
                        hoverImage = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(lorvoniaIcon, dpiScaleX * Branding.hoverMagnify), textBrush.Color);
                    }
                    else
                    {
                        hoverImage = standardImage;
                    }

                    switch (TextImageRelation)
                    {

                        case TextImageRelation.ImageAboveText:
                            // The text band sits 4 scaled pixels above the bottom and is raised by
                            // half of any hover growth in font height. The icon is centered
                            // vertically together with the normal font height and a 2-pixel gap.
                            textRect = new Rectangle((int)(1 * dpiScaleX), this.Height - (int)(4 * dpiScaleY) - this.Font.Height - (useFont.Height - this.Font.Height) / 2,
                                this.Width - (int)(2 * dpiScaleX), useFont.Height);

                            pevent.Graphics.DrawImage(hoverImage, (this.Width - hoverImage.Width) / 2, (this.Height - (this.Font.Height + ((2 * dpiScaleY) + hoverImage.Height))) / 2);
                            pevent.Graphics.DrawString(this.Text, useFont, textBrush, textRect, Branding.ImageButtonStringBottomFormat);
                            break;
                        case TextImageRelation.TextBeforeImage:
                            // TextBeforeImage: the icon is placed 6 scaled pixels from the right
                            // edge and centered vertically, and the text fills the width to its
                            // left, less imageBuffer.
                            textRect = new Rectangle((int)(3 * dpiScaleX), (int)(2 * dpiScaleY), (int)(this.Width - ((8 + imageBuffer) * dpiScaleX) - hoverImage.Width), this.Height - (int)(4 * dpiScaleY));

                            pevent.Graphics.DrawImage(hoverImage, this.Width - (6 * dpiScaleX) - hoverImage.Width + (standardImage.Width - hoverImage.Width) / 2, (this.Height - hoverImage.Height) / 2);
                            pevent.Graphics.DrawString(this.Text, useFont, textBrush, textRect, Branding.ImageButtonStringRightFormat);
                            break;
                        default:
                            // Every other relation draws the icon on the left, 6 scaled pixels in;
                            // when enlarged on hover it is shifted left by half its growth. At
                            // rest, the text starts after 6 plus imageBuffer scaled pixels plus
                            // the icon width. Example at 96 DPI with a 24-pixel icon: 11 + 24 =
                            // 35.
                            textRect = new Rectangle((int)(((6 + imageBuffer) * dpiScaleX) + ((standardImage.Width * 2) - hoverImage.Width)), (int)(2 * dpiScaleY), this.Width - 8 - hoverImage.Width, this.Height - (int)(4 * dpiScaleY));

                            pevent.Graphics.DrawImage(hoverImage, (6 * dpiScaleX) + (standardImage.Width - hoverImage.Width) / 2, (this.Height - hoverImage.Height) / 2);
                            pevent.Graphics.DrawString(this.Text, useFont, textBrush, textRect, Branding.ImageButtonStringFormat);
                            break;
                    }
                }
                else
                {
                    // Icon only, with the choices checked in order: hover uses hoverColor and the
                    // enlarged size, then NoBorderDark uses the text color, then an enabled button
                    // draws the icon as loaded, and a disabled one uses the grey text color.
                    Image drawImage = null;
                    if (mouseOver && this.Enabled)
                    {
                        drawImage = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(lorvoniaIcon, dpiScaleX * Branding.hoverMagnify), hoverColor);
                    }
                    else if (lorvoniaButtonStyle == LorvoniaButtonStyle.NoBorderDark)
                    {
                        drawImage = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(lorvoniaIcon, dpiScaleX), textBrush.Color);
                    }
                    else if (this.Enabled)
                    {
                        drawImage = LorvoniaIcon.getIcon(lorvoniaIcon, dpiScaleX);
                    }
                    else
                    {
                        drawImage = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(lorvoniaIcon, dpiScaleX), textBrush.Color);
                    }
                    pevent.Graphics.DrawImage(drawImage, (rect.Width - drawImage.Width) / 2 - 1, (rect.Height - drawImage.Height) / 2 - 1);
                }
            }

            // Focus is shown as a rectangle just inside the body, drawn in the text color against
            // black.
            if (this.Focused)
            {
                rect = new Rectangle(rect.Left + (int)(1 * dpiScaleX), rect.Top + (int)(1 * dpiScaleY), rect.Width - (int)(4 * dpiScaleX), rect.Height - (int)(4 * dpiScaleY));
                ControlPaint.DrawFocusRectangle(pevent.Graphics, rect, textBrush.Color, Color.Black);
            }
        }

        #endregion

        #region MouseMethods

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            // mouseOver only changes state here, and the hover look appears on the next paint.
            mouseOver = true;
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            // Clearing the flag returns the text and icon to their resting colors and size on the
            // next paint.
            mouseOver = false;
        }

        #endregion

    }
}
