using System.ComponentModel;
using System.Windows;

namespace Multimeter
{
    /// <summary>
    /// Shows the data-logger download progress (0 to 100) in the ProgressBar progress. MainWindow
    /// keeps one instance and shows and collapses it for each download.
    /// </summary>
    public partial class ProgressWindow : Window
    {
        public ProgressWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The window is shown again by later downloads, which a closed window refuses, so
        /// closing only hides it.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            e.Cancel = true;
            Visibility = Visibility.Collapsed;
        }
    }
}
