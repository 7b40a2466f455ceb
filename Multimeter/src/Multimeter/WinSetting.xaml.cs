/*
 * Dialog that edits a DevSetting. The constructor shows the passed setting as radio buttons and as
 * a sample interval split into a value and a unit. btnOK_Click builds a new DevSetting into config
 * and closes the dialog with DialogResult true. The passed setting object is only read, never
 * changed.
 */
using System.Windows;
using System.Windows.Controls;

namespace Multimeter
{
    /// <summary>
    /// WinSetting.xaml 的交互逻辑
    /// </summary>
    public partial class WinSetting : Window
    {
        /// <summary>
        /// Starts as a default DevSetting and is replaced only on OK, so after Cancel it holds
        /// defaults rather than the passed values.
        /// </summary>
        public DevSetting config = new DevSetting();
        public WinSetting(DevSetting setting)
        {
            InitializeComponent();
            // The items are boxed ints from 1 to 60; SelectedItem below finds a match by value
            // equality.
            for (int i = 1; i <= 60; i++)
            {
                txtSampleTime.Items.Add(i);
            }
            // Index 0 is seconds and index 1 is minutes, and btnOK_Click relies on this order.
            txtSampleTimeUnit.Items.Add(this.FindResource("btnSecond") as string);
            txtSampleTimeUnit.Items.Add(this.FindResource("btnMinute") as string);
            if (setting.CirculateLogging)
            {
                btnLogOn.IsChecked = true;
            }
            else
            {
                btnLogOff.IsChecked = true;
            }
            // For example, 45 selects seconds with item 45, and 120 selects minutes with item 2.
            if (setting.SampleTime < 60)
            {
                txtSampleTimeUnit.SelectedIndex = 0;
                txtSampleTime.SelectedItem = setting.SampleTime;
            }
            else
            {
                txtSampleTimeUnit.SelectedIndex = 1;
                txtSampleTime.SelectedItem = setting.SampleTime / 60;
            }
            if (setting.AutoPowerOff)
            {
                btnPowerOn.IsChecked = true;
            }
            else
            {
                btnPowerOff.IsChecked = true;
            }
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            config = new DevSetting();
            config.CirculateLogging = btnLogOn.IsChecked == true;
            int time = int.Parse(txtSampleTime.SelectedItem.ToString());
            // A minutes selection is converted back to seconds, so item 5 with minutes gives 300.
            time = txtSampleTimeUnit.SelectedIndex == 0 ? time : time * 60;
            config.SampleTime = time;
            config.AutoPowerOff = btnPowerOn.IsChecked == true;
            // Setting DialogResult on a window shown with ShowDialog closes it and makes
            // ShowDialog return true.
            this.DialogResult = true;
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            // Closing without setting DialogResult makes ShowDialog return false, and config is
            // left as it was.
            this.Close();
        }
    }
}
