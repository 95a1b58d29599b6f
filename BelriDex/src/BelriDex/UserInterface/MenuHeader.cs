using System.Windows.Controls;

namespace BelriDex.UserInterface
{
    /// <summary>
    /// A heading between the items of a menu: it shows its Header and can't be chosen. Its look is the "MenuHeader"
    /// style of MenuHeader.xaml.
    /// </summary>
    public class MenuHeader : MenuItem
    {
        public MenuHeader()
        {
            IsHitTestVisible = false;
            Focusable = false;
        }
    }
}
