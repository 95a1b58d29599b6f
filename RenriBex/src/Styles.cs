/*
 * Appearance choices for buttons, check boxes and alert boxes, plus a Corners flag set. Each
 * corner has its own bit, so corners combine with |, and All holds all four.
 */
using System;

namespace RenriBex
{
    public enum LorvoniaButtonStyle
    {
        None,
        Dark,
        Light,
        NoBorder,
        NoBorderDark
    }

    public enum LorvoniaCheckBoxStyle
    {
        None,
        Standard
    }

    public enum LorvoniaAlertStyle
    {
        Default,
        Alert,
        Caution,
        Success,
        Custom
    }

    // Which corners of a rectangle are rounded
    [Flags]
    public enum Corners
    {
        None = 0,
        TopLeft = 1,
        TopRight = 2,
        BottomLeft = 4,
        BottomRight = 8,
        All = TopLeft | TopRight | BottomLeft | BottomRight
    }
}
