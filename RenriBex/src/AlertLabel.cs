/*
 * Draws a label as a colored alert box. The LorvoniaAlertStyle chooses the background, border and
 * text colors from Branding, or from the control's own BackColor, ForeColor and CustomBorderColor
 * when the style is Custom. OnPaintBackground fills the control, draws a border around its full
 * bounds and, if an icon is set, draws that icon in the left padding strip. OnPaint then draws the
 * text inside the padded client area, following the label's TextAlign. Both paint methods switch
 * on the same style field, so a new style needs a case in each; without one it falls into the
 * Default colors.
 */
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace RenriBex
{
    public class AlertLabel : Label
    {
        #region Properties
        /// <summary>
        /// Read by both paint methods. Any value without its own case is drawn with the Default
        /// colors from Branding.
        /// </summary>
        private LorvoniaAlertStyle lorvoniaAlertStyle = LorvoniaAlertStyle.Default;

        [Category("Appearance"), Description("Northwind Button default style"), DefaultValue(LorvoniaAlertStyle.Default)]
        public LorvoniaAlertStyle AlertStyle
        {
            get { return lorvoniaAlertStyle; }
            set
            {
                lorvoniaAlertStyle = value;
                // Invalidate forces a repaint, so the new colors show at once rather than on the
                // next unrelated redraw.
                Invalidate();
            }
        }

        /// <summary>
        /// Used for the border only when AlertStyle is Custom; every other style takes its border
        /// color from Branding.
        /// </summary>
        private Color customBorderColor = Color.Black;

        [Category("Appearance"), Description("Custom Border Color"), DefaultValue(0)]
        public Color CustomBorderColor
        {
            get { return customBorderColor; }
            set
            {
                customBorderColor = value;
                Invalidate();
            }
        }

        /// <summary>
        /// None means no icon is drawn; any other value makes OnPaintBackground draw the icon
        /// inside the left padding.
        /// </summary>
        private LorvoniaIcon.LorvoniaIconEnum lorvoniaIcon;

        [Category("Appearance"), Description("Northwind Icon to use for this button.")]
        public LorvoniaIcon.LorvoniaIconEnum Icon
        {
            get { return lorvoniaIcon; }
            set
            {
                // Only a real change is handled, so assigning the current value again does
                // nothing.
                if (lorvoniaIcon != value)
                {
                    lorvoniaIcon = value;
                    // Any inherited Image is dropped whenever a new icon value is set.
                    Image = null;
                    if (lorvoniaIcon != LorvoniaIcon.LorvoniaIconEnum.None)
                    {
                        Invalidate();
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Draws only the text, because the background, border and icon are already drawn in
        /// OnPaintBackground. The text color comes from the same style table, with Custom using
        /// ForeColor.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            Color foreColor;
            switch (lorvoniaAlertStyle)
            {
                case LorvoniaAlertStyle.Alert:
                    foreColor = Branding.AlertAlertForeground;
                    break;
                case LorvoniaAlertStyle.Caution:
                    foreColor = Branding.AlertCautionForeground;
                    break;
                case LorvoniaAlertStyle.Success:
                    foreColor = Branding.AlertSuccessForeground;
                    break;
                case LorvoniaAlertStyle.Custom:
                    foreColor = this.ForeColor;
                    break;
                default:
                    foreColor = Branding.AlertDefaultForeground;
                    break;
            }

            // Text is laid out inside the padding, so a left padding reserved for the icon also
            // keeps the text clear of it. Example: a 200x40 control with Padding.Left 30 and the
            // other sides 5 gives a box at (30,5) sized 165x30.
            Rectangle rect = new Rectangle(this.ClientRectangle.Left + this.Padding.Left, this.ClientRectangle.Top + this.Padding.Top,
            this.ClientRectangle.Width - this.Padding.Left - this.Padding.Right,
            this.ClientRectangle.Height - this.Padding.Top - this.Padding.Bottom);

            StringFormat drawFormat = new StringFormat();
            // Maps the nine ContentAlignment values onto horizontal Alignment and vertical
            // LineAlignment, where Near is left or top and Far is right or bottom.
            switch (this.TextAlign)
            {
                case ContentAlignment.BottomCenter:
                    drawFormat.Alignment = StringAlignment.Center;
                    drawFormat.LineAlignment = StringAlignment.Far;
                    break;
                case ContentAlignment.BottomLeft:
                    drawFormat.Alignment = StringAlignment.Near;
                    drawFormat.LineAlignment = StringAlignment.Far;
                    break;
                case ContentAlignment.BottomRight:
                    drawFormat.Alignment = StringAlignment.Far;
                    drawFormat.LineAlignment = StringAlignment.Far;
                    break;
                case ContentAlignment.TopCenter:
                    drawFormat.Alignment = StringAlignment.Center;
                    drawFormat.LineAlignment = StringAlignment.Near;
                    break;
                case ContentAlignment.TopLeft:
                    drawFormat.Alignment = StringAlignment.Near;
                    drawFormat.LineAlignment = StringAlignment.Near;
                    break;
                case ContentAlignment.TopRight:
                    drawFormat.Alignment = StringAlignment.Far;
                    drawFormat.LineAlignment = StringAlignment.Near;
                    break;
                case ContentAlignment.MiddleCenter:
                    drawFormat.Alignment = StringAlignment.Center;
                    drawFormat.LineAlignment = StringAlignment.Center;
                    break;
                case ContentAlignment.MiddleLeft:
                    drawFormat.Alignment = StringAlignment.Near;
                    drawFormat.LineAlignment = StringAlignment.Center;
                    break;
                case ContentAlignment.MiddleRight:
                    drawFormat.Alignment = StringAlignment.Far;
                    drawFormat.LineAlignment = StringAlignment.Center;
                    break;
            }

            // Drawing into a rectangle wraps long text onto further lines within the padded box.
            e.Graphics.DrawString(Text, Font, new SolidBrush(foreColor), rect, drawFormat);
        }

        /// <summary>
        /// Paints the whole alert frame. foreColor is worked out here too, because the icon is
        /// passed to DarkenImage with the style's text color.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            Color backColor, borderColor, foreColor;
            switch (lorvoniaAlertStyle)
            {
                case LorvoniaAlertStyle.Alert:
                    backColor = Branding.AlertAlertBackground;
                    borderColor = Branding.AlertAlertBorder;
                    foreColor = Branding.AlertAlertForeground;
                    break;
                case LorvoniaAlertStyle.Caution:
                    backColor = Branding.AlertCautionBackground;
                    borderColor = Branding.AlertCautionBorder;
                    foreColor = Branding.AlertCautionForeground;
                    break;
                case LorvoniaAlertStyle.Success:
                    backColor = Branding.AlertSuccessBackground;
                    borderColor = Branding.AlertSuccessBorder;
                    foreColor = Branding.AlertSuccessForeground;
                    break;
                case LorvoniaAlertStyle.Custom:
                    backColor = this.BackColor;
                    borderColor = customBorderColor;
                    foreColor = this.ForeColor;
                    break;
                default:
                    backColor = Branding.AlertDefaultBackground;
                    borderColor = Branding.AlertDefaultBorder;
                    foreColor = Branding.AlertDefaultForeground;
                    break;
            }
            // Clear fills the entire client area with the style's background, so the base
            // background painting is not called.
            pevent.Graphics.Clear(backColor);
            // The rectangle spans the full bounds, so part of the 5-wide pen falls outside the
            // control and is clipped.
            pevent.Graphics.DrawRectangle(new Pen(borderColor, 5), new Rectangle(0, 0, Width, Height));
            if (lorvoniaIcon != LorvoniaIcon.LorvoniaIconEnum.None)
            {
                // Scale relative to 96 DPI; at 144 DPI this is 1.5, and the icon is requested at
                // that scale.
                float dpiScaleX = pevent.Graphics.DpiX / 96;
                var icon = DrawingCommon.DarkenImage(LorvoniaIcon.getIcon(lorvoniaIcon, dpiScaleX), foreColor);
                // The icon is centered horizontally in the Padding.Left strip and vertically in
                // the control. Example: Padding.Left 40 with a 24-pixel icon puts it at x = 8; a
                // padding narrower than the icon gives a negative x.
                pevent.Graphics.DrawImage(icon, (Padding.Left - icon.Width) / 2, (Height - icon.Height) / 2);
            }
        }
    }
}
