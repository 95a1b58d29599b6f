/*
 * Lets the user pick one of the loaded regions and stores it in RegionsServer.SelectedRegion,
 * which the account and update code read to build their addresses.
 */
using System.Windows;
using System.Windows.Controls;
using BelviTroApi.Servers;

namespace BelriDex.Dialogs
{
    /// <summary>
    /// Interaction logic for RegionWindow.xaml: picks RegionsServer.SelectedRegion from the loaded regions.
    /// </summary>
    public partial class RegionWindow : Window
    {
        public RegionWindow()
        {
            InitializeComponent();
            // Without a loaded region list, the box gets no items.
            if (RegionsServer.Instance != null)
            {
                cboRegion.ItemsSource = RegionsServer.Instance.Regions;
            }
        }

        private void cboRegion_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // OK is enabled only while a region is chosen.
            btnOk.IsEnabled = cboRegion.SelectedItem != null;
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            RegionsServer.SelectedRegion = (RegionsServer.RegionData)cboRegion.SelectedItem;
            DialogResult = true;
        }
    }
}
