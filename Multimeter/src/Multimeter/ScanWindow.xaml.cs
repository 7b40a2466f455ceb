using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using BluetoothLE;

namespace Multimeter
{
    /// <summary>
    /// ScanWindow.xaml 的交互逻辑：搜索蓝牙万用表、连接、断开，收发数据
    /// </summary>
    public partial class ScanWindow : Window
    {
        #region Member
        public delegate void ProgressCallBack(float progress);

        public delegate void ConnectChange(bool status);

        public delegate void DataCallBack(_9979wrap.DataBase data);

        /// <summary>
        /// Progress of the running scan, 0 to 100, raised on the UI thread; 100 when it ends.
        /// </summary>
        public event ProgressCallBack progressCallBack;

        /// <summary>
        /// Raised on the thread that connected or disconnected: true once the link is up and
        /// before the first reading, false after it is gone.
        /// </summary>
        public event ConnectChange connectChange;

        /// <summary>
        /// Gets every record decoded from the meter's notifications, on the notifying thread.
        /// </summary>
        public DataCallBack dataCallBack = null;

        public _9979wrap.DataPrase dataPrase = new _9979wrap.DataPrase();

        /// <summary>
        /// True while the data logger downloads; no scan starts or goes on meanwhile.
        /// </summary>
        public bool downloading = false;//正在下载数据，不扫描

        private const double ScanTime = 10000;//扫描时长 ms

        private BleAdapter adapter = null;

        private volatile BleDevice device = null;//已连接的设备

        private bool connecting = false;

        private ObservableCollection<BleDevice> devices = new ObservableCollection<BleDevice>();

        private DispatcherTimer scanTimer = new DispatcherTimer();

        private DateTime scanStart;

        private bool closeForGood = false;

        private bool closed = false;
        #endregion

        #region 初始化
        public ScanWindow()
        {
            // Page_Main catches this where the machine has no Bluetooth LE.
            adapter = BleAdapter.GetDefault();
            if (adapter == null)
            {
                throw new PlatformNotSupportedException("Bluetooth LE");
            }
            InitializeComponent();
            lstDevice.ItemsSource = devices;
            adapter.DeviceFound += adapter_DeviceFound;
            dataPrase.praseEvent += dataPrase_praseEvent;
            scanTimer.Interval = TimeSpan.FromMilliseconds(200);
            scanTimer.Tick += scanTimer_Tick;
            Closed += (sender, e) => closed = true;
        }
        #endregion

        #region 扫描
        private void StartScan()
        {
            if (downloading)
            {
                return;
            }
            // A new scan lists afresh; the connected meter no longer advertises, so it stays.
            for (int i = devices.Count - 1; i >= 0; i--)
            {
                if (devices[i] != device)
                {
                    devices.RemoveAt(i);
                }
            }
            scanStart = DateTime.Now;
            adapter.StartScan();
            scanTimer.Start();
            Progress(0);
        }

        private void StopScan()
        {
            if (scanTimer.IsEnabled)
            {
                scanTimer.Stop();
                adapter.StopScan();
                Progress(100);
            }
        }

        private void scanTimer_Tick(object sender, EventArgs e)
        {
            double progress = (DateTime.Now - scanStart).TotalMilliseconds * 100 / ScanTime;
            if (progress >= 100 || downloading)
            {
                StopScan();
            }
            else
            {
                Progress((float)progress);
            }
        }

        private void Progress(float progress)
        {
            prgScan.Value = progress;
            if (progressCallBack != null)
            {
                progressCallBack(progress);
            }
        }

        private void adapter_DeviceFound(BleDevice found)
        {
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                if (scanTimer.IsEnabled && !devices.Contains(found))
                {
                    devices.Add(found);
                }
            }));
        }
        #endregion

        #region 连接、断开
        private void Connect(BleDevice selected)
        {
            if (selected == null || selected == device || connecting)
            {
                return;
            }
            StopScan();
            Disconnect();
            connecting = true;
            SetState("scanConnecting", selected.Name);
            selected.ConnectionChanged += device_ConnectionChanged;
            selected.ValueChanged += device_ValueChanged;
            // Connecting takes time on a real link, so it runs off the UI thread.
            Task.Factory.StartNew(() =>
            {
                bool ok = selected.Connect();
                if (!ok)
                {
                    selected.ConnectionChanged -= device_ConnectionChanged;
                    selected.ValueChanged -= device_ValueChanged;
                }
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    connecting = false;
                    if (!ok)
                    {
                        SetState("scanFailed", selected.Name);
                    }
                }));
            });
        }

        private void Disconnect()
        {
            BleDevice connected = device;
            if (connected != null)
            {
                connected.Disconnect();
            }
        }

        /// <summary>
        /// Also raised when the link drops by itself.
        /// </summary>
        private void device_ConnectionChanged(BleDevice sender, bool connected)
        {
            if (connected)
            {
                device = sender;
            }
            else
            {
                sender.ConnectionChanged -= device_ConnectionChanged;
                sender.ValueChanged -= device_ValueChanged;
                device = null;
            }
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                SetState(connected ? "scanConnected" : "scanDisconnected", connected ? sender.Name : "");
            }));
            if (connectChange != null)
            {
                connectChange(connected);
            }
        }

        private void SetState(string key, string name)
        {
            txtState.SetResourceReference(TextBlock.TextProperty, key);
            txtDevice.Text = name;
        }
        #endregion

        #region 数据收发
        /// <summary>
        /// A notification may hold part of a frame or several; DataPrase joins them.
        /// </summary>
        private void device_ValueChanged(BleDevice sender, byte[] value)
        {
            lock (dataPrase)
            {
                try
                {
                    dataPrase.Enqueue(value);
                }
                catch (Exception ex)
                {
                    // A frame the parser cannot place (an 0xA8 with no group heads, say) must
                    // not end the notifying thread and with it the program.
                    var p = new logging();
                    p.WriterLine(ex.Message, true);
                }
            }
        }

        private void dataPrase_praseEvent(_9979wrap.DataBase data)
        {
            if (dataCallBack != null)
            {
                dataCallBack(data);
            }
        }

        /// <summary>
        /// Writes a command to the connected meter; without a connection nothing is sent.
        /// </summary>
        public void SendCmd(byte[] cmd)
        {
            BleDevice connected = device;
            if (connected != null)
            {
                connected.Write(cmd);
            }
        }
        #endregion

        #region 按钮
        private void btnSearch_Click(object sender, RoutedEventArgs e)
        {
            StartScan();
        }

        private void btnConnect_Click(object sender, RoutedEventArgs e)
        {
            Connect(lstDevice.SelectedItem as BleDevice);
        }

        private void lstDevice_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Connect(lstDevice.SelectedItem as BleDevice);
        }

        private void btnDisconnect_Click(object sender, RoutedEventArgs e)
        {
            Disconnect();
        }
        #endregion

        #region 显示、关闭
        /// <summary>
        /// Each showing starts a scan while no meter is connected.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (IsVisible && device == null && !connecting)
            {
                StartScan();
            }
        }

        /// <summary>
        /// The window is shown modally again and again, so closing it only hides it.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            StopScan();
            if (!closeForGood)
            {
                e.Cancel = true;
                Hide();
            }
        }

        /// <summary>
        /// Disconnects the meter and closes the window for good.
        /// </summary>
        public void CloseWindow()
        {
            closeForGood = true;
            StopScan();
            Disconnect();
            adapter.DeviceFound -= adapter_DeviceFound;
            if (!closed)
            {
                Close();
            }
        }
        #endregion
    }
}
