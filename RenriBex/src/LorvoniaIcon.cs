/*
 * Names the application's icons and returns a square bitmap for one of them at a requested scale.
 * None returns null instead of an image, so callers must allow for a missing bitmap.
 */
using System;
using System.Drawing;

namespace RenriBex
{
    public class LorvoniaIcon
    {
        public enum LorvoniaIconEnum
        {
            None,
            checked_box,
            unchecked_box,
            indeterminate_box,
            SIGN_OUT,
            SIGN_IN,
            INSERT_SLIDE,
            SETTINGS,
            HELP_FEEDBACK,
            ACCOUNT,
            MULTIPOLL,
            CONNECT,
            CONNECT_ACTIVE,
            END,
            GRADEBOOK,
            HELP,
            ABOUT,
            ADVANCED,
            RECEIVERS,
            RECEIVERS_NONE
        }

        private const int BaseSize = 24;

        // The icon art is missing: each icon is a blank placeholder of the icon's size at the given scale
        public static Bitmap getIcon(LorvoniaIconEnum icon, double scale)
        {
            if (icon == LorvoniaIconEnum.None)
            {
                return null;
            }
            // The side is 24 pixels times the scale, rounded and never below 1: a scale of 1.5
            // gives 36, and a scale of 0.01 still gives 1.
            int size = Math.Max(1, (int)Math.Round(BaseSize * scale));
            return new Bitmap(size, size);
        }
    }
}
