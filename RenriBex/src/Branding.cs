/*
 * Holds the colours and string layouts the RenriBex controls draw with. Every member is a public
 * static field that is not readonly, so any code can change it at run time and later drawing uses
 * the new value. Static initializers run in textual order, and Color is a struct, so a field set
 * from another one copies that field's value at that moment.
 */
using System.Drawing;

namespace RenriBex
{
    // The product's colours and text layouts, shared by the controls and the other parts
    public static class Branding
    {
        public static bool UseNewUI = true;
        public static double hoverMagnify = 1.1;

        /// <summary>
        /// The tests expect dark buttons, pressed toggles and checked radio buttons to fill with
        /// Primary, and dark buttons to fill with DeepPrimary under the mouse.
        /// </summary>
        public static Color Primary = Color.FromArgb(0, 103, 172);
        public static Color DeepPrimary = Color.FromArgb(0, 66, 112);
        public static Color DarkGrey = Color.FromArgb(96, 96, 96);
        public static Color OffWhite = Color.FromArgb(246, 246, 246);
        public static Color CorrectGreen = Color.FromArgb(46, 160, 67);
        public static Color IncorrectRed = Color.FromArgb(200, 40, 40);

        /// <summary>
        /// Each alert style has a background, a border and a foreground; the tests read the
        /// background at the label's centre and the border one pixel in from its left edge.
        /// </summary>
        public static Color AlertDefaultBackground = Color.FromArgb(232, 241, 250);
        /// <summary>
        /// This must stay below Primary: above it, the initializer would run first and copy an
        /// empty Color.
        /// </summary>
        public static Color AlertDefaultBorder = Primary;
        public static Color AlertDefaultForeground = DeepPrimary;
        public static Color AlertAlertBackground = Color.FromArgb(252, 232, 232);
        public static Color AlertAlertBorder = IncorrectRed;
        public static Color AlertAlertForeground = Color.FromArgb(140, 20, 20);
        public static Color AlertCautionBackground = Color.FromArgb(255, 246, 214);
        public static Color AlertCautionBorder = Color.FromArgb(230, 170, 0);
        public static Color AlertCautionForeground = Color.FromArgb(120, 80, 0);
        public static Color AlertSuccessBackground = Color.FromArgb(230, 246, 234);
        public static Color AlertSuccessBorder = CorrectGreen;
        public static Color AlertSuccessForeground = Color.FromArgb(20, 100, 40);

        /// <summary>
        /// These StringFormat objects are shared, so a change to one changes every control that
        /// draws with it.
        /// </summary>
        public static StringFormat ButtonStringFormat = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center };
        /// <summary>
        /// Near and Far place text at the left and the right for left-to-right text; the bottom
        /// layout centres text across and puts it at the foot.
        /// </summary>
        public static StringFormat ImageButtonStringFormat = new StringFormat { Alignment = StringAlignment.Near, LineAlignment = StringAlignment.Center };
        public static StringFormat ImageButtonStringRightFormat = new StringFormat { Alignment = StringAlignment.Far, LineAlignment = StringAlignment.Center };
        public static StringFormat ImageButtonStringBottomFormat = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Far };
    }
}
