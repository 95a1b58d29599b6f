/*
 * Extends the WinForms radio button so that the Dark and Light styles paint it as a rounded,
 * button-like tile whose fill and text colors swap with the checked state. OnPaint maps the style
 * and checked state to two flags: autoColor gives a white tile with colored text and border, and
 * foreColor gives a filled tile with white text. UseForeColor replaces the branding primary colors
 * with the control's ForeColor, and RoundCorners chooses which corners are rounded. The mouse
 * enter and leave overrides keep the hover flag that deepens colors and enlarges the font. Other
 * styles use the system drawing.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;

namespace RenriBex
{
    #region Standard RadioButton
    /// <summary>
    /// Display a standard or styled radio button
    /// </summary>
    public class StandardRadioButton : RadioButton
    {
        #region Member Variables

        /// <summary>
        /// Determines whether to use our own drawing method or the windows method
        /// </summary>
        private LorvoniaButtonStyle lorvoniaButtonStyle;

        /// <summary>
        /// Determines if the cursor is over the control
        /// </summary>
        private bool mouseOver;

        /// <summary>
        /// Determine the accent color when hovering
        /// </summary>
        private Color hoverColor = Branding.DeepPrimary;

        /// <summary>
        /// Determine whether or not to use the fore color instead of the primary color
        /// </summary>
        private bool useForeColor;

        /// <summary>
        /// Determines which corners are rounded with respect to <see cref="Corners"/>.
        /// </summary>
        private Corners roundCorners = Corners.All;
        #endregion Member Variables

        #region Properties

        /// <summary>
        /// Determines whether to use our own drawing method or the windows method
        /// </summary>
        [Category("Appearance")]
        [Description("Lorvonia Button default style")]
        [DefaultValue(LorvoniaButtonStyle.None)]
        public LorvoniaButtonStyle ButtonStyle
        {
            get { return this.lorvoniaButtonStyle; }
            // Repaints so the style switch shows at once.
            set { this.lorvoniaButtonStyle = value; this.Invalidate(); }
        }

        /// <summary>
        /// Determines whether or not to use the fore color in the Lorvonia Button Styles instead of accent colors
        /// </summary>
        [Category("Appearance")]
        [Description("Use Foreground Color with Lorvonia Button styles")]
        [DefaultValue(false)]
        public bool UseForeColor
        {
            get { return this.useForeColor; }
            set { this.useForeColor = value; this.Invalidate(); }
        }

        /// <summary>
        /// Gets/sets the corners of the control to round.
        /// </summary>
        [Category("Appearance"), DefaultValue(typeof(Corners), "All")]
        [Description("Gets/sets the corners of the control to round.")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        public Corners RoundCorners
        {
            get { return this.roundCorners; }
            set
            {
                // Returning on an unchanged value avoids a needless repaint.
                if (this.roundCorners == value)
                    return;

                this.roundCorners = value;
                Invalidate();
            }
        }
        #endregion Properties

        #region Overrides

        protected override void OnPaint(PaintEventArgs pevent)
        {
            bool autoColor = false;
            bool foreColor = false;

            // Dark draws an unchecked button as a white tile with colored text and a checked one
            // as a filled tile; Light is the inverse. NoBorder leaves both flags false, so the
            // system path below draws it.
            switch (lorvoniaButtonStyle)
            {
                case LorvoniaButtonStyle.Dark:
                    {
                        autoColor = !this.Checked;
                        foreColor = this.Checked;
                        break;
                    }
                case LorvoniaButtonStyle.Light:
                    {
                        autoColor = this.Checked;
                        foreColor = !this.Checked;
                        break;
                    }
                case LorvoniaButtonStyle.NoBorder:
                    {
                        break;
                    }
                default:
                    {
                        base.OnPaint(pevent);
                        break;
                    }
            }

            if (autoColor || foreColor)
            {
                Pen borderPen;
                SolidBrush buttonBackBrush, buttonForeBrush;
                Rectangle rect = this.ClientRectangle;
                // The tile is moved one pixel right and down while keeping its full client size.
                // The text rectangle is that tile inset 4 pixels on each side, so a 100x30 client
                // gives a tile at (1,1,100,30) and text at (5,5,92,22).
                rect.Offset(1, 1);

                //reduced
                Rectangle rectR = rect;
                rectR.Inflate(-4, -4);

                if (autoColor)
                {
                    // With UseForeColor the hover flag is ignored, and ForeColor colors the text
                    // and border. Otherwise hovering deepens the primary text color while the
                    // border stays primary.
                    if (this.useForeColor)
                    {
                        buttonForeBrush = new SolidBrush(this.ForeColor);
                        buttonBackBrush = new SolidBrush(Color.White);
                        borderPen = new Pen(new SolidBrush(this.ForeColor));
                    }
                    else
                    {
                        if (mouseOver)
                            buttonForeBrush = new SolidBrush(Branding.DeepPrimary);
                        else
                            buttonForeBrush = new SolidBrush(Branding.Primary);

                        buttonBackBrush = new SolidBrush(Color.White);
                        borderPen = new Pen(new SolidBrush(Branding.Primary));
                    }
                }
                else 
                {
                    // In the filled case the same brush fills the tile and colors its border, so
                    // the border blends in. Hovering deepens the fill unless UseForeColor is set.
                    if (this.useForeColor)
                    {
                        buttonForeBrush = new SolidBrush(Color.White);
                        buttonBackBrush = new SolidBrush(this.ForeColor);
                        borderPen = new Pen(buttonBackBrush);
                    }
                    else
                    {
                        if (mouseOver)
                            buttonBackBrush = new SolidBrush(Branding.DeepPrimary);
                        else
                            buttonBackBrush = new SolidBrush(Branding.Primary);
                        borderPen = new Pen(buttonBackBrush);
                        buttonForeBrush = new SolidBrush(Color.White);
                    }
                }

                Font buttonFont = this.Font;

                // The hover font is enlarged whether or not the control is enabled.
                if (mouseOver)
                {
                    buttonFont = new Font(this.Font.FontFamily, (float)(this.Font.Size * Branding.hoverMagnify), this.Font.Style);
                }

                // Anti-aliasing is set before the clear and the rounded shapes so their curved
                // corners are smoothed. The corner radius is a fixed 8 pixels and is not scaled by
                // DPI.
                pevent.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                pevent.Graphics.Clear(this.BackColor);
                DrawingCommon.FillRoundedRectangle(pevent.Graphics, rect, 8, buttonBackBrush, this.roundCorners);
                DrawingCommon.DrawRoundedRectangle(pevent.Graphics, rect, 8, borderPen, this.roundCorners);

                pevent.Graphics.DrawString(this.Text, buttonFont, buttonForeBrush, rectR, Branding.ButtonStringFormat);

                if (this.Focused)
                {
                    // Shrinking by 2 and then shifting back by 1 yields (2,2,96,26) for the 100x30
                    // example, so the focus outline sits inside the tile border.
                    rect.Inflate(-2, -2);
                    rect.Offset(-1, -1);
                    ControlPaint.DrawFocusRectangle(pevent.Graphics, rect);
                }
            }
            else
            {
                base.OnPaint(pevent);
            }
        }
        #endregion Overrides

        #region Screen Events

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            // The flag is read only by OnPaint.
            this.mouseOver = true;
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            this.mouseOver = false;
        }

        #endregion Screen Events
    }
    #endregion Standard RadioButton
}
