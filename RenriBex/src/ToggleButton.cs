/*
 * Builds a two-state button on StandardButton: each click flips the Pressed state, raises
 * PressedStateChanged with the new value and then runs the normal click handling. While the button
 * is not pressed, the base class paints it; while it is pressed, OnPaint draws its own look from
 * the inherited style, icon and hover fields. The pressed look first paints a background tile
 * chosen by style and enabled state. It then draws either text, with or without an icon laid out
 * by TextImageRelation, or an icon alone, and finally the focus outline. Geometry is scaled by the
 * graphics DPI relative to 96.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;

namespace RenriBex
{
    #region Standard Button
    /// <summary>
    /// Toggle Button
    /// </summary>
    public class ToggleButton : StandardButton
    {
        #region ToggleButton Member Variables

        /// <summary>
        /// Is it pressed?
        /// </summary>
        protected bool _pressed;

        #endregion

        #region ToggleButtonProperties

        /// <summary>
        /// Determines if the button is pressed
        /// </summary>
        [Category("Appearance")]
        [Description("Pressed state")]
        [DefaultValue(false)]
        public bool Pressed
        {
            get { return this._pressed; }
            // Setting Pressed only repaints. PressedStateChanged is raised from OnClick alone, so
            // code that sets the property raises no event.
            set { this._pressed = value; this.Invalidate(); }
        }
        #endregion

        #region Delegates and Events

        public delegate void PressedStateChangedEventHandler(ToggleButton sender, PressedStateChangeArgs args);

        /// <summary>
        /// Carries the pressed state as it stands after the toggle.
        /// </summary>
        public class PressedStateChangeArgs : EventArgs
        {
            public bool PressedState = false;
            public PressedStateChangeArgs(bool pressedState)
            {
                this.PressedState = pressedState;
            }
        }

        /// <summary>
        /// Listen for state change events
        /// </summary>
        public event PressedStateChangedEventHandler PressedStateChanged;
        #endregion

        #region Buttons Overides

        /// <summary>
        /// Listen for click events
        /// </summary>
        /// <param name="e">Arguments</param>
        protected override void OnClick(EventArgs e)
        {
            // Toggling through the property repaints before listeners run. The event goes out
            // before base.OnClick, so Click handlers also see the new state.
            this.Pressed = !this._pressed;
            if (this.PressedStateChanged != null)
            {
                this.PressedStateChanged(this, new PressedStateChangeArgs(this.Pressed));
            }
            base.OnClick(e);
        }

                /// <summary>
        /// Paint this control how we see it
        /// </summary>
        /// <param name="pevent"></param>
        protected override void OnPaint(PaintEventArgs pevent)
        {
            // Only the pressed state is custom drawn here; an unpressed toggle looks exactly like
            // the base button.
            if (!this._pressed)
            {
                base.OnPaint(pevent);
                return;
            }
            Rectangle rect;
            Rectangle textRect;

            // At 144 DPI both scales are 1.5 and the corner radius becomes 12.
            float imageScale = pevent.Graphics.DpiX / 96F;
            float lookScale = pevent.Graphics.DpiY / 96F;
            int corner = (int)(8 * imageScale);

            pevent.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;

            pevent.Graphics.Clear(this.BackColor);

            SolidBrush foreBrush;
            Color hover;

            // Dark fills and outlines the padded tile in one color: deep primary on hover, primary
            // otherwise and grey when disabled. The text is white.
            if (this.lorvoniaButtonStyle == LorvoniaButtonStyle.Dark)
            {
                // The tile is the client area inset by one pixel plus the padding on each side, so
                // a 100x30 client with padding 3 gives (4,4,92,22).
                rect = new Rectangle(this.ClientRectangle.Left + 1 + this.Padding.Left, this.ClientRectangle.Top + 1 + this.Padding.Top,
                    this.ClientRectangle.Width - 2 - this.Padding.Left - this.Padding.Right, this.ClientRectangle.Height - 2 - this.Padding.Top - this.Padding.Bottom);
                if (this.Enabled)
                    hover = (this.mouseOver) ? Branding.DeepPrimary : Branding.Primary;
                else
                    hover = Branding.DarkGrey;
                DrawingCommon.FillRoundedRectangle(pevent.Graphics, rect, corner, new SolidBrush(hover));
                DrawingCommon.DrawRoundedRectangle(pevent.Graphics, rect, corner, new Pen(hover));

                foreBrush = new SolidBrush(Color.White);
            }
            else if (this.lorvoniaButtonStyle == LorvoniaButtonStyle.Light)
            {
                // Light ignores Enabled and draws an off-white tile with a primary border. Its
                // text is deep primary when hovered and primary otherwise.
                rect = new Rectangle(this.ClientRectangle.Left + 1 + this.Padding.Left, this.ClientRectangle.Top + 1 + this.Padding.Top,
                    this.ClientRectangle.Width - 2 - this.Padding.Left - this.Padding.Right, this.ClientRectangle.Height - 2 - this.Padding.Top - this.Padding.Bottom);
                hover = (this.mouseOver) ? Branding.DeepPrimary : Branding.Primary;
                DrawingCommon.FillRoundedRectangle(pevent.Graphics, rect, corner, new SolidBrush(Branding.OffWhite));
                DrawingCommon.DrawRoundedRectangle(pevent.Graphics, rect, corner, new Pen(Branding.Primary));

                foreBrush = new SolidBrush(hover);
            }
            else
            {
                // For other styles, a disabled control draws only grey content on the cleared
                // background, with rect left as the full client area. NoBorder gets a primary tile
                // with white text. The rest, NoBorderDark included, get a white tile with primary
                // text and a white border.
                SolidBrush backBrush = null;

                rect = this.ClientRectangle;
                if (!this.Enabled)
                {
                    foreBrush = new SolidBrush(Branding.DarkGrey);
                }
                else if (this.lorvoniaButtonStyle == LorvoniaButtonStyle.NoBorder)
                {
                    foreBrush = new SolidBrush(Color.White);
                    backBrush = new SolidBrush((this.mouseOver) ? Branding.DeepPrimary : Branding.Primary);
                }
                else
                {
                    foreBrush = new SolidBrush(Branding.Primary);
                    backBrush = new SolidBrush(Color.White);
                }
                if (backBrush != null)
                {
                    rect = new Rectangle(this.ClientRectangle.Left + 1 + this.Padding.Left, this.ClientRectangle.Top + 1 + this.Padding.Top,
                        this.ClientRectangle.Width - 2 - this.Padding.Left - this.Padding.Right, this.ClientRectangle.Height - 2 - this.Padding.Top - this.Padding.Bottom);
                    DrawingCommon.FillRoundedRectangle(pevent.Graphics, rect, corner, backBrush);
                    DrawingCommon.DrawRoundedRectangle(pevent.Graphics, rect, corner, new Pen(backBrush.Color));
                }
            }

            // Whether there is text decides the layout; without text, only the icon is drawn,
            // centred.
            if (!String.IsNullOrEmpty(this.Text))
            {
                Font buttonFont = this.Font;

                // Pressed hover enlarges the font by a fixed 1.1 rather than by a branding factor.
                if (this.mouseOver && this.Enabled)
                {
                    buttonFont = new Font(this.Font.FontFamily, (float)(this.Font.Size * 1.1), this.Font.Style);
                }

                // Without an icon, the text uses the tile inset 4 pixels and moved up and left by
                // one.
                if (this.lorvoniaIcon == LorvoniaIcon.LorvoniaIconEnum.None)
                {
                    textRect = rect;
                    textRect.Inflate(-4, -4);
                    textRect.Offset(-1, -1);
                    pevent.Graphics.DrawString(this.Text, buttonFont, foreBrush, textRect, Branding.ButtonStringFormat);
                }
                else
                {
                    Image bitmapHover = null;
                    Image bitmap = null;

                    // The icon keeps its own colors for enabled Dark and NoBorderDark and is
                    // tinted with the text color otherwise. The hover copy is fetched at 1.1 times
                    // the scale and is always tinted.
                    if (!this.Enabled)
                    {
                        bitmap = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(this.lorvoniaIcon, imageScale), foreBrush.Color);
                    }
                    else if (this.lorvoniaButtonStyle == LorvoniaButtonStyle.NoBorderDark || this.lorvoniaButtonStyle == LorvoniaButtonStyle.Dark)
                    {
                        bitmap = LorvoniaIcon.getIcon(this.lorvoniaIcon, imageScale);
                    }
                    else
                    {
                        bitmap = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(this.lorvoniaIcon, imageScale), foreBrush.Color);
                    }
                    if (this.mouseOver && this.Enabled)
                    {
                        bitmapHover = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(this.lorvoniaIcon, imageScale * 1.1), foreBrush.Color);
                    }
                    else
                    {
                        bitmapHover = bitmap;
                    }

                    switch (this.TextImageRelation)
                    {
                        // The icon is centred horizontally above a one-line text band at the
                        // bottom, 4 scaled pixels up. The vertical placement centres the icon and
                        // the text height together.
                        case TextImageRelation.ImageAboveText:
                            {
                                textRect = new Rectangle((int)(1 * imageScale), this.Height - (int)(4 * lookScale) - this.Font.Height -
                                    (buttonFont.Height - this.Font.Height) / 2, this.Width - (int)(2 * imageScale), buttonFont.Height);
                                pevent.Graphics.DrawImage(bitmapHover, (this.Width - (bitmapHover.Width)) / 2,
                                    (this.Height - (this.Font.Height + ((2 * lookScale) + bitmapHover.Height))) / 2);

                                pevent.Graphics.DrawString(this.Text, buttonFont, foreBrush, textRect, Branding.ImageButtonStringBottomFormat);
                                break;
                            }

                        // The icon sits at the right, 6 scaled pixels in, and the text fills the
                        // space to its left, reduced by the inherited imageBuffer.
                        case TextImageRelation.TextBeforeImage:
                            {
                                textRect = new Rectangle((int)((3 * imageScale)), (int)(2 * lookScale),
                                    (int)(this.Width - ((8 + imageBuffer) * imageScale) - bitmapHover.Width), this.Height - (int)(4 * lookScale));
                                pevent.Graphics.DrawImage(bitmapHover, this.Width - (6 * imageScale) -
                                    (bitmapHover.Width) + (bitmap.Width - bitmapHover.Width) / 2, (this.Height - bitmapHover.Height) / 2);
                                pevent.Graphics.DrawString(this.Text, buttonFont, foreBrush, textRect, Branding.ImageButtonStringRightFormat);
                                break;
                            }

                        // The default layout puts the icon 6 scaled pixels from the left and
                        // starts the text after it, plus imageBuffer. A larger hover icon moves
                        // the text left by the size difference.
                        case TextImageRelation.ImageBeforeText:
                        default:
                            {
                                textRect = new Rectangle((int)(((6 + imageBuffer) * imageScale) +
                                    (bitmap.Width * 2 - bitmapHover.Width)), (int)(2 * lookScale), (int)(this.Width - 8 - bitmapHover.Width), this.Height - (int)(4 * lookScale));
                                pevent.Graphics.DrawImage(bitmapHover, (6 * imageScale) +
                                    (bitmap.Width - bitmapHover.Width) / 2, (this.Height - bitmapHover.Height) / 2);
                                pevent.Graphics.DrawString(this.Text, buttonFont, foreBrush, textRect, Branding.ImageButtonStringFormat);
                                break;
                            }
                    }
                }
            }
            else
            {
                // For an icon alone, hover tints it with the inherited hoverColor at 1.1 scale.
                // Otherwise NoBorderDark and disabled icons are tinted with the text color, and an
                // enabled icon keeps its colors.
                Image image = null;
                if (this.mouseOver && this.Enabled)
                {
                    image = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(this.lorvoniaIcon, imageScale * 1.1), this.hoverColor);
                }
                else if (this.lorvoniaButtonStyle == LorvoniaButtonStyle.NoBorderDark)
                {
                    image = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(this.lorvoniaIcon, imageScale), foreBrush.Color);
                }
                else if (this.Enabled)
                {
                    image = LorvoniaIcon.getIcon(this.lorvoniaIcon, imageScale);
                }
                else
                {
                    image = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(this.lorvoniaIcon, imageScale), foreBrush.Color);
                }
                // The icon is centred on the tile's size, not its position, and nudged one pixel
                // up and left. With a 100x30 tile and a 16x16 icon it lands at (41,6).
                pevent.Graphics.DrawImage(image, (rect.Width - image.Width) / 2 - 1, (rect.Height - image.Height) / 2 - 1);
            }

            // The focus outline uses the text color. It is inset one scaled pixel at the top left
            // and made 4 scaled pixels smaller than the tile.
            if (this.Focused)
            {
                rect = new Rectangle(rect.Left + (int)(1 * imageScale), rect.Top + (int)(1 * lookScale),
                    rect.Width - (int)(4 * imageScale), rect.Height - (int)(4 * lookScale));
                ControlPaint.DrawFocusRectangle(pevent.Graphics, rect, foreBrush.Color, Color.Black);
            }
        }
        #endregion Buttons Overrides
    }
    #endregion Standard Button
}
