/*
 * Main window of a multimeter desktop tool. It hosts a tab control whose first tab, which cannot
 * be deleted, is the live measurement page. Every other tab is a data sheet, either opened from a
 * tab-separated file or downloaded from the meter. Menu and toolbar handlers act here or forward
 * to the single Page_Main instance; settings, downloads and exports from the main tab are refused
 * while that page's sampling toggle is checked. A download runs on a background task that pauses
 * scanning in Page_Main.scanWindow, sends commands through it and waits on its shared parse state.
 * Readings become text through GetStrValue, and the language menus save, apply and tick the chosen
 * culture.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

using System.Configuration;
using System.Data;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Shapes;
using System.IO.Ports;
using System.Collections;
using System.ComponentModel;
using System.Windows.Threading;
using System.IO;
using Microsoft.Win32;
using System.Windows.Controls.Primitives;
using ZedGraph;


using Multimeter.ObjectModel;

namespace Multimeter
{
    /// <summary>
    /// MainWindow.xaml 的交互逻辑
    /// </summary>
    public partial class MainWindow : Window
    {
        public delegate void OnReceiveDataHandle(byte[] buff);

        /// <summary>
        /// Raw byte buffers go to subscribers through this event; with no subscriber the event
        /// field is null, so anything raising it must check for null first.
        /// </summary>
        public event OnReceiveDataHandle OnReceiveData;

        /// <summary>
        /// Becomes true only in Window_Closed, just before the progress and scan windows close and
        /// the process exits; it is public so code outside this class can read it.
        /// </summary>
        public bool formClosing = false;

        public int LastGroupNum = 0;

        private DateTime LastReceiveDataTime = DateTime.Now;

        /// <summary>
        /// One progress window is created with the main window and reused for every download: the
        /// download shows and hides it through Visibility instead of creating a new one, and
        /// Window_ContentRendered makes this window its owner.
        /// </summary>
        public ProgressWindow progressWindow = new ProgressWindow();


        //测量类型
        public enum MeasType : byte
        {
            /// <summary>
            /// These byte codes are the values GetStrValue switches on and AddDataSheet uses to
            /// index unitTable. They are not contiguous (18 is followed by 21, then 31), so any
            /// table keyed by them must allow the gaps.
            /// </summary>
            VAC = 1,//交流电压测量,单位:V
            VDC = 2,//直流电压测量,单位:V
            mVDC = 3,//直流毫伏电压测量,单位:mv
            RES = 4,//低阻测量,单位Ω
            CAP = 5,//电容测量,单位:F
            TEMP = 6,//温度测量,单位:℃
            ADC = 7,//直流电流测量,单位:A
            mADC = 8,//直流毫安电流测量,单位:mA
            uADC = 9,//直流微安电流测量,单位:μA
            mA20 = 10,// 4-20毫安直流电流,单位:%
            mVAC = 11,// 交流毫伏电流测量,单位:mV
            AAC = 12,// 交流电流测量,单位:A
            mAAC = 13,//交流毫安电流测量,单位:mA
            uAAC = 14,//交流微安电流测量,单位:μA
            Diode = 15,//二极管测量,单位:V
            HZ1 = 16,// 频率测量,单位:Hz
            VACLO = 17,//交流电压小电压,单位:V
            RESBEEP = 18,//低阻蜂鸣,单位:Ω
            VACDC = 21,//交直流Vdc电压,单位:V
            HZ2 = 31,//频率,单位:Hz
        }
        /// <summary>
        /// Filled with the number of group heads received by the first step of a download, and used
        /// as the number of entries in the WinDownload list; it stays -1 until a head request
        /// succeeds.
        /// </summary>
        public int AllGroupNum = -1;//设备总组数
        /// <summary>
        /// Holds the group number picked in WinDownload, counted from 1 (combo index plus one), and
        /// is sent with CMD.GetDataLogerHead. If the dialog is confirmed with nothing selected, the
        /// value from the previous download is kept.
        /// </summary>
        public int SelectDownLoad = -1;//下载第几组数据
        //部分参数设置重新写入
        public DevSetting LastDevSetting = new DevSetting();//【数据上传】用来记录上一次参数设置
        private int Last17PrasePoint = 7;

        /// <summary>
        /// Turns a measurement type byte into its unit text; AddDataSheet indexes it with the
        /// group's MeasType cast to byte.
        /// </summary>
        public UnitTable unitTable = new UnitTable();

        /// <summary>
        /// The live measurement page, created once in the constructor and placed in the first tab
        /// by Window_Loaded. Its sampling toggle, connection flag and errorCount are read and
        /// written by the handlers below, so they all share its state.
        /// </summary>
        private Page_Main pageMain = null;
        public MainWindow()
        {
            // Runs first so that named XAML elements such as Tab_DataSheet and the language menu
            // items exist before Page_Main is handed this window.
            InitializeComponent();

            pageMain = new Page_Main(this);
            EVDARIAUnit.InitEVDARIAUnit();//初始化C160控制对象
        }

        /// <summary>
        /// Relabels the first three items of a Windows Forms context menu from the current
        /// resources each time it pops up, so the labels follow any language change made after the
        /// menu was built; the menu must have at least three items.
        /// </summary>
        private void contextMenu_Popup(object sender, EventArgs e)
        {
            System.Windows.Forms.ContextMenu cm = sender as System.Windows.Forms.ContextMenu;
            cm.MenuItems[0].Text = FindResource("menuCopy") as string;
            cm.MenuItems[1].Text = FindResource("menuSave2") as string;
            cm.MenuItems[2].Text = FindResource("menuRestoreScale") as string;
        }


        /// <summary>
        /// 自定义显示工具信息
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="pane"></param>
        /// <param name="curve"></param>
        /// <param name="iPt"></param>
        /// <returns></returns>
        private string zedControl1_PointValueEvent(ZedGraphControl sender, GraphPane pane, CurveItem curve, int iPt)
        {
            string strReturn = "";

            // Bar curves get an empty string, so only points on line curves show this text. For
            // point index iPt the text shows number iPt+1, the X axis text label at iPt, the value
            // at the same index of Common.ObsCurveColect and a unit; for example, the first point
            // shows No.:1.
            if (curve.IsBar == false)
            {
                // Both lookups use iPt directly, so the axis labels and Common.ObsCurveColect must
                // each hold at least iPt+1 entries, in the same order as the curve points.
                string strTime = pane.XAxis.Scale.TextLabels[iPt];

                string timeLabel = this.FindResource("strTime") as string;
                string valueLabel = this.FindResource("strValue") as string;
                string unitLabel = this.FindResource("strUnit") as string;

                // The unit is always taken from the label of the first curve in the pane,
                // whichever curve is under the cursor.
                string unit = pane.CurveList[0].Label.Text;//line

                strReturn = string.Format("No.:{0}\r\n{1}:{2}\r\n{3}:{4}\r\n{5}:{6}",
                    iPt + 1, timeLabel, strTime, valueLabel, Common.ObsCurveColect[iPt].Value, unitLabel, unit);

            }
            return strReturn;
        }

        // 定义委托  2016/09/27
        public delegate void DisplayMsgDelegate(MsgType msgType, string msg);
        /// <summary>
        /// The update is handed to a thread-pool task, which queues it on the dispatcher without
        /// waiting, so the call returns at once from any thread. Only MsgType.Status has an effect,
        /// writing msg to the status label; every other type is dropped.
        /// </summary>
        private void DisplayMsg(MsgType msgType, string msg)
        {
            Task.Factory.StartNew(() =>
            {
                this.Dispatcher.BeginInvoke(
                        (Action)(() =>
                        {
                            switch (msgType)
                            {
                                case MsgType.Status:
                                    {
                                        staMsg.Content = msg;
                                        break;
                                    }
                               
                            }
                        }
                    )
                );
            });

        }
        private void Window_ContentRendered(object sender, EventArgs e)
        {
       
            // After the first render, a new config object is reset with IniReset, and the saved
            // Language entry is then read and applied through App.UpdateCulture.
            xmlConfig config = new xmlConfig();
            config.IniReset();

            string langType = config.ReadConfig("Language");
            App.UpdateCulture(langType);
			
            // Set here rather than in the constructor because WPF only lets a window own another
            // once it has been shown; when ContentRendered fires, this window is on screen.
            progressWindow.Owner = this;//表明这个窗体是MainWindow窗体的从属窗体
        }

        #region  点击主菜单事件


        private void btnClear_Click(object sender, RoutedEventArgs e)
        {
        }


        private void btnReport_Click(object sender, RoutedEventArgs e)
        {
            // What gets exported depends on the selected tab; with no tab selected, nothing
            // happens.
            if (Tab_DataSheet.SelectedIndex != -1)
            {
                switch (Tab_DataSheet.SelectedIndex)
                {
                    // Tab 0 is always the live page, because Window_Loaded adds it first and marks
                    // it undeletable, so its export is forwarded to Page_Main.
                    case 0:
                        {
                            // While sampling is on, a tip box refuses the export and nothing is
                            // written.
                            if (pageMain.btnSampling.IsChecked == true)
                            {
                                string title = FindResource("MsgTips") as string;
                                string message = FindResource("MsgSample") as string;
                                System.Windows.MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Asterisk);
                                return;
                            }

                            pageMain.btnReport_Click(null, new RoutedEventArgs());//C160实时测量报表导出 20171221
                            break;
                        }
                    default:
                        {

                            // This cast chain expects every tab after the first to be an
                            // MControls.TabItem whose Content is a Page_DataSheet, which is how
                            // btnOpen_Click and AddDataSheet build their tabs.
                            Page_DataSheet sheet = (Tab_DataSheet.SelectedItem as MControls.TabItem).Content as Page_DataSheet;

                            SaveFileDialog sf = new SaveFileDialog();
                            sf.FileName = sheet.lblFileName.Content as string;
                            // The order of this filter fixes FilterIndex below: 1 is xlsx, 2 is
                            // csv and 3 is txt.
                            sf.Filter = "*.xlsx|*.xlsx|*.csv|*.csv|*.txt|*.txt";
                            if (sf.ShowDialog() == true)
                            {

                                // Converting and writing run on a thread-pool task so the window
                                // stays responsive; the dialog's path and filter index are read
                                // inside the task, after the dialog has already closed.
                                System.Threading.Tasks.Task.Factory.StartNew(() =>
                                {
                                    string sheetPath = sf.FileName;
                                    ModelHandler<Cut_ListData> modelHandler = new ModelHandler<Cut_ListData>();
                                    // All rows of the sheet go through ToResultModelLst and then
                                    // FillDataTable; the cast to List succeeds because
                                    // ToResultModelLst builds a List.
                                    IList<Cut_ListData> rows = ToResultModelLst(sheet.ObsAllColect);
                                    System.Data.DataTable dt = modelHandler.FillDataTable((List<Cut_ListData>)rows);

                                    // result stays false when FilterIndex is outside 1 to 3, which
                                    // leads to the failure message.
                                    bool result = false;
                                    switch (sf.FilterIndex)
                                    {
                                        case 1://excel
                                            {
                                                result = NPOIHelper.ExportDTtoExcel(dt, null, sheetPath);
                                                break;
                                            }
                                        case 2://csv
                                            {
                                                result = CsvHelper.dt2csv(dt, sheetPath);
                                                break;
                                            }
                                        case 3://txt
                                            {
                                                result = TxtHelper.dt2txt(dt, sheetPath);
                                                break;
                                            }
                                    }

                                    // A single message box reports the outcome, msgExport on
                                    // success or msgExport2 on failure, and it is shown from the
                                    // worker task.
                                    if (result)
                                    {
                                        string message = this.FindResource("msgExport") as string;
                                        System.Windows.MessageBox.Show(message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                                    }
                                    else
                                    {
                                        string message = this.FindResource("msgExport2") as string;
                                        System.Windows.MessageBox.Show(message, "", MessageBoxButton.OK, MessageBoxImage.Error);
                                    }
                                });

                            }
                            break;
                        }
                }
            }

        }


        /// <summary>
        /// 将一个ListData转换成模型数据Cut_ListData
        /// </summary>
        /// <param name="lst">ListData列表</param>
        public static IList<Cut_ListData> ToResultModelLst(IList<ListData> lst)
        {
            // Each element goes through the explicit conversion to Cut_ListData, keeping the order
            // and producing one output per input; an empty list gives an empty list. The result is
            // a List, which btnReport_Click relies on when it casts it back.
            IList<Cut_ListData> resultlst = new List<Cut_ListData>();
            foreach (var item in lst)
                resultlst.Add((Cut_ListData)item);
            return resultlst;
        }


        //菜单项点击事件
        private void menuFile_Click(object sender, RoutedEventArgs e)
        {
            MenuItem menu = sender as MenuItem;

            // Items are matched by their XAML Name; an unknown name, or menuLanguage itself, does
            // nothing.
            switch (menu.Name)
            {
                case "menuFile"://导出文件
                    {
                        // Exporting from the File menu reuses the report button, so its sampling
                        // check and tab rules apply here too.
                        btnReport_Click(null, new RoutedEventArgs());//C160实时测量报表导出 2017/12/21
                        break;
                    }
                case "menuExit"://退出
                    {
                        Close();
                        break;
                    }
                case "menuHelp2": //打开帮助文档
                    {
                        try
                        {
                            // The help file depends only on whether the Chinese item is checked:
                            // any other language opens the English file. If Process.Start throws,
                            // for example because the file is missing, the empty catch swallows
                            // it.
                            if (menuZh.IsChecked == true)
                            {
                                System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory + "\\help\\help_zh.chm");
                            }
                            else
                            {
                                System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory + "\\help\\help_en.chm");
                            }
                        }
                        catch
                        {
                        }
                        break;
                    }
                case "menuAbout": //关于
                    {
                        // ProductVersion comes from the Windows Forms Application class, which
                        // reads the entry assembly's product version.
                        string sVersion = System.Windows.Forms.Application.ProductVersion;
                        sVersion = string.Format("Version： {0}", sVersion);
                        System.Windows.MessageBox.Show(sVersion);
                        break;
                    }
                case "menuZh":
                    {
                        // Each language case does the same steps: it saves the culture name under
                        // Language, applies it with App.UpdateCulture, and leaves only its own
                        // item checked among the seven language items.
                        xmlConfig config = new xmlConfig();
                        config.WriteConfig("Language", "zh-CN");
                        App.UpdateCulture("zh-CN");

                        // Window_Loaded copied the first tab's header text from lblMain only once,
                        // so after the checks the header is set again by hand to the newly loaded
                        // string.
                        menuZh.IsChecked = true;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                            = this.FindResource("lblMain") as string;
                        break;
                    }
                case "menuEn":
                    {
                        // This case and those below repeat the Chinese case; only the culture name
                        // and the checked item differ.
                        xmlConfig config = new xmlConfig();
                        config.WriteConfig("Language", "en-US");
                        App.UpdateCulture("en-US");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = true;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                            = this.FindResource("lblMain") as string;
                        break;
                    }
                case "menuEs":
                    {
                        xmlConfig config = new xmlConfig();
                        config.WriteConfig("Language", "es-ES");
                        App.UpdateCulture("es-ES");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = true;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                            = this.FindResource("lblMain") as string;
                        break;
                    }
                case "menuIt":
                    {
                        xmlConfig config = new xmlConfig();
                        config.WriteConfig("Language", "it-IT");
                        App.UpdateCulture("it-IT");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = true;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                            = this.FindResource("lblMain") as string;

                        break;
                    }
                case "menuPl":
                    {
                        xmlConfig config = new xmlConfig();
                        config.WriteConfig("Language", "pl-PL");
                        App.UpdateCulture("pl-PL");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = true;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                            = this.FindResource("lblMain") as string;
                        break;
                    }
                case "menuDe":
                    {
                        xmlConfig config = new xmlConfig();
                        config.WriteConfig("Language", "de-DE");
                        App.UpdateCulture("de-DE");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = true;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                            = this.FindResource("lblMain") as string;

                        break;
                    }

                case "menuFr":
                    {
                        xmlConfig config = new xmlConfig();
                        config.WriteConfig("Language", "fr-FR");
                        App.UpdateCulture("fr-FR");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = true;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                            = this.FindResource("lblMain") as string;

                        break;
                    }
                case "menuLanguage":
                    {
                        break;
                    }
            }

        }


        private void menuLanguage_Loaded(object sender, RoutedEventArgs e)
        {
            // When the menu loads, it is matched to the saved Language setting: that culture is
            // applied again, its item is checked and the first tab's header is refreshed. A
            // missing or unknown value matches no case and leaves the culture and the checks
            // unchanged.
            xmlConfig config = new xmlConfig();
            string langType = config.ReadConfig("Language");
            switch (langType)
            {
                case "zh-CN":
                    {
                        App.UpdateCulture("zh-CN");

                        menuZh.IsChecked = true;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                            = this.FindResource("lblMain") as string;

                        break;
                    }
                case "en-US":
                    {
                        App.UpdateCulture("en-US");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = true;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                            = this.FindResource("lblMain") as string;

                        break;
                    }

                case "fr-FR":
                    {
                        App.UpdateCulture("fr-FR");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = true;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                          = this.FindResource("lblMain") as string;

                        break;
                    }
                case "de-DE":
                    {
                        App.UpdateCulture("de-DE");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = true;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                         = this.FindResource("lblMain") as string;

                        break;
                    }
                case "pl-PL":
                    {
                        App.UpdateCulture("pl-PL");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = true;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                         = this.FindResource("lblMain") as string;

                        break;
                    }
                case "it-IT":
                    {
                        App.UpdateCulture("it-IT");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = false;
                        menuIt.IsChecked = true;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                         = this.FindResource("lblMain") as string;

                        break;
                    }
                case "es-ES":
                    {
                        App.UpdateCulture("es-ES");

                        menuZh.IsChecked = false;
                        menuEn.IsChecked = false;
                        menuEs.IsChecked = true;
                        menuIt.IsChecked = false;
                        menuDe.IsChecked = false;
                        menuPl.IsChecked = false;
                        menuFr.IsChecked = false;

                        ((Tab_DataSheet.Items[0] as MControls.TabItem).Header as TextBlock).Text
                         = this.FindResource("lblMain") as string;

                        break;
                    }
            }

        }



        #endregion

        #region 主菜单按钮事件
        //窗口关闭
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
        }

        private void Window_Closed(object sender, System.EventArgs e)
        {
            // The progress window and the scan window, if one exists, are closed before
            // Environment.Exit ends the process with code 0; exiting also stops any download task
            // still running.
            formClosing = true;
            progressWindow.Close();
            if (Page_Main.scanWindow != null)
            {
                Page_Main.scanWindow.CloseWindow();
            }
            System.Environment.Exit(0);
        }

        //打开文件
        private void btnOpen_Click(object sender, RoutedEventArgs e)
        {
            //OpenFileDialog
            OpenFileDialog dialog = new OpenFileDialog();
            dialog.Multiselect = false;
            dialog.Filter = "*.csv|*.csv";
            if (dialog.ShowDialog() == true)
            {
                // The file is read as UTF-16 little-endian (Encoding.Unicode) with byte-order-mark
                // detection turned off, and each line is split on tab characters.
                StreamReader read = new StreamReader(dialog.FileName, System.Text.Encoding.Unicode, false);
                int lineIndex = 0;
                read.Peek();
                // Lines before the header are only searched for it; once it is found, every later
                // line is treated as data.
                bool valuesflag = false;
                List<ListData> values = new List<ListData>();
                // Reading goes on while Peek returns a positive character code; at the end of the
                // stream Peek returns -1.
                while (read.Peek() > 0)
                {
                    string line = read.ReadLine();
                    lineIndex++;
                    string[] arr = line.Split(new char[] { '\t' });
                    if (valuesflag)
                    {
                        // Every line after the header is read as No, Flag, Value, Unit, Time in
                        // that order. A blank or short line holds no reading and is skipped.
                        if (arr.Length < 5)
                            continue;
                        ListData item = new ListData()
                        {
                            No = arr[0],
                            Flag = arr[1],
                            Value = arr[2],
                            Unit = arr[3],
                            Time = arr[4]
                        };
                        values.Add(item);
                    }
                    else
                    {
                        //查找表头
                        if (arr.Length == 5 && arr[0] == "No" && arr[2] == "Value")
                        {
                            // A header line has exactly five columns, with No first and Value
                            // third.
                            valuesflag = true;
                        }
                        else if (lineIndex >= 5)
                        {
                            System.Windows.MessageBox.Show(this.FindResource("msgFileError").ToString());
                            read.Close();
                            return;
                        }
                    }
                }
                read.Close();
                // A successful read always adds a tab, even when there are no data rows. The tab's
                // Value is the file name without its folder, while the sheet gets the full path.
                MControls.TabItem tab = new MControls.TabItem();
                tab.Value = dialog.SafeFileName;
                TextBlock text = new TextBlock();
                text.Text = System.IO.Path.GetFileName(tab.Value.ToString());
                // Long names are cut off with an ellipsis on a single line instead of widening the
                // tab.
                text.TextTrimming = TextTrimming.CharacterEllipsis;
                text.TextWrapping = TextWrapping.NoWrap;
                tab.Header = text;
                MeterData sheetData = new MeterData();
                Page_DataSheet sheet = new Page_DataSheet(sheetData, values, dialog.FileName);
                tab.Content = sheet;
                Tab_DataSheet.Items.Add(tab);
            }
        }

        //显示读取到的数据
        public void AddDataSheet(meterwrap.DataHead dataHead)
        {
            List<ListData> values = new List<ListData>();

            // Sample times are offsets in seconds from the group's start time. A start of 10:00:00
            // with an offset of 75 gives 10:01:15.
            // StartTime reads "yy-MM-dd HH:mm:ss" whatever the system culture.
            DateTime dtStart = DateTime.ParseExact(dataHead.dataLogerHead.StartTime, "yy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);//开始时间
            // ParseExact above throws FormatException if StartTime does not match the pattern, and
            // then no tab is added. Row numbers start at 1 and carry on across packets, so two
            // packets with 3 and 2 readings give rows 1 to 5 in packet order.
            int index = 1;
            for (int m = 0; m < dataHead.dataLogerHead.dataLogerDatas.Count; m++)
            {
                for (int n = 0; n < dataHead.dataLogerHead.dataLogerDatas[m].Datas.Count; n++)
                {

                    // Each value is formatted by GetStrValue for the group's measurement type, and
                    // the unit is looked up in unitTable with the same type byte. The time is
                    // printed with a four-digit year, although the start time was parsed from a
                    // two-digit one.
                    ListData item = new ListData()
                    {
                        No = (index++).ToString(),
                        Value = GetStrValue(dataHead.dataLogerHead.MeasType,dataHead.dataLogerHead.dataLogerDatas[m].Datas[n].value),
                        Unit = unitTable.unitTable[(byte)dataHead.dataLogerHead.MeasType],
                        Time = dtStart.AddSeconds(dataHead.dataLogerHead.dataLogerDatas[m].Datas[n].time).ToString("yyyy-MM-dd HH:mm:ss"),
                    };
                    values.Add(item);

                }
            }

            MControls.TabItem tab = new MControls.TabItem();
            // The tab and the sheet are both named from the start time, with dots between hours,
            // minutes and seconds, so 10:00:00 appears as 10.00.00.
            tab.Value = dtStart.ToString("yyyy-MM-dd HH.mm.ss");//name;
            TextBlock text = new TextBlock();
            text.Text = System.IO.Path.GetFileName(tab.Value.ToString());
            text.TextTrimming = TextTrimming.CharacterEllipsis;
            text.TextWrapping = TextWrapping.NoWrap;
            tab.Header = text;
            MeterData sheetData = new MeterData();

            Page_DataSheet sheet = new Page_DataSheet(sheetData, values, dtStart.ToString("yyyy-MM-dd HH.mm.ss"));
            tab.Content = sheet;
            Tab_DataSheet.Items.Add(tab);
        }

        //设置
        private void btnSetting_Click(object sender, RoutedEventArgs e)
        {
            // Settings are refused while sampling, as exports from the main tab and downloads are;
            // otherwise Page_Main does all the work.
            if (pageMain.btnSampling.IsChecked == true)
            {
                string title = FindResource("MsgTips") as string;
                string message = FindResource("MsgSample") as string;
                System.Windows.MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return;
            }
            pageMain.Setting();//C160设置
        }

        //数据下载
        private void btnDownload_Click(object sender, RoutedEventArgs e)
        {
            // While sampling is on, a download is refused with the same tip box and scanning is
            // left alone.
            if (pageMain.btnSampling.IsChecked == true)
            {
                string title = FindResource("MsgTips") as string;
                string message = FindResource("MsgSample") as string;
                System.Windows.MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return;
            }

            //数据下载改变  2017-11-25
            //  （1）先获取设备内部有多少组的数据 （data=get data head），并显示弹出数据选项框；
            //  （2）用户选择确认后，获取对应的数据头头：data =get datalogger head；
            //  （3）获取所有数据包： data =get data packet

            Page_Main.scanWindow.downloading = true;//以免扫描影响
            // Scanning is paused just before this task starts, and each normal exit turns it back
            // on, either in downloadEnd or in the cancel branch. The task blocks on sleeps and
            // waits, so all UI work inside it goes through Dispatcher.Invoke.
            Task.Factory.StartNew(
                () =>
                {
                    // Set inside the dialog callback; Dispatcher.Invoke waits for that callback to
                    // finish, so the value is final before it is tested below.
                    bool windowResult = false;

                    //下载结束：恢复扫描并提示结果
                    Action downloadEnd = () =>
                    {
                        // This shared final step turns scanning back on, hides the progress window
                        // and shows one result box. The connection check comes first, so a lost
                        // connection is reported even after timeouts. Otherwise an errorCount of 0
                        // means the retries ran out, and any other count means success, which
                        // first moves the progress to 100.
                        Page_Main.scanWindow.downloading = false;//使可扫描

                        if (!pageMain.IsConnecting)
                        {
                            //连接已中断
                            this.Dispatcher.Invoke(
                                    new Action(() =>
                                    {
                                        progressWindow.Visibility = Visibility.Collapsed;
                                    }));
                            string title = FindResource("MsgTips") as string;
                            string message = FindResource("MsgDownloadDisconnect") as string;
                            System.Windows.MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Asterisk);
                        }
                        else if (pageMain.errorCount == 0)
                        {
                            this.Dispatcher.Invoke(
                                  new Action(() =>
                                  {
                                      progressWindow.Visibility = Visibility.Collapsed;
                                  }));
                            string title = FindResource("MsgTips") as string;
                            string message = FindResource("MsgDownloadError") as string;
                            System.Windows.MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Asterisk);
                        }
                        else
                        {
                            pageMain.SetProgress(100);
                            this.Dispatcher.Invoke(
                                    new Action(() =>
                                    {
                                        progressWindow.Visibility = Visibility.Collapsed;
                                    }));
                            string title = FindResource("MsgTips") as string;
                            string message = FindResource("MsgDownloadOK") as string;
                            System.Windows.MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Asterisk);
                        }
                    };

                    if (pageMain.IsConnecting)
                    {
                        // With errorCount at 3 the head request gets at most two one-second
                        // sleeps: the count drops to 2 and then 1 with a sleep after each, and on
                        // the third pass it reaches 0 and downloadEnd reports an error.
                        pageMain.errorCount = 3;
                        //清零
                        Page_Main.scanWindow.dataPrase.DataLogerData.Clear();
                        // The list is cleared and the indices and head flag reset before the
                        // request, so the wait below depends only on this request and AllGroupNum
                        // counts only heads received now.
                        Page_Main.scanWindow.dataPrase.DataHeadIndex = 0;
                        Page_Main.scanWindow.dataPrase.DataPacketIndex = 0;
                        Page_Main.scanWindow.dataPrase.DataHeadFlag = false;
                        //获取设备的数据组头
                        byte[] cmd = CMD.GetDataHead();
                        if (pageMain.IsConnecting)
                        {
                            Page_Main.scanWindow.SendCmd(cmd);
                            // No event is used for the reply to this first request; DataHeadFlag
                            // is polled once a second instead.
                            while (!Page_Main.scanWindow.dataPrase.DataHeadFlag)
                            {
                                pageMain.errorCount--;
                                if (pageMain.errorCount == 0)
                                {
                                    downloadEnd();//读数据出错
                                    return;
                                }
                                System.Threading.Thread.Sleep(1000);
                            }
                            // The number of heads collected becomes the number of groups offered
                            // to the user.
                            AllGroupNum = Page_Main.scanWindow.dataPrase.DataLogerData.Count;
                        }
                        else
                        {
                            //说明断开连接，直接返回
                            downloadEnd();
                            return;
                        }
                    }
                    else
                    {
                        //说明断开连接，直接返回
                        downloadEnd();
                        return;
                    }
                    this.Dispatcher.Invoke(
                            new Action(() =>
                            {
                                // The group picker runs on the UI thread as a modal dialog owned
                                // by this window. Each entry is the group number counted from 1, a
                                // dot and that group's start time, and the first entry is
                                // preselected when there is at least one.
                                WinDownload winDownload = new WinDownload();
                                winDownload.Owner = this;
                                for (int i = 0; i < AllGroupNum; i++)
                                {
                                    winDownload.Cbo_Group.Items.Add((i + 1) + "." + Page_Main.scanWindow.dataPrase.DataLogerData[i].StartTime);
                                }
                                if (AllGroupNum > 0)
                                    winDownload.Cbo_Group.SelectedIndex = 0;
                                if (winDownload.ShowDialog() == true)
                                {
                                    windowResult = true;
                                    if (winDownload.Cbo_Group.SelectedIndex != -1)
                                    {
                                        SelectDownLoad = winDownload.Cbo_Group.SelectedIndex + 1;
                                    }
                                }
                            }));
                    if (windowResult)
                    {
                        if (pageMain.IsConnecting)
                        {
                            bool result = false;
                            int i = 0;
                            // One budget of 30 timeouts covers the head request and all packet
                            // requests together. Each wait lasts up to 2000 ms, so a device that
                            // never answers ends the download after about 60 seconds.
                            pageMain.errorCount = 30;
                            this.Dispatcher.Invoke(
                                    new Action(() =>
                                    {
                                        // The progress is reset to 0 and the progress window shown
                                        // before any request is sent.
                                        pageMain.SetProgress(0);
                                        progressWindow.Visibility = Visibility.Visible;
                                        progressWindow.Show();
                                    }));
                            while (true)
                            {//发送获取某组数据磁头指令
                                // The head request carries SelectDownLoad and is sent again after
                                // each 2-second timeout until ResponseEvent is signalled.
                                byte[] cmd = CMD.GetDataLogerHead(SelectDownLoad);

                                if (pageMain.IsConnecting)
                                {
                                    Page_Main.scanWindow.SendCmd(cmd);
                                    result = Page_Main.scanWindow.dataPrase.ResponseEvent.WaitOne(2000);
                                    if (result)//要求数据加载一组
                                    {
                                        break;
                                    }
                                    else
                                    {
                                        pageMain.errorCount--;
                                        if (pageMain.errorCount == 0)
                                        {
                                            downloadEnd();//读数据出错
                                            return;
                                        }
                                    }
                                }
                                else
                                {
                                    //说明断开连接，直接返回
                                    downloadEnd();
                                    return;
                                }

                            }

                            // The packet count is read from the first entry of DataLogerData.
                            // Packets are requested by numbers counted from 1, so i running from 0
                            // asks for packets 1 to DataPacketCount.
                            for (i = 0; i < Page_Main.scanWindow.dataPrase.DataLogerData[0].dataLogerHead.DataPacketCount; i++)
                            {

                                while (true)
                                {//发送获取某组数据包指令
                                    byte[] cmd = CMD.GetDataPacket(i + 1);

                                    if (pageMain.IsConnecting)
                                    {
                                        Page_Main.scanWindow.SendCmd(cmd);
                                        // Each packet request is sent again until its response
                                        // arrives, and every timeout uses up one unit of the
                                        // shared errorCount.
                                        result = Page_Main.scanWindow.dataPrase.ResponseEvent.WaitOne(2000);
                                        if (result)//要求数据加载一包
                                        {
                                            break;
                                        }
                                        else
                                        {
                                            pageMain.errorCount--;
                                            if (pageMain.errorCount == 0)
                                            {
                                                downloadEnd();//读数据出错
                                                return;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        //说明断开连接，直接返回
                                        downloadEnd();
                                        return;
                                    }
                                }
                                //显示读取进度
                                double progress = (i * 100.0 / Page_Main.scanWindow.dataPrase.DataLogerData[0].dataLogerHead.DataPacketCount);
                                // Progress is worked out from the loop index before it advances,
                                // so with 4 packets it shows 0, 25, 50 and 75; the final 100 is
                                // set by downloadEnd on success.
                                pageMain.SetProgress(progress);
                            }
                            this.Dispatcher.Invoke(
                                    new Action(() =>
                                    {
                                        // The sheet is built on the UI thread from the first entry
                                        // of DataLogerData before downloadEnd reports the result.
                                        AddDataSheet(Page_Main.scanWindow.dataPrase.DataLogerData[0]);//显示当前组数据                               
                                    }));
                        }
                    }
                    else
                    {
                        // If the picker is cancelled, scanning is turned back on and the task
                        // returns without calling downloadEnd, so no message box appears.
                        Page_Main.scanWindow.downloading = false;//使可扫描
                        return;//用户取消下载
                    }

                    // Reached after a finished download, or when the connection dropped after the
                    // picker closed; here errorCount is never 0, so downloadEnd chooses between
                    // the disconnect and success messages.
                    downloadEnd();
                });

        }

        #endregion




        #region 选项卡相关
        private void Tab_DataSheet_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }
        #endregion

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            //默认第一选项卡;   2017/07/12
            MControls.TabItem tab = new MControls.TabItem();
            // The live page becomes the first tab with AllowDelete set to false, which keeps it at
            // index 0 where btnReport_Click and the language handlers expect it.
            tab.Value = this.FindResource("lblMain") as string;
            TextBlock text = new TextBlock();
            text.Text = System.IO.Path.GetFileName(tab.Value.ToString());
            text.TextTrimming = TextTrimming.CharacterEllipsis;
            text.TextWrapping = TextWrapping.NoWrap;
            tab.Header = text;
            tab.Content = pageMain;
            tab.AllowDelete = false;
            Tab_DataSheet.Items.Add(tab);
        }

         //扫描蓝牙
        private void btnScan_Click(object sender, RoutedEventArgs e)
        {
            // Scanning is handled entirely by Page_Main; the sender and event arguments are not
            // passed on.
            pageMain.btn_Scan_Click(null, new RoutedEventArgs());
        }

        /// <summary>
        /// 根据单位类型获取数据字符串
        /// </summary>
        /// <param name="meastype"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public string GetStrValue(int meastype, float value)
        {
            // Types without a case (mA20, Diode, VACLO and RESBEEP) and codes outside the enum
            // fall through and return this empty string.
            string str = "";
            
            // Each handled type compares the value with its own limit using >=, so the limit
            // itself already gives OL; below it, the value is shown with three decimals in the
            // current thread culture. For VDC, 12.34567 gives 12.346 and 1000 gives OL; negative
            // values are never replaced.
            switch (meastype)
            {
                case (int)MeasType.VAC:     //交流电压测量,单位V
                case (int)MeasType.VDC:    //直流电压
                    {
                        if (value >= 1000)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");//保留3位小数
                        }
                        break;
                    }
                // The millivolt and milliamp types share the limit of 500: 499.5 prints as
                // 499.500, while 500 gives OL.
                case (int)MeasType.mVDC://直流毫伏电压测量,单位mV
                    {
                        if (value >= 500)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                // The limit is 500000000, so 499999.5 prints as 499999.500.
                case (int)MeasType.RES://低阻测量,单位Ω
                    {
                        if (value >= 500000000)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                // The limit is 100000000; any value below it, however small, is printed with three
                // decimals, so 0.0004 shows as 0.000.
                case (int)MeasType.CAP://电容测量,单位F
                    {
                        if (value >= 100000000)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                // The limit is 1350, so 1349.9 still prints as a number, while 1350 gives OL.
                case (int)MeasType.TEMP://温度测量,单位℃
                    {
                        if (value >= 1350)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                // The amp types share the limit of 10: 9.999 prints as 9.999 and 10 gives OL.
                case (int)MeasType.ADC://直流电流测量,单位A
                    {
                        if (value >= 10)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                case (int)MeasType.mADC://直流毫安电流测量,单位mA
                    {
                        if (value >= 500)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                // The microamp types share the limit of 5000, so 4999.25 prints as 4999.250.
                case (int)MeasType.uADC://直流微安电流测量,单位μA
                    {
                        if (value >= 5000)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                case (int)MeasType.mVAC://交流毫伏电流测量,单位mV
                    {
                        if (value >= 500)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                case (int)MeasType.AAC://交流电流测量,单位A
                    {
                        if (value >= 10)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                case (int)MeasType.mAAC://交流毫安电流测量,单位mA
                    {
                        if (value >= 500)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                case (int)MeasType.uAAC://交流微安电流测量,单位μA
                    {
                        if (value >= 5000)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                
                // Both frequency codes share this branch and its limit of 10000000.
                case (int)MeasType.HZ2://频率,单位Hz
                case (int)MeasType.HZ1://频率测量,单位Hz
                    {
                        if (value >= 10000000)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
                // This type uses the same limit of 1000 as VAC and VDC.
                case (int)MeasType.VACDC://交直流Vdc电压,单位V
                    {
                        if (value >= 1000)
                        {
                            str = "OL";
                        }
                        else
                        {
                            str = value.ToString("F3");
                        }
                        break;
                    }
            }
            return str;
        }

    }
}
