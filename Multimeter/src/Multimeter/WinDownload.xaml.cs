using System.Windows;

namespace Multimeter
{
    /// <summary>
    /// Lets the user pick which logger group to download; MainWindow fills Cbo_Group and reads
    /// its SelectedIndex after ShowDialog returns true.
    /// </summary>
    public partial class WinDownload : Window
    {
        public WinDownload()
        {
            InitializeComponent();
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
}
