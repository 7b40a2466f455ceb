/*
 * Drives the main multimeter page. Decoded meter records arrive from the Bluetooth scan window and
 * are shown on the LCD control. On each tick of SamplingTimer, what the LCD shows is copied into
 * the shared ObsCollect list and onto curve 0 of a ZedGraph chart. MeterDataCallBack converts a
 * record into MeterData, updates the LCD on the UI thread and sets IsPrasing;
 * SamplingTimer_Elapsed samples only while IsConnnected and IsPrasing are both true, then clears
 * IsPrasing, so a tick normally waits for a fresh packet. The timer runs from construction, so the
 * list and chart fill whenever a device is connected. Checking btnSampling clears them and picks
 * an output file; unchecking it, by hand or when SamplingStopTime passes, exports ObsCollect to
 * xlsx, csv or txt using the sampling settings read from xmlConfig.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using ZedGraph;

namespace Multimeter
{
    /// <summary>
    /// Page_Main.xaml 的交互逻辑
    /// </summary>
    public partial class Page_Main : UserControl
    {
        #region Memmber

        /// <summary>
        /// Signature matches DisplayMsg below: a message kind and its text.
        /// </summary>
        public delegate void DisplayMsgDelegate(MsgType msgType, string msg);

        /// <summary>
        /// Static handle to lstView, set in the constructor, so it refers to the most recently
        /// built page.
        /// </summary>
        public static ListView listView;

        /// <summary>
        /// Static handle to zedControl1, set in the constructor the same way as listView.
        /// </summary>
        public static ZedGraphControl zedControl;

        /// <summary>
        /// Set in the constructor or in btn_Scan_Click. It stays null when ScanWindow construction
        /// throws, and btn_Scan_Click retries construction in that case.
        /// </summary>
        public static ScanWindow scanWindow = null;

        /// <summary>
        /// Rows shown in lstView and exported to file. It is static, so every page instance shares
        /// one list. Each sampling tick adds a main row plus up to three secondary rows that repeat
        /// the main row's No.
        /// </summary>
        public static ObservableCollection<ListData> ObsCollect = new ObservableCollection<ListData>();//数据集合

        /// <summary>
        /// True once a ScanWindow was built without throwing. btn_Scan_Click uses it to choose
        /// between showing the window and retrying construction; btnTest_Click forces it on.
        /// </summary>
        public static bool IsBluetoothLE = false;//是否低功耗蓝牙

        /// <summary>
        /// Handshake flag. MeterDataCallBack sets it after the LCD shows a new packet, and
        /// SamplingTimer_Elapsed clears it when it takes a sample.
        /// </summary>
        public bool IsPrasing = false;//是否正在处理数据

        /// <summary>
        /// Set by Window_Closing so that a tick already running on the timer thread does no UI
        /// work.
        /// </summary>
        public bool formClosing = false;//窗口是否关闭

        /// <summary>
        /// True only between a confirmed file choice in btnSampling_Checked and the next
        /// btnSampling_Unchecked. It gates the stop-time check in the tick and the file write on
        /// uncheck.
        /// </summary>
        public bool IsCanSampling = false;//是否正在采样

        /// <summary>
        /// File picked when recording starts; btnSampling_Unchecked writes the collected rows to
        /// it.
        /// </summary>
        public string FileSavePath = "";//数据记录文件存储路径

        /// <summary>
        /// 1-based filter index from the recording dialog: 1 is xlsx, 2 is csv and 3 is txt. Any
        /// other value makes btnSampling_Unchecked write nothing and report failure.
        /// </summary>
        public int FileSaveType = 0;//数据记录文件结尾类型

        /// <summary>
        /// Registered with default false. OnIsConnnectedChanged runs when the value changes, and
        /// SamplingTimer_Elapsed and btnSampling_Checked read it through the IsConnnected wrapper.
        /// </summary>
        public static readonly DependencyProperty IsConnnectedProperty = DependencyProperty.Register(
            "IsConnnected", typeof(Boolean), typeof(Page_Main), new UIPropertyMetadata(false, OnIsConnnectedChanged));

        /// <summary>
        /// Recording end time: now plus the configured hours and minutes. It is recomputed whenever
        /// the sampling settings are read.
        /// </summary>
        public DateTime SamplingStopTime = DateTime.Now;//采样结束时间

        /// <summary>
        /// A System.Timers.Timer raises Elapsed on a thread-pool thread, which is why the handler
        /// marshals onto the Dispatcher. Its interval is the configured rate in mode 0 and 10 ms in
        /// mode 1.
        /// </summary>
        public System.Timers.Timer SamplingTimer = new System.Timers.Timer();//采样定时间

        /// <summary>
        /// Follows the status passed to connectChange.
        /// </summary>
        public bool IsConnecting = false;//是否正在连接
        #endregion 
        /// <summary>
        /// Host window, used for dialog ownership, the scan button image and the progress window.
        /// </summary>
        MainWindow ownerWindow = null;

        public int progressAll = 1;

        public int errorCount = 30;//允许的错误次数 
        #region Page_Main  初始化
        /// <summary>
        /// Wires the controls, chart and scan window, then starts the sampling timer from the saved
        /// settings, so the live list and chart run before any recording is started.
        /// </summary>
        public Page_Main(MainWindow main)
        {
            // InitializeComponent must run first because zedControl1, lstView and meterLCD are
            // created by it.
            InitializeComponent();

            ownerWindow = main;

            zedControl = zedControl1;

            // Builds the three curves. The timer handler indexes CurveList[0], so this must run
            // before the timer starts below.
            ZedGraphInit();

            listView = lstView;
            // Binding the static collection makes rows added by the timer appear in the list
            // without further code.
            lstView.ItemsSource = ObsCollect;

            // A throw here leaves scanWindow null and IsBluetoothLE false. The page still loads,
            // and btn_Scan_Click retries construction later.
            try
            {
                scanWindow = new ScanWindow();
                // Progress, connection and data events from the scan window flow into
                // progressCall, connectChange and MeterDataCallBack.
                scanWindow.progressCallBack += new ScanWindow.ProgressCallBack(progressCall);
                scanWindow.connectChange += new ScanWindow.ConnectChange(connectChange);
                scanWindow.dataCallBack = new ScanWindow.DataCallBack(MeterDataCallBack);
                IsBluetoothLE = true;
            }
            catch
            {
                IsBluetoothLE = false;
            }

            // With AutoReset the ticks repeat until Stop; each tick decides by itself whether
            // there is anything to sample.
            SamplingTimer.Elapsed += SamplingTimer_Elapsed;
            SamplingTimer.AutoReset = true;
            //获取设置的 时间间隔
            xmlConfig config = new xmlConfig();
            // Config values arrive as strings. Convert.ToInt32 turns them into numbers below and
            // throws on non-numeric text.
            string rateMin = config.ReadConfig("SamplingRateMin");//采样 分钟
            string rateSec = config.ReadConfig("SamplingRateSec");//采样 秒
            string timeHour = config.ReadConfig("SamplingTimeH");//采样 小时
            string timeMin = config.ReadConfig("SamplingTimeMin");//采样 分钟

            // int.Parse throws on a missing or non-numeric mode, which makes the constructor fail.
            int samplingMode = int.Parse(config.ReadConfig("SamplingMode"));//采样模式
            // Modes other than 0 and 1 leave the timer stopped, so nothing is sampled until
            // Setting or a recording start reads a valid mode.
            switch (samplingMode)
            {
                // Mode 0 ticks at the configured rate. Example: a rate of 0 min 5 s gives 5000 ms,
                // and a duration of 1 h 30 min puts the stop time 90 minutes from now. A rate of 0
                // min 0 s gives 0 ms, which Timer.Interval rejects with an ArgumentException.
                case 0://按设置频率采样
                    TimeSpan ts2 = new TimeSpan(Convert.ToInt32(timeHour), Convert.ToInt32(timeMin), 0);
                    TimeSpan ts = new TimeSpan(0, Convert.ToInt32(rateMin), Convert.ToInt32(rateSec));
                    SamplingStopTime = DateTime.Now.Add(ts2);
                    SamplingTimer.Interval = ts.TotalMilliseconds;
                    SamplingTimer.Start();
                    break;
                // Mode 1 polls every 10 ms. A tick does nothing until IsPrasing is set, so
                // sampling follows the pace at which the device sends packets.
                case 1: //  按设备响应速率采样
                    TimeSpan ts3 = new TimeSpan(Convert.ToInt32(timeHour), Convert.ToInt32(timeMin), 0);
                    SamplingStopTime = DateTime.Now.Add(ts3);
                    SamplingTimer.Interval = 10;
                    SamplingTimer.Start();
                    break;
            }
        }
        #endregion


        /// <summary>
        /// Writes every key of the last merged resource dictionary containing menuFile to the
        /// console. Last throws InvalidOperationException when no merged dictionary holds that key.
        /// </summary>
        public void printXaml()
        {
            ResourceDictionary dict = Application.Current.Resources.MergedDictionaries
    .Where(d => d.Contains("menuFile"))//筛选
    .Last();
            foreach (var key in dict.Keys)
            {
                var lbl = dict[key.ToString()].ToString();
                Console.WriteLine(key.ToString());
            }
            
        }

        #region 测试按钮
        /// <summary>
        /// Pushes a fixed packet straight into scanWindow.dataPrase and forces the connected state,
        /// so the parse and display path can run without a device. Needs scanWindow to be non-null.
        /// </summary>
        private void btnTest_Click(object sender, RoutedEventArgs e)
        {
            byte[] buffer = { 0xa0, 0x80, 0x12, 0x02, 0x3d, 0x8a, 0x8b, 0x44, 0x00, 0x00, 0xfa, 0x43, 0x20, 0x6f, 0x40, 0x20, 0x03, 0x24, 0x08, 0x22, 0x07, 0x53, 0x54, 0x01, 0x56, 0x05, 0xa1 };
            IsConnnected = true;
            IsBluetoothLE = true;
            scanWindow.dataPrase.Enqueue(buffer);
        }

        #endregion

        #region 采样定时器
        /// <summary>
        /// Copies the LCD's current readings into ObsCollect and plots the main reading on curve 0.
        /// All UI work runs inside a Dispatcher call, and every exception in the body is swallowed
        /// by the catch at its end. When that happens, the tick keeps whatever rows it had already
        /// added.
        /// </summary>
        private void SamplingTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            if (!formClosing)
            {
                // Invoke runs the body on the UI thread and blocks this pool thread until it ends,
                // so overlapping ticks are handled one after another there.
                this.Dispatcher.Invoke(new Action(() =>
                {
                    // Sample only with a live connection and a packet the LCD has shown that no
                    // tick has taken yet.
                    if (IsConnnected && IsPrasing)
                    {
                        // Cleared before the work, so the next tick waits for the next packet.
                        IsPrasing = false;
                        try
                        {
                            // At the recording end, unchecking the button runs
                            // btnSampling_Unchecked at once: it stops the timer, writes the file
                            // and restarts the timer before this tick goes on, so the row this
                            // tick adds comes after the export. IsPrasing is set again, so the
                            // following tick samples without waiting for a new packet.
                            if (IsCanSampling && DateTime.Now > SamplingStopTime)
                            {
                                btnSampling.IsChecked = false;
                                IsPrasing = true;
                            }
                            //序号
                            ListData samplingData = new ListData();
                            // An empty list starts numbering at 1.
                            if (ObsCollect.Count == 0)
                            {
                                samplingData.No = "1";
                                // The legend takes the unit the LCD shows now.
                                samplingData.Unit = meterLCD.lblMainUnit.Content.ToString();
                                zedControl1.GraphPane.CurveList[0].Label.Text = samplingData.Unit;
                                Console.WriteLine(samplingData.Unit);
                                // The two device unit codes VE and Ω@ get readable legend names;
                                // any other unit is shown as it is.
                                switch (samplingData.Unit)
                                {
                                    case "VE":
                                        zedControl1.GraphPane.CurveList[0].Label.Text = "Diode V";
                                        break;
                                    case "Ω@":
                                        zedControl1.GraphPane.CurveList[0].Label.Text = "Buzzing Ω";
                                        break;
                                    default:
                                        break;
                                }
                            }
                            else
                            {
                                // The next number is the last row's No plus one. Secondary rows
                                // reuse their main row's No, so this still counts whole samples.
                                // Example: sample 4 with two secondary rows leaves three rows
                                // numbered 4, and the next main row gets 5.
                                samplingData.No = Convert.ToString(Convert.ToInt32(ObsCollect.Last().No) + 1);
                            }
                            //数值
                            samplingData.Value = meterLCD.lblMainValue.Content.ToString();
                            //标识
                            if (meterLCD.lblMainSybol.Content.ToString() == "")
                            {
                                samplingData.Flag = meterLCD.lblMainSybol.Content.ToString() + meterLCD.lblGlobalSybol.Content.ToString();
                            }
                            else
                            {
                                samplingData.Flag = meterLCD.lblMainSybol.Content.ToString() + " " + meterLCD.lblGlobalSybol.Content.ToString();
                            }
                            //单位
                            samplingData.Unit = meterLCD.lblMainUnit.Content.ToString();
                            // Same renaming as the legend, applied here to the stored row.
                            switch (samplingData.Unit)
                            {
                                case "VE":
                                    samplingData.Unit = "Diode V";
                                    break;
                                case "Ω@":
                                    samplingData.Unit = "Buzzing Ω";
                                    break;
                                default:
                                    break;
                            }
                            //时间
                            samplingData.Time = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss");
                            ObsCollect.Add(samplingData);
                            //判断次要数据
                            if (meterLCD.lblSupValue.Content.ToString() != "")
                            {
                                ListData samplingData1 = new ListData();
                                samplingData1.No = samplingData.No;
                                //数值
                                samplingData1.Value = meterLCD.lblSupValue.Content.ToString();
                                //标识
                                samplingData1.Flag = meterLCD.lblSupSybol.Content.ToString();
                                //单位
                                samplingData1.Unit = meterLCD.lblSupUnit.Content.ToString();
                                samplingData1.Time = samplingData.Time;
                                ObsCollect.Add(samplingData1);
                            }
                            if (meterLCD.lblSupValue2.Content.ToString() != "")
                            {
                                ListData samplingData2 = new ListData();
                                samplingData2.No = samplingData.No;
                                //数值
                                samplingData2.Value = meterLCD.lblSupValue2.Content.ToString();
                                //标识
                                samplingData2.Flag = meterLCD.lblSupSybol2.Content.ToString();
                                //单位
                                samplingData2.Unit = meterLCD.lblSupUnit2.Content.ToString();
                                samplingData2.Time = samplingData.Time;
                                ObsCollect.Add(samplingData2);
                            }

                            if (meterLCD.lblSupValue3.Content.ToString() != "")
                            {
                                ListData samplingData3 = new ListData();
                                samplingData3.No = samplingData.No;
                                //数值
                                samplingData3.Value = meterLCD.lblSupValue3.Content.ToString();
                                //标识
                                samplingData3.Flag = meterLCD.lblSupSybol3.Content.ToString();
                                //单位
                                samplingData3.Unit = meterLCD.lblSupUnit3.Content.ToString();
                                samplingData3.Time = samplingData.Time;
                                ObsCollect.Add(samplingData3);
                            }
                            // Keeps the newest row in view unless the mouse is captured inside the
                            // list, so the view does not jump during a drag.
                            if (lstView.Items.Count != 0 && !lstView.IsMouseCaptureWithin)
                            {
                                lstView.ScrollIntoView(lstView.Items[lstView.Items.Count - 1]);
                            }
                            //曲线采样
                            float drawData = 0;
                            // The chart plots entry 0 of the LCD's last data. With no entries, the
                            // tick adds rows but no point.
                            if (meterLCD.LastSamplingData.Data.Count != 0)
                            {
                                switch (meterLCD.LastSamplingData.Data[0].StrValue)
                                {
                                    // OL maps to int.MaxValue so it takes the clipped branch
                                    // below. Any other text goes through float.Parse; text that
                                    // float.Parse rejects throws, and the catch ends the tick with
                                    // the rows already added but no point.
                                    case "OL":
                                        drawData = int.MaxValue;
                                        break;
                                    default:
                                        drawData = float.Parse(meterLCD.LastSamplingData.Data[0].StrValue);
                                        break;
                                }
                                //画图
                                double x = zedControl1.GraphPane.CurveList[0].Points.Count;
                                bool isDraw = true;
                                // Values at or beyond the int range are plotted at that edge and
                                // skip the axis update, so an OL reading does not stretch the
                                // scale.
                                if (drawData >= int.MaxValue)
                                {
                                    zedControl1.GraphPane.CurveList[0].AddPoint(x, int.MaxValue);
                                    isDraw = false;
                                }
                                if (drawData <= int.MinValue)
                                {
                                    zedControl1.GraphPane.CurveList[0].AddPoint(x, int.MinValue);
                                    isDraw = false;
                                }
                                if (isDraw)
                                {
                                    zedControl1.GraphPane.CurveList[0].AddPoint(x, drawData);
                                    // The Y range only widens, and a new extreme is padded by 10%.
                                    // Example: Max 1 and a reading of 5 give Max 5.5; Min -1 and a
                                    // reading of -3 give Min -3.3. Readings inside the range leave
                                    // it unchanged.
                                    double maxY = Math.Max(zedControl1.GraphPane.YAxis.Scale.Max, drawData);
                                    if (maxY != zedControl1.GraphPane.YAxis.Scale.Max)
                                    {
                                        zedControl1.GraphPane.YAxis.Scale.Max = maxY * 1.1;
                                    }
                                    double minY = Math.Min(zedControl1.GraphPane.YAxis.Scale.Min, drawData);
                                    if (minY != zedControl1.GraphPane.YAxis.Scale.Min)
                                    {
                                        zedControl1.GraphPane.YAxis.Scale.Min = minY * 1.1;
                                    }
                                }
                                // The legend is rewritten on every plotted sample, so it follows
                                // unit changes during a run.
                                zedControl1.GraphPane.CurveList[0].Label.Text = meterLCD.lblMainUnit.Content.ToString();
                                //图表集换名称
                                switch (meterLCD.lblMainUnit.Content.ToString())
                                {
                                    case "VE":
                                        zedControl1.GraphPane.CurveList[0].Label.Text = "Diode V";
                                        break;
                                    case "Ω@":
                                        zedControl1.GraphPane.CurveList[0].Label.Text = "Buzzing Ω";
                                        break;
                                    default:
                                        break;
                                }
                                // AxisChange recalculates the axes after the scale edits, and
                                // Refresh repaints the control.
                                zedControl1.AxisChange();
                                zedControl1.Refresh();
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                }));
            }
        }
        #endregion

        #region  设备连接状态
        /// <summary>
        /// CLR wrapper for IsConnnectedProperty. connectChange and btnTest_Click set it; the
        /// sampling code reads it.
        /// </summary>
        public bool IsConnnected
        {
            get { return (bool)GetValue(IsConnnectedProperty); }
            set
            {
                SetValue(IsConnnectedProperty, value);
            }
        }

        /// <summary>
        /// Writes the new value back through the wrapper. The value is already equal, so WPF raises
        /// no further change for it.
        /// </summary>
        private static void OnIsConnnectedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Page_Main page = d as Page_Main;
            page.IsConnnected = (bool)e.NewValue;
        }


        /// <summary>
        /// Called by the scan window when the connection changes, and marshalled to the UI thread
        /// because it touches controls. A connect switches the scan button image. A disconnect
        /// restores the other image and zeroes the LCD's DataCount. In both cases status is copied
        /// into IsConnnected, the LCD and IsConnecting, and IsConnnected gates sampling in
        /// SamplingTimer_Elapsed.
        /// </summary>
        void connectChange(bool status)
        {
            this.Dispatcher.Invoke(new Action(() =>
            {
                if (status)
                {
                    (ownerWindow.btnScan.Background as ImageBrush).ImageSource = new System.Windows.Media.Imaging.BitmapImage(new Uri("pack://application:,,,/Resource/ble2.png"));
                }
                else
                {
                    (ownerWindow.btnScan.Background as ImageBrush).ImageSource = new System.Windows.Media.Imaging.BitmapImage(new Uri("pack://application:,,,/Resource/ble.png"));
                    meterLCD.DataCount = 0;
                }
                IsConnnected = status;
                meterLCD.IsConnect = status;//LCD是否连接
                IsConnecting = status;//是否正在连接
                Console.WriteLine("connectChange:" + status.ToString());
            }));
        }
        #endregion

        #region 
        void progressCall(float progress)
        {

        }
        #endregion

        #region 图表截图
        /// <summary>
        /// Shared Click handler for the chart's three menu items, told apart by Index in the order
        /// they were added in ZedGraphInit. Index 0 copies the chart to the clipboard and confirms
        /// with a localized message. Index 1 opens ZedGraph's save dialog. Index 2 zooms all the
        /// way out.
        /// </summary>
        private void saveImg(object sender, EventArgs e)
        {
            System.Windows.Forms.MenuItem mItem = sender as System.Windows.Forms.MenuItem;
            switch (mItem.Index)
            {
                case 0:
                    this.zedControl1.Copy(false);
                    string msgCopy = this.FindResource("msgCopy") as string;
                    MessageBox.Show(msgCopy);

                    break;
                case 1:
                    zedControl1.SaveAs();
                    break;
                case 2:
                    zedControl1.ZoomOutAll(zedControl1.GraphPane);
                    break;
                default:
                    break;
            }
        }
        /// <summary>
        /// Relabels the items from the current resources each time the menu opens, so the menu
        /// follows a language switch. The index order must match ZedGraphInit.
        /// </summary>
        private void contextMenu_Popup(object sender, EventArgs e)
        {
            System.Windows.Forms.ContextMenu cm = sender as System.Windows.Forms.ContextMenu;
            cm.MenuItems[0].Text = this.FindResource("menuCopy") as string;
            cm.MenuItems[1].Text = this.FindResource("menuSave2") as string;
            cm.MenuItems[2].Text = this.FindResource("menuRestoreScale") as string;
        }
        #endregion

        #region 图表初始化
        /// <summary>
        /// Sets up the chart: a custom context menu, point tooltips, inward major ticks only, a
        /// starting Y range and three tagged curves. Only curve 0 is filled by the sampling tick.
        /// </summary>
        public void ZedGraphInit()
        {
            PointPairList list1 = new PointPairList();//主数据
            PointPairList list2 = new PointPairList();//辅一数据
            PointPairList list3 = new PointPairList();//辅二数据
            //初始化菜单
            System.Windows.Forms.ContextMenu myContextMenu = new System.Windows.Forms.ContextMenu();
            myContextMenu.MenuItems.Add("Copy");
            myContextMenu.MenuItems.Add("SaveAs");
            myContextMenu.MenuItems.Add("RestoreScale");
            myContextMenu.Popup += contextMenu_Popup;
            myContextMenu.MenuItems[0].Click += saveImg;
            myContextMenu.MenuItems[1].Click += saveImg;
            myContextMenu.MenuItems[2].Click += saveImg;
            zedControl1.ContextMenu = myContextMenu;

            // With IsShowPointValues on, hovering a point asks zedControl1_PointValueEvent for its
            // text.
            zedControl1.PointValueEvent += zedControl1_PointValueEvent;
            zedControl1.IsShowPointValues = true;
            zedControl1.IsShowContextMenu = false;  //不显示右键菜单
            // Starting Y range is -1 to 1; SamplingTimer_Elapsed only widens it from there.
            zedControl1.GraphPane.YAxis.Scale.Max = 1;
            zedControl1.GraphPane.YAxis.Scale.Min = -1;
            zedControl1.GraphPane.XAxis.Scale.Min = 0;
            GraphPane zedPane = zedControl1.GraphPane;
            // Cleared before adding, so CurveList indexes 0, 1 and 2 are the three curves added
            // below.
            zedPane.CurveList.Clear();
            zedPane.GraphObjList.Clear();
            zedPane.Title.Text = " ";
            zedPane.XAxis.Title.Text = "";
            zedPane.YAxis.Title.Text = "";
            //关闭次要标记
            zedPane.XAxis.MinorGrid.IsVisible = false;
            zedPane.XAxis.MinorTic.IsOutside = false;
            zedPane.XAxis.MinorTic.IsInside = false;
            zedPane.XAxis.MinorTic.IsOpposite = false;
            zedPane.XAxis.MajorTic.IsOutside = false;
            zedPane.XAxis.MajorTic.IsInside = true;
            zedPane.XAxis.MajorTic.IsOpposite = false;

            zedPane.YAxis.MinorGrid.IsVisible = false;
            zedPane.YAxis.MinorTic.IsOutside = false;
            zedPane.YAxis.MinorTic.IsInside = false;
            zedPane.YAxis.MinorTic.IsOpposite = false;
            zedPane.YAxis.MajorTic.IsOutside = false;
            zedPane.YAxis.MajorTic.IsInside = true;
            zedPane.YAxis.MajorTic.IsOpposite = false;
            // Curve 0, a red line with small blue dots, holds the main reading. It is the curve
            // the timer fills and whose legend is shown.
            LineItem myCurve = zedControl1.GraphPane.AddCurve("V", list1, System.Drawing.Color.Red, ZedGraph.SymbolType.Circle);
            myCurve.Symbol.Size = 2;
            myCurve.Symbol.Fill = new Fill(System.Drawing.Color.Blue);

            LineItem myCurve2 = zedControl1.GraphPane.AddCurve("V", list2, System.Drawing.Color.SpringGreen, ZedGraph.SymbolType.None);
            myCurve2.Tag = 2;

            LineItem myCurve3 = zedControl1.GraphPane.AddCurve("V", list3, System.Drawing.Color.Blue, ZedGraph.SymbolType.None);
            myCurve3.Tag = 3;

            zedControl1.GraphPane.CurveList[0].Label.IsVisible = true;
            zedControl1.GraphPane.CurveList[1].Label.IsVisible = false;
            zedControl1.GraphPane.CurveList[2].Label.IsVisible = false;

            //设置数据类型
            zedControl1.GraphPane.CurveList[0].Tag = 1;
            zedControl1.GraphPane.CurveList[1].Tag = 2;
            zedControl1.GraphPane.CurveList[2].Tag = 3;

            zedPane.Border.IsVisible = true;
            // Axes are recalculated and the control repainted so the empty chart shows the
            // settings at once.
            zedControl1.AxisChange();
            zedControl1.Refresh();
        }

        #endregion

        #region 图表打点响应事件
        /// <summary>
        /// Builds the hover text for a chart point, and gives bar curves an empty string. It finds
        /// the first row whose No equals X + 1, which is the main row of that sample. First throws
        /// InvalidOperationException when no row matches. Only tag 1 yields text: number, value
        /// with unit, and time on three lines.
        /// </summary>
        string zedControl1_PointValueEvent(ZedGraphControl sender, GraphPane pane, CurveItem curve, int iPt)
        {
            string value = "";
            if (!curve.IsBar)
            {
                ListData data = ObsCollect.First(o => int.Parse(o.No) == curve[iPt].X + 1);
                switch ((int)curve.Tag)
                {
                    case 1://数值类型数据
                        value = "No.:" + data.No + "\r\n" + data.Value + " " + data.Unit + "\r\n" + data.Time;
                        break;
                    default:
                        break;
                }
            }
            return value;
        }
        #endregion

        #region 显示信息消息   
        /// <summary>
        /// Hands the update to a task that queues it on the Dispatcher without waiting, so callers
        /// on any thread return at once. Only MsgType.Status changes staMsg; other kinds are
        /// dropped.
        /// </summary>
        void DisplayMsg(MsgType msgType, string msg)
        {
            Task.Factory.StartNew(() =>
            {
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    switch (msgType)
                    {
                        case MsgType.Status:
                            staMsg.Content = msg;
                            break;
                        default:
                            break;
                    }

                }));
            });
        }
        #endregion

        #region 按钮
        private void btnClear_Click(object sender, RoutedEventArgs e)
        {
        }
        /// <summary>
        /// 数据记录按钮  导出
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void btnReport_Click(object sender, RoutedEventArgs e)
        {
            // The filter index is 1-based and follows the Filter order: 1 is xlsx, 2 is csv and 3
            // is txt.
            Microsoft.Win32.SaveFileDialog sf = new Microsoft.Win32.SaveFileDialog();
            sf.Filter = "*.xlsx|*.xlsx|*.csv|*.csv|*.txt|*.txt";
            if (sf.ShowDialog() == true)
            {
                // Conversion and writing run on a task. ObsCollect is copied with ToList, then
                // passed through ToResultModelLst and FillDataTable into a table for the chosen
                // helper. The helper's result decides between the success and failure messages.
                Task.Factory.StartNew(() =>
                {
                    string downFileName = sf.FileName;
                    ModelHandler<Cut_ListData> modelHandler = new ModelHandler<Cut_ListData>();
                    var rows = MainWindow.ToResultModelLst(ObsCollect.ToList());
                    var contentlist = modelHandler.FillDataTable(rows.ToList());
                    bool exported = false;
                    switch (sf.FilterIndex)
                    {
                        case 1:
                            exported = NPOIHelper.ExportDTtoExcel(contentlist, null, downFileName);
                            break;
                        case 2:
                            exported = CsvHelper.dt2csv(contentlist, downFileName);
                            break;
                        case 3:
                            exported = TxtHelper.dt2txt(contentlist, downFileName);
                            break;
                        default:
                            break;
                    }
                    if (exported)
                    {
                        string msgExport = this.FindResource("msgExport") as string;
                        MessageBox.Show(msgExport, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    }
                    else
                    {
                        string msgExport2 = this.FindResource("msgExport2") as string;
                        MessageBox.Show(msgExport2, "", MessageBoxButton.OK, MessageBoxImage.Hand);
                    }

                });
            }
        }
        #endregion 

        #region 菜单
        /// <summary>
        /// Dispatches on the clicked item's Name. menuFile runs the same export as btnReport_Click.
        /// menuHelp2 opens help.chm beside the executable and ignores a failure to start it.
        /// menuAbout shows the application's product version.
        /// </summary>
        private void menuFile_Click(object sender, RoutedEventArgs e)
        {
            MenuItem item = sender as MenuItem;
            switch (item.Name)
            {
                case "menuFile":
                    btnReport_Click(null, new RoutedEventArgs());
                    break;
                case "menuExit":
                    break;
                case "menuHelp2":
                    try
                    {
                        System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory + "help.chm");
                    }
                    catch
                    {
                    }
                    break;
                case "menuAbout":
                    string str = System.Windows.Forms.Application.ProductVersion;

                    str = string.Format("Version： {0}", str);
                    MessageBox.Show(str);
                    break;
                // The language choice is saved to config before App.UpdateCulture applies it, and
                // the two check marks are kept exclusive.
                case "menuZh":
                    new xmlConfig().WriteConfig("Language", "zh-CN");
                    App.UpdateCulture("zh-CN");
                    menuZh.IsChecked = true;
                    menuEn.IsChecked = false;
                    break;
                case "menuEn":
                    new xmlConfig().WriteConfig("Language", "en-US");
                    App.UpdateCulture("en-US");
                    menuZh.IsChecked = false;
                    menuEn.IsChecked = true;
                    break;
                case "menuLanguage":
                    break;
                case "menuSet":
                    break;
                default:
                    break;
            }
        }
        /// <summary>
        /// Any saved language other than en-US, including an empty value, checks Chinese.
        /// </summary>
        private void menuLanguage_Loaded(object sender, RoutedEventArgs e)
        {
            xmlConfig config = new xmlConfig();
            string sz_Language = config.ReadConfig("Language");
            if (sz_Language == "en-US")
            {
                menuEn.IsChecked = true;
                menuZh.IsChecked = false;
            }
            else
            {
                menuEn.IsChecked = false;
                menuZh.IsChecked = true;
            }
        }
        #endregion



        #region 用户控件【关闭】触发设备退出
        /// <summary>
        /// After the first render, config.IniReset runs and then the saved language is applied.
        /// </summary>
        private void Window_ContentRendered(object sender, EventArgs e)
        {
            xmlConfig config = new xmlConfig();
            config.IniReset();
            string sz_Language = config.ReadConfig("Language");
            App.UpdateCulture(sz_Language);
        }
        /// <summary>
        /// formClosing stops a running tick from touching the UI. The timer is stopped and
        /// disposed, and the scan window is closed, before Environment.Exit ends the whole process,
        /// background threads included.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            formClosing = true;
            SamplingTimer.Stop();
            SamplingTimer.Close();
            if (scanWindow != null)
            {
                scanWindow.Close();
            }
            Environment.Exit(0);//退出进程
        }

        private void Window_Closed(object sender, EventArgs e)
        {
           
        }

        #endregion
        #region 用户控件设备搜索
        /// <summary>
        /// With a working ScanWindow, opens it modally over the main window. Otherwise, when
        /// scanWindow is null, it retries construction once, wiring the same three callbacks as the
        /// constructor, and shows the msgBLE resource text on failure. When scanWindow exists but
        /// IsBluetoothLE is false, the click does nothing.
        /// </summary>
        public void btn_Scan_Click(object sender, RoutedEventArgs e)
        {
            if (IsBluetoothLE)
            {
                scanWindow.Owner = ownerWindow;
                scanWindow.ShowDialog();
            }
            else
            {
                if (scanWindow == null)
                {
                    try
                    {

                        scanWindow = new ScanWindow();
                        scanWindow.progressCallBack += new ScanWindow.ProgressCallBack(progressCall);
                        scanWindow.connectChange += new ScanWindow.ConnectChange(connectChange);
                        scanWindow.dataCallBack = new ScanWindow.DataCallBack(MeterDataCallBack);
                        IsBluetoothLE = true;
                    }
                    catch
                    {
                        IsBluetoothLE = false;
                        string msgBLE = this.FindResource("msgBLE").ToString();
                        MessageBox.Show(msgBLE);
                    }
                }
            }
        }
        #endregion

        #region 开始采样


        /// <summary>
        /// Starts a recording. Without a connection, or when the file dialog is cancelled, it
        /// unchecks the button again. That Unchecked call does nothing because IsCanSampling is
        /// still false.
        /// </summary>
        private void btnSampling_Checked(object sender, RoutedEventArgs e)
        {
            if (IsConnnected)
            {
                System.Windows.Forms.SaveFileDialog sf = new System.Windows.Forms.SaveFileDialog();
                sf.Filter = "*.xlsx|*.xlsx|*.csv|*.csv|*.txt|*.txt";
                // The default name is Record followed by twelve digits: the year, month, day, hour
                // and minute of now.
                sf.FileName = "Record"+DateTime.Now.ToString("yyyyMMddHHmm");
                if (sf.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    // Path and filter index are kept for btnSampling_Unchecked, which writes the
                    // file at the end.
                    FileSavePath = sf.FileName;
                    FileSaveType = sf.FilterIndex;
                    // Clearing the list and curve 0 restarts numbering at 1 and X at 0, which
                    // keeps the point-to-row mapping used for tooltips.
                    ObsCollect.Clear();
                    zedControl1.GraphPane.CurveList[0].Clear();
                    // Stopped before the new interval is set. It restarts only in mode 0 or 1; in
                    // any other mode IsCanSampling stays false and no recording runs.
                    SamplingTimer.Stop();
                    //获取设置的 时间间隔
                    xmlConfig config = new xmlConfig();
                    string rateMin = config.ReadConfig("SamplingRateMin");//采样 分钟
                    string rateSec = config.ReadConfig("SamplingRateSec");//采样 秒
                    string timeHour = config.ReadConfig("SamplingTimeH");//采样 小时
                    string timeMin = config.ReadConfig("SamplingTimeMin");//采样 分钟

                    int samplingMode = int.Parse(config.ReadConfig("SamplingMode"));//采样模式
                    switch (samplingMode)
                    {
                        // Same rate and duration rules as the constructor. IsCanSampling is set so
                        // the tick checks the stop time and the uncheck writes the file.
                        case 0://按设置频率采样
                            TimeSpan ts2 = new TimeSpan(Convert.ToInt32(timeHour), Convert.ToInt32(timeMin), 0);
                            TimeSpan ts = new TimeSpan(0, Convert.ToInt32(rateMin), Convert.ToInt32(rateSec));
                            SamplingStopTime = DateTime.Now.Add(ts2);
                            IsCanSampling = true;
                            SamplingTimer.Interval = ts.TotalMilliseconds;
                            SamplingTimer.Start();
                            break;
                        case 1: //  按设备响应速率采样
                            TimeSpan ts1 = new TimeSpan(Convert.ToInt32(timeHour), Convert.ToInt32(timeMin), 0);
                            SamplingStopTime = DateTime.Now.Add(ts1);
                            IsCanSampling = true;
                            SamplingTimer.Interval = 10;
                            SamplingTimer.Start();
                            break;
                    }
                }
                else
                {
                    btnSampling.IsChecked = false;
                }
            }
            else
            {
                btnSampling.IsChecked = false;
            }
        }

        /// <summary>
        /// Ends a recording and writes ObsCollect to the file chosen at the start. The timer is
        /// stopped during the export so no tick adds rows to the list being written, and restarted
        /// afterwards so live sampling continues. It runs on a manual uncheck or from the tick once
        /// SamplingStopTime passes.
        /// </summary>
        private void btnSampling_Unchecked(object sender, RoutedEventArgs e)
        {
            try
            {
                if (IsCanSampling)//采样中按钮关闭
                {
                    IsCanSampling = false;
                    //保存ObsCollect
                    SamplingTimer.Stop();
                    ModelHandler<Cut_ListData> modelHandler = new ModelHandler<Cut_ListData>();
                    // The cast needs ToResultModelLst to return a List<Cut_ListData>; any
                    // exception here lands in the catch below.
                    var rows = (List<Cut_ListData>)MainWindow.ToResultModelLst(ObsCollect);
                    var contentlist = modelHandler.FillDataTable(rows);
                    bool saved = false;
                    // Same 1-based type mapping as the export button. Any other value leaves saved
                    // false and shows the failure message.
                    switch(FileSaveType)
                    {
                        case 1:
                            saved = NPOIHelper.ExportDTtoExcel(contentlist, null, FileSavePath);
                            break;
                        case 2:
                            saved = CsvHelper.dt2csv(contentlist, FileSavePath);
                            break;
                        case 3:
                            saved = TxtHelper.dt2txt(contentlist, FileSavePath);
                            break;
                        default:
                            break;
                    }
                    SamplingTimer.Start();
                    // The helpers report a file they cannot write by their result.
                    if (!saved)
                    {
                        string msgExport2 = this.FindResource("msgExport2") as string;
                        MessageBox.Show(msgExport2, "", MessageBoxButton.OK, MessageBoxImage.Hand);
                    }
                }
            }
            catch (Exception ex)
            {
                // A failed save is reported. IsCanSampling is already false, so the recording ends
                // either way; the timer runs on for the live list and chart.
                SamplingTimer.Start();
                MessageBox.Show(ex.Message);
            }
        }

        #endregion

        #region 蓝牙连接数据回调数据处理
        /// <summary>
        /// Turns a decoded record into a MeterData: the common flags, then a Data list whose order
        /// depends on the record type. The timer charts Data[0] of the LCD's last data, so the
        /// first entry in each case is the plotted one. A type outside the switch leaves an empty
        /// MeterData, which is still sent to the LCD.
        /// </summary>
        public void MeterDataCallBack(_9979wrap.DataBase data)
        {
            string dataStr = "";
            MeterData meterData = new MeterData();
            switch ((MeterDataType)data.Type)
            {
                case MeterDataType.DataCommon:
                    _9979wrap.DataCommon dataCommon = (_9979wrap.DataCommon)data;
                    // A common record carries a single entry: the reading.
                    meterData.DataCount = 1;
                    meterData.Type = dataCommon.Type;
                    meterData.MeasType = dataCommon.MeasType;
                    meterData.IsHOLD = dataCommon.IsHOLD;
                    meterData.IsRANGE = dataCommon.IsRANGE;
                    meterData.IsLO = dataCommon.IsLO;

                    DetailData commonDetail = new DetailData();
                    commonDetail.Value = dataCommon.Value;
                    commonDetail.StrValue = dataCommon.StrValue;
                    commonDetail.Unit = dataCommon.Unit;

                    meterData.Data.Add(commonDetail);
                    dataStr = string.Format("IsHold:{0},IsRange:{1},Value:{2},Unit:{3},Time:{4},IsPm:{5},IsMDY:{6}",
                        dataCommon.IsHOLD, dataCommon.IsRANGE, dataCommon.StrValue, dataCommon.Unit, dataCommon.Time, dataCommon.Is24Hour, dataCommon.IsMDY);
                    break;
                case MeterDataType.DataMaxMin:
                    _9979wrap.DataMaxMin dataMaxMin = (_9979wrap.DataMaxMin)data;
                    // Entries in order: current reading, max, min, average, each with its own
                    // unit.
                    meterData.DataCount = 4;
                    meterData.Type = dataMaxMin.Type;
                    meterData.MeasType = dataMaxMin.MeasType;
                    meterData.IsHOLD = dataMaxMin.IsHOLD;
                    meterData.IsRANGE = dataMaxMin.IsRANGE;
                    meterData.IsLO = dataMaxMin.IsLO;

                    DetailData maxMinDetail = new DetailData();
                    maxMinDetail.Value = dataMaxMin.Value;
                    maxMinDetail.StrValue = dataMaxMin.StrValue;
                    maxMinDetail.Unit = dataMaxMin.Unit;
                    meterData.Data.Add(maxMinDetail);
                    DetailData maxDetail = new DetailData();
                    maxDetail.Value = dataMaxMin.MaxValue;
                    maxDetail.StrValue = dataMaxMin.StrMaxValue;
                    maxDetail.Unit = dataMaxMin.MaxUnit;
                    meterData.Data.Add(maxDetail);
                    DetailData minDetail = new DetailData();
                    minDetail.Value = dataMaxMin.MinValue;
                    minDetail.StrValue = dataMaxMin.StrMinValue;
                    minDetail.Unit = dataMaxMin.MinUnit;
                    meterData.Data.Add(minDetail);
                    DetailData avgDetail = new DetailData();
                    avgDetail.Value = dataMaxMin.AvgValue;
                    avgDetail.StrValue = dataMaxMin.StrAvgValue;
                    avgDetail.Unit = dataMaxMin.AvgUnit;
                    meterData.Data.Add(avgDetail);
                    dataStr = string.Format("IsHold:{0},IsRange:{1},Value:{2},Unit:{3},Max:{4},MaxUnit:{5},MaxTime{6},Min:{7},MinUnit:{8},MinTime:{9},Avg:{10},AvgUnit:{11},AvgTime:{12},StartTime:{13}",
                         dataMaxMin.IsHOLD, dataMaxMin.IsRANGE, dataMaxMin.StrValue, dataMaxMin.Unit, dataMaxMin.StrMaxValue, dataMaxMin.MaxUnit, dataMaxMin.MaxTime, dataMaxMin.StrMinValue, dataMaxMin.MinUnit, dataMaxMin.MinTime, dataMaxMin.StrAvgValue, dataMaxMin.AvgUnit, dataMaxMin.AvgTime, dataMaxMin.StartTime);
                    break;
                case MeterDataType.DataRel:
                    _9979wrap.DataRel dataRel = (_9979wrap.DataRel)data;
                    meterData.DataCount = 3;
                    meterData.Type = dataRel.Type;
                    meterData.MeasType = dataRel.MeasType;
                    meterData.IsHOLD = dataRel.IsHOLD;
                    meterData.IsRANGE = dataRel.IsRANGE;
                    meterData.IsLO = dataRel.IsLO;

                    DetailData relValueDetail = new DetailData();
                    relValueDetail.Value = dataRel.Value;
                    relValueDetail.StrValue = dataRel.StrValue;
                    DetailData refDetail = new DetailData();
                    refDetail.Value = dataRel.RefValue;
                    refDetail.StrValue = dataRel.StrRefValue;
                    DetailData relDetail = new DetailData();
                    relDetail.Value = dataRel.RelValue;
                    relDetail.StrValue = dataRel.StrRelValue;
                    relDetail.Unit = dataRel.Unit;
                    // For VE, only the relative entry keeps VE; the reference and measured values
                    // get plain V. Any other unit is copied to all three.
                    if (dataRel.Unit == "VE")
                    {
                        refDetail.Unit = "V";
                        relValueDetail.Unit = "V";
                    }
                    else
                    {
                        refDetail.Unit = dataRel.Unit;
                        relValueDetail.Unit = dataRel.Unit;
                    }

                    // The relative value is added first, so it is entry 0 and the plotted value,
                    // followed by the reference and the measured value.
                    meterData.Data.Add(relDetail);
                    meterData.Data.Add(refDetail);
                    meterData.Data.Add(relValueDetail);
                    dataStr = string.Format("IsHold:{0},IsRange:{1},Value:{2},RefValue:{3},RelValue:{4},Unit:{5},Time:{6},IsPm:{7},IsMDY:{8}",
                        dataRel.IsHOLD, dataRel.IsRANGE, dataRel.StrValue, dataRel.StrRefValue, dataRel.StrRelValue, dataRel.Unit, dataRel.Time, dataRel.Is24Hour, dataRel.IsMDY);
                    break;
                case MeterDataType.DataPeak:
                    _9979wrap.DataPeak dataPeak = (_9979wrap.DataPeak)data;
                    meterData.DataCount = 3;
                    meterData.Type = dataPeak.Type;
                    meterData.MeasType = dataPeak.MeasType;
                    meterData.IsHOLD = dataPeak.IsHOLD;
                    meterData.IsRANGE = dataPeak.IsRANGE;
                    meterData.IsLO = dataPeak.IsLO;

                    // Entries in order: reading, max, average, min, all with the record's single
                    // unit.
                    DetailData peakDetail = new DetailData();
                    peakDetail.Value = dataPeak.Value;
                    peakDetail.StrValue = dataPeak.StrValue;
                    peakDetail.Unit = dataPeak.Unit;
                    meterData.Data.Add(peakDetail);
                    DetailData peakMaxDetail = new DetailData();
                    peakMaxDetail.Value = dataPeak.MaxValue;
                    peakMaxDetail.StrValue = dataPeak.StrMaxValue;
                    peakMaxDetail.Unit = dataPeak.Unit;
                    meterData.Data.Add(peakMaxDetail);
                    DetailData peakAvgDetail = new DetailData();
                    peakAvgDetail.Value = dataPeak.AvgValue;
                    peakAvgDetail.StrValue = dataPeak.StrAvgValue;
                    peakAvgDetail.Unit = dataPeak.Unit;
                    meterData.Data.Add(peakAvgDetail);
                    DetailData peakMinDetail = new DetailData();
                    peakMinDetail.Value = dataPeak.MinValue;
                    peakMinDetail.StrValue = dataPeak.StrMinValue;
                    peakMinDetail.Unit = dataPeak.Unit;
                    meterData.Data.Add(peakMinDetail);

                    dataStr = string.Format("IsHold:{0},IsRange:{1},IsCF:{2},Value:{3},Unit:{4},Max:{5},MaxTime{6},Min:{7},MinTime:{8},Avg:{9},AvgTime:{10},StartTime:{11}",
                         dataPeak.IsHOLD, dataPeak.IsRANGE, dataPeak.IsLO, dataPeak.StrValue, dataPeak.Unit, dataPeak.StrMaxValue, dataPeak.MaxTime, dataPeak.StrMinValue, dataPeak.MinTime, dataPeak.StrAvgValue, dataPeak.AvgTime, dataPeak.StartTime);
                    break;
                case MeterDataType.DataDCAC:
                    _9979wrap.DataDCAC dataDCAC = (_9979wrap.DataDCAC)data;
                    meterData.DataCount = 3;
                    meterData.Type = dataDCAC.Type;
                    meterData.MeasType = dataDCAC.MeasType;
                    meterData.IsHOLD = dataDCAC.IsHOLD;
                    meterData.IsRANGE = dataDCAC.IsRANGE;
                    meterData.IsLO = dataDCAC.IsLO;

                    // Entries in order: DC, AC, then their combined value, each with its own unit.
                    DetailData dcDetail = new DetailData();
                    dcDetail.Value = dataDCAC.DCValue;
                    dcDetail.StrValue = dataDCAC.StrDCValue;
                    dcDetail.Unit = dataDCAC.DCUnit;
                    meterData.Data.Add(dcDetail);
                    DetailData acDetail = new DetailData();
                    acDetail.Value = dataDCAC.ACValue;
                    acDetail.StrValue = dataDCAC.StrACValue;
                    acDetail.Unit = dataDCAC.ACUnit;
                    meterData.Data.Add(acDetail);
                    DetailData sumDetail = new DetailData();
                    sumDetail.Value = dataDCAC.SumValue;
                    sumDetail.StrValue = dataDCAC.StrSumValue;
                    sumDetail.Unit = dataDCAC.SumUnit;
                    meterData.Data.Add(sumDetail);


                    dataStr = string.Format("IsHold:{0},IsRange:{1},DCValue:{2},DCUnit:{3},ACValue:{4},ACUnit:{5},SumValue:{6},SumUnit:{7},Time:{8},IsPm:{9},IsMDY:{10}",
                         dataDCAC.IsHOLD, dataDCAC.IsRANGE, dataDCAC.StrDCValue, dataDCAC.DCUnit, dataDCAC.StrACValue, dataDCAC.ACUnit, dataDCAC.StrSumValue, dataDCAC.SumUnit, dataDCAC.Time, dataDCAC.Is24Hour, dataDCAC.IsMDY);
                    break;
                case MeterDataType.DataACDB:
                    _9979wrap.DataACDB dataACDB = (_9979wrap.DataACDB)data;
                    meterData.DataCount = 2;
                    meterData.Type = dataACDB.Type;
                    meterData.MeasType = dataACDB.MeasType;
                    meterData.IsHOLD = dataACDB.IsHOLD;
                    meterData.IsRANGE = dataACDB.IsRANGE;
                    meterData.IsLO = dataACDB.IsLO;

                    // Order: AC, dB. The record has no dB text, so it is formatted here.
                    DetailData acdbAcDetail = new DetailData();
                    acdbAcDetail.Value = dataACDB.ACValue;
                    acdbAcDetail.StrValue = dataACDB.StrACValue;
                    acdbAcDetail.Unit = dataACDB.ACUnit;
                    meterData.Data.Add(acdbAcDetail);
                    DetailData dbDetail = new DetailData();
                    dbDetail.Value = dataACDB.DBValue;
                    dbDetail.StrValue = dataACDB.DBValue.ToString("F2");
                    dbDetail.Unit = dataACDB.DBUnit;
                    meterData.Data.Add(dbDetail);
                    dataStr = string.Format("IsHold:{0},IsRange:{1},ACValue:{2},ACUnit:{3},DBValue:{4},DBUnit:{5}",
                         dataACDB.IsHOLD, dataACDB.IsRANGE, dataACDB.StrACValue, dataACDB.ACUnit, dataACDB.DBValue, dataACDB.DBUnit);
                    break;
                case MeterDataType.DataFreq:
                    _9979wrap.DataFreq dataFreq = (_9979wrap.DataFreq)data;
                    meterData.DataCount = 3;
                    meterData.Type = dataFreq.Type;
                    meterData.MeasType = dataFreq.MeasType;
                    meterData.IsHOLD = dataFreq.IsHOLD;
                    meterData.IsRANGE = dataFreq.IsRANGE;
                    meterData.IsTRIGP = dataFreq.IsTRIGP;
                    meterData.IsTRIGN = dataFreq.IsTRIGN;
                    meterData.IsHZ = dataFreq.IsHZ;
                    meterData.IsMS = dataFreq.IsMS;


                    // The frequency is always entry 0; the flags below decide what follows it.
                    DetailData freqDetail = new DetailData();
                    freqDetail.Value = dataFreq.Freq;
                    freqDetail.StrValue = dataFreq.StrFreq;
                    freqDetail.Unit = dataFreq.FreqUnit;
                    meterData.Data.Add(freqDetail);
                    // With IsHZ or IsMS, a second value and a duty cycle follow. With a trigger
                    // flag instead, the value and duty cycle follow. With none of these flags,
                    // only the frequency is sent.
                    if (meterData.IsHZ || meterData.IsMS)
                    {
                        if (dataFreq.MeasType == (int)MainWindow.MeasType.HZ1)
                        {//脉宽
                            DetailData pulseWidthDetail = new DetailData();
                            // A zero frequency would divide by zero below, so it is shown as OL.
                            if (dataFreq.Freq == 0)
                            {
                                pulseWidthDetail.Value = int.MaxValue;
                                pulseWidthDetail.StrValue = "OL";
                            }
                            else
                            {
                                // DutyCycle is used as a fraction, and 1000/Freq is the period in
                                // ms when Freq is in Hz. Example: Freq 50 and DutyCycle 0.25 give
                                // 0.25*1000/50 = 5, shown as 5.00 ms. Results of 100 or more show
                                // OL.
                                pulseWidthDetail.Value = dataFreq.DutyCycle * 1000 / dataFreq.Freq;
                                if (pulseWidthDetail.Value >= 100)
                                {
                                    pulseWidthDetail.StrValue = "OL";
                                }
                                else
                                {
                                    pulseWidthDetail.StrValue = pulseWidthDetail.Value.ToString("F2");
                                }
                            }
                            pulseWidthDetail.Unit = "ms";
                            meterData.Data.Add(pulseWidthDetail);
                        }
                        else
                        {//频率
                            // Otherwise the record's Value is shown to two decimals with its unit.
                            DetailData freqValueDetail = new DetailData();
                            freqValueDetail.Value = dataFreq.Value;
                            freqValueDetail.StrValue = dataFreq.Value.ToString("F2");
                            freqValueDetail.Unit = dataFreq.Unit;
                            meterData.Data.Add(freqValueDetail);
                        }

                        DetailData dutyCycleDetail = new DetailData();
                        // Fraction to percent: 0.25 becomes 25.00 %.
                        dutyCycleDetail.Value = dataFreq.DutyCycle * 100;
                        dutyCycleDetail.StrValue = (dataFreq.DutyCycle * 100).ToString("F2");
                        dutyCycleDetail.Unit = "%";
                        meterData.Data.Add(dutyCycleDetail);
                    }
                    else if (meterData.IsTRIGN || meterData.IsTRIGP)
                    {
                        DetailData trigValueDetail = new DetailData();
                        trigValueDetail.Value = dataFreq.Value;
                        trigValueDetail.StrValue = dataFreq.Value.ToString("F2");
                        trigValueDetail.Unit = dataFreq.Unit;
                        meterData.Data.Add(trigValueDetail);
                        DetailData trigDutyCycleDetail = new DetailData();
                        trigDutyCycleDetail.Value = dataFreq.DutyCycle * 100;
                        trigDutyCycleDetail.StrValue = (dataFreq.DutyCycle * 100).ToString("F2");
                        trigDutyCycleDetail.Unit = "%";
                        meterData.Data.Add(trigDutyCycleDetail);
                    }
                    dataStr = string.Format("IsHold:{0},IsRange:{1},IsTRIGP:{2},IsTRIGN:{3},IsHz:{4},IsMS:{5},Freq:{6},DutyCycle:{7},Value:{8},Time:{9},IsPm:{10},IsMDY:{11}",
                         dataFreq.IsHOLD, dataFreq.IsRANGE, dataFreq.IsTRIGP, dataFreq.IsTRIGN, dataFreq.IsHZ, dataFreq.IsMS, dataFreq.Freq, dataFreq.DutyCycle, dataFreq.Value, dataFreq.Time, dataFreq.Is24Hour, dataFreq.IsMDY);
                    break;
                default:
                    break;
            }
            // The LCD is updated on the UI thread without waiting. The fresh packet is marked for
            // SamplingTimer_Elapsed only once the LCD shows it, since the tick samples the LCD.
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                meterLCD.UpdateLCD(meterData);
                IsPrasing = true;
            }));
        }
        #endregion
        #region 设置进度条
        /// <summary>
        /// Sets the owner's progress bar on the UI thread and blocks the caller until it is done,
        /// so it can be called from any thread.
        /// </summary>
        public void SetProgress(double progress)
        {
            this.Dispatcher.Invoke(new Action(() =>
            {
                ownerWindow.progressWindow.progress.Value = progress;
            }));
        }
        #endregion

        #region 数据记录仪获取
        private void btnGetDataLoger_Click(object sender, RoutedEventArgs e)
        {
        }
        #endregion

        #region 采样配置按钮

        /// <summary>
        /// Shows the settings dialog modally, then re-reads the sampling config and restarts the
        /// timer with it. The stop time counts again from now, even during a recording, and
        /// IsCanSampling is left as it is. Modes other than 0 and 1 leave the timer stopped.
        /// </summary>
        public void Setting()
        {
            Setting settingWindow = new Setting();
            settingWindow.Owner = ownerWindow;
            settingWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            settingWindow.ShowDialog();
            xmlConfig config = new xmlConfig();
            string rateMin = config.ReadConfig("SamplingRateMin");//采样 分钟
            string rateSec = config.ReadConfig("SamplingRateSec");//采样 秒
            string timeHour = config.ReadConfig("SamplingTimeH");//采样 小时
            string timeMin = config.ReadConfig("SamplingTimeMin");//采样 分钟

            int samplingMode = int.Parse(config.ReadConfig("SamplingMode"));//采样模式

            SamplingTimer.Stop();

            switch (samplingMode)
            {
                case 0://按设置频率采样
                    TimeSpan ts2 = new TimeSpan(Convert.ToInt32(timeHour), Convert.ToInt32(timeMin), 0);
                    TimeSpan ts = new TimeSpan(0, Convert.ToInt32(rateMin), Convert.ToInt32(rateSec));
                    SamplingStopTime = DateTime.Now.Add(ts2);
                    SamplingTimer.Interval = ts.TotalMilliseconds;
                    SamplingTimer.Start();
                    break;
                case 1: //  按设备响应速率采样
                    TimeSpan ts3 = new TimeSpan(Convert.ToInt32(timeHour), Convert.ToInt32(timeMin), 0);
                    SamplingStopTime = DateTime.Now.Add(ts3);
                    SamplingTimer.Interval = 10;
                    SamplingTimer.Start();
                    break;
            }
        }
        #endregion
    }
}
