using System.Linq;
using System.Windows.Forms;
using System.Drawing;

namespace RenriBex
{
    #region Standard Combo
    /// <summary>
    /// Combo box that draws its border and button separator in the fore color
    /// </summary>
    public class StandardCombo : ComboBox
    {            
        #region WinProc

        const int WM_PAINT = 0xF;

        int buttonWidth = System.Windows.Forms.SystemInformation.HorizontalScrollBarArrowWidth;

        /// <summary>
        /// Callback from Window Procedure message queue
        /// </summary>
        /// <param name="m">Message</param>
        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
            if (m.Msg == WM_PAINT)
            {
                using (var graphic = Graphics.FromHwnd(this.Handle))
                {
                    using (var pen = new Pen(this.ForeColor))
                    {
                        graphic.DrawRectangle(pen, 0, 0, this.Width - 1, this.Height - 1);
                        graphic.DrawLine(pen, this.Width - this.buttonWidth, 0, this.Width - this.buttonWidth, this.Height);
                    }
                }
            }
        }
        #endregion WinProc
    }

    #endregion Standard Combo
}
