using System.Windows;

namespace BelriDex.Dialogs
{
    /// <summary>
    /// Interaction logic for QuickStartGuideWindow.xaml
    /// </summary>
    public partial class QuickStartGuideWindow : Window
    {
        public QuickStartGuideWindow()
        {
            InitializeComponent();
        }
    }
}
