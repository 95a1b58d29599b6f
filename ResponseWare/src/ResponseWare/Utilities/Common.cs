/*
 * Clamp extension for any IComparable<T>: a value below min gives min, a value above max gives
 * max, and anything else is returned unchanged.
 */
using System;

namespace ResponseWare.Utilities
{
    static class Common
    {
        public static T Clamp<T>(this T value, T min, T max) where T : IComparable<T>
        {
            if (value.CompareTo(min) < 0 )
            {
                return min;
            }
            else if (value.CompareTo(max) > 0)
            {
                return max;
            }

            return value;
        }
    }
}
