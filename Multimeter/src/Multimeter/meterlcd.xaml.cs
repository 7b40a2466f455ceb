/*
 * Shows multimeter readings in a WPF user control and sends the front-panel button commands back
 * to the meter. UpdateLCD takes one MeterData record and stores it as LastSamplingData. It copies
 * the record's DataCount and MeasType into dependency properties, then sets the unit icons and
 * fills a main reading plus up to three secondary rows according to the record's data type. A
 * change of MeasType runs a static callback that clears the shared graph and collection held by
 * Page_Main. Button clicks turn the clicked button's name into a four-byte command and pass it to
 * Page_Main.scanWindow.SendCmd.
 */
using System;
using System.IO.Ports;
using System.Windows;
using System.Windows.Controls;
using ZedGraph;
namespace Multimeter
{
    /// <summary>
    /// MeterLCD.xaml 的交互逻辑
    /// </summary>
    public partial class MeterLCD : UserControl
    {
        /// <summary>
        /// Registered with a default of false and no change callback.
        /// </summary>
        public static readonly DependencyProperty IsConnectProperty =
            DependencyProperty.Register("IsConnect", typeof(bool), typeof(MeterLCD),
            new UIPropertyMetadata(false));

        /// <summary>
        /// Defaults to 0 and has a change callback. The first record whose MeasType is not 0, for
        /// example 3, therefore runs MeasTypeCallBack and resets the graph.
        /// </summary>
        public static readonly DependencyProperty MeasTypeProperty =
        DependencyProperty.Register("MeasType", typeof(int), typeof(MeterLCD), new PropertyMetadata(0, MeasTypeCallBack));

        /// <summary>
        /// Defaults to 1; UpdateLCD overwrites it from every record it displays.
        /// </summary>
        public static readonly DependencyProperty DataCountProperty =
           DependencyProperty.Register("DataCount", typeof(int), typeof(MeterLCD), new PropertyMetadata(1, DataCountCallBack));



        /// <summary>
        /// Holds the most recent record passed to UpdateLCD, so other code can read the last
        /// reading without decoding a new frame. It starts as an empty MeterData before the first
        /// update.
        /// </summary>
        public MeterData LastSamplingData = new MeterData();
        public MeterLCD()
        {
            InitializeComponent();
        }


        public bool IsConnect
        {
            get { return (bool)GetValue(IsConnectProperty); }
            set { SetValue(IsConnectProperty, value); }
        }


        public int MeasType
        {
            get { return (int)GetValue(MeasTypeProperty); }
            set { SetValue(MeasTypeProperty, value); }
        }
        
        /// <summary>
        /// Resets the trend display when the measurement type changes, so samples of different
        /// kinds do not share one curve or one Y range. The first curve is emptied and the Y axis
        /// is set back to -1..1 only when the static graph control exists. Page_Main.ObsCollect is
        /// cleared in either case, so it must already exist when MeasType first changes.
        /// </summary>
        private static void MeasTypeCallBack(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue != e.OldValue)
            {
                if (Page_Main.zedControl != null)
                {
                    Page_Main.zedControl.GraphPane.CurveList[0].Clear();
                    Page_Main.zedControl.GraphPane.YAxis.Scale.Min = -1;
                    Page_Main.zedControl.GraphPane.YAxis.Scale.Max = 1;
                }
                Page_Main.ObsCollect.Clear();
            }
        }

        public int DataCount
        {
            get { return (int)GetValue(DataCountProperty); }
            set { SetValue(DataCountProperty, value); }
        }

        private static void DataCountCallBack(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {


        }


        /// <summary>
        /// Builds the command from the clicked button's Name, so the names in the XAML must match
        /// these cases exactly. The sender must be a Button, or reading bt.Name throws. A button
        /// whose name matches no case leaves cmd_data as the initial one-byte array of zero, and
        /// that array is still sent.
        /// </summary>
        private void BtnSendCMD_Click(object sender, RoutedEventArgs e)
        {
            Button bt = sender as Button;
            byte[] cmd_data = new byte[1];
            switch (bt.Name)
            {
                case "btnHOLD":
                    cmd_data = new byte[4] { 0xB0, 0x90, 0x00, 0xB1 };
                    break;
                case "btnMAXMIN":
                    cmd_data = new byte[4] { 0xB0, 0x91, 0x00, 0xB1 };
                    break;
                case "btnREL":
                    cmd_data = new byte[4] { 0xB0, 0x92, 0x00, 0xB1 };
                    break;
                case "btnPEAK":
                    cmd_data = new byte[4] { 0xB0, 0x93, 0x00, 0xB1 };
                    break;
                case "btnRANGE":
                    cmd_data = new byte[4] { 0xB0, 0x94, 0x00, 0xB1 };
                    break;
                case "btnMODE":
                    cmd_data = new byte[4] { 0xB0, 0x97, 0x00, 0xB1 };
                    break;
            }

            // Sends through the static scan window on Page_Main, so that window must exist before
            // any of these buttons is clicked.
            Page_Main.scanWindow.SendCmd(cmd_data);
        }

        /// <summary>
        /// Renders one record onto the display. Data[0] is always read, so Data must hold at least
        /// one entry. Several types need more: MaxMin and Peak read up to Data[3], while Rel, DCAC
        /// and frequency with MS or trigger flags read up to Data[2]. A shorter array makes the
        /// indexing throw partway through, leaving some labels already updated.
        /// </summary>
        public void UpdateLCD(MeterData meterData)
        {
            LastSamplingData = meterData;
            // These run before any label changes. When MeasType differs from its current value,
            // its callback clears the graph at once, before the labels show the new mode.
            DataCount = meterData.DataCount;
            MeasType = meterData.MeasType;
           
            // 显示单位
            switch (meterData.Data[0].Unit)
            {
                case "Ω@":
                    imgBeep.Visibility = Visibility.Visible;
                    imgDiodes.Visibility = Visibility.Hidden;
                    lblMainUnit.Visibility = Visibility.Hidden;
                    lblMainUnitFlag.Visibility = Visibility.Visible;
                    lblMainUnitFlag.Content = "Ω";
                    break;
                case "VE":
                    imgBeep.Visibility = Visibility.Hidden;
                    imgDiodes.Visibility = Visibility.Visible;
                    lblMainUnit.Visibility = Visibility.Hidden;
                    lblMainUnitFlag.Visibility = Visibility.Visible;
                    lblMainUnitFlag.Content = "V";
                    break;
                default:
                    imgBeep.Visibility = Visibility.Hidden;
                    imgDiodes.Visibility = Visibility.Hidden;
                    lblMainUnit.Visibility = Visibility.Visible;
                    lblMainUnitFlag.Visibility = Visibility.Hidden;
                    break;
            }


            // 显示State1，数据1-3，单位
            switch ((MeterDataType)(meterData.Type))
            {
                // Plain reading: only the main value is shown, and all three secondary rows are
                // blanked.
                case MeterDataType.DataCommon:
                    // 无
                    if (meterData.IsHOLD)
                    {
                        lblMainSybol.Content = "HOLD";
                    }
                    else
                    {
                        lblMainSybol.Content = "";
                    }
                    if (meterData.IsLO)
                    {
                        lblGlobalSybol.Content = "LO";
                    }
                    else
                    {
                        lblGlobalSybol.Content = "";
                    }
                    lblMainValue.Content = meterData.Data[0].StrValue;
                    lblMainUnit.Content = meterData.Data[0].Unit;
                    lblSupValue.Content = "";
                    lblSupUnit.Content = "";
                    lblSupSybol.Content = "";

                    lblSupValue2.Content = "";
                    lblSupUnit2.Content = "";
                    lblSupSybol2.Content = "";

                    lblSupValue3.Content = "";
                    lblSupUnit3.Content = "";
                    lblSupSybol3.Content = "";


                    break;
                case MeterDataType.DataMaxMin:
                    // ③  MaxMin （电压、电流） 
                    if (meterData.IsHOLD)
                    {
                        lblMainSybol.Content = "HOLD";
                    }
                    else
                    {
                        lblMainSybol.Content = "";
                    }
                    if (meterData.IsLO)
                    {
                        lblGlobalSybol.Content = "LO";
                    }
                    else
                    {
                        lblGlobalSybol.Content = "";
                    }
                    // The rows are not filled in index order: Max comes from Data[1], Avg from
                    // Data[3] and Min from Data[2].
                    lblMainValue.Content = meterData.Data[0].StrValue;
                    lblMainUnit.Content = meterData.Data[0].Unit;

                    lblSupSybol.Content = "Max";
                    lblSupValue.Content = meterData.Data[1].StrValue;
                    lblSupUnit.Content = meterData.Data[1].Unit;

                    lblSupSybol2.Content = "Avg";
                    lblSupValue2.Content = meterData.Data[3].StrValue;
                    lblSupUnit2.Content = meterData.Data[3].Unit;

                    lblSupSybol3.Content = "Min";
                    lblSupValue3.Content = meterData.Data[2].StrValue;
                    lblSupUnit3.Content = meterData.Data[2].Unit;


                    break;
                // Unlike the other modes, the main symbol always carries "REL", with "REL HOLD"
                // when the record is held.
                case MeterDataType.DataRel:
                    // ④  Rel （蜂鸣、二极管、电阻）
                    if (meterData.IsHOLD)
                    {
                        lblMainSybol.Content = "REL HOLD";
                    }
                    else
                    {
                        lblMainSybol.Content = "REL";
                    }
                    if (meterData.IsLO)
                    {
                        lblGlobalSybol.Content = "LO";
                    }
                    else
                    {
                        lblGlobalSybol.Content = "";
                    }
                    lblMainValue.Content = meterData.Data[0].StrValue;
                    lblMainUnit.Content = meterData.Data[0].Unit;
                    // Row one, labelled Ref, shows Data[1]; row two shows Data[2] with no symbol;
                    // row three is blanked.
                    lblSupValue.Content = meterData.Data[1].StrValue;
                    lblSupUnit.Content = meterData.Data[1].Unit;
                    lblSupSybol.Content = "Ref";
                    lblSupValue2.Content = meterData.Data[2].StrValue;
                    lblSupUnit2.Content = meterData.Data[2].Unit;
                    lblSupSybol2.Content = "";

                    lblSupValue3.Content = "";
                    lblSupUnit3.Content = "";
                    lblSupSybol3.Content = "";
                    break;
                case MeterDataType.DataPeak:
                    // ⑤  Peak（交流电压、交流电流） 
                    if (meterData.IsHOLD)
                    {
                        lblMainSybol.Content = "HOLD";
                    }
                    else
                    {
                        lblMainSybol.Content = "";
                    }
                    if (meterData.IsLO)
                    {
                        lblGlobalSybol.Content = "LO";
                    }
                    else
                    {
                        lblGlobalSybol.Content = "";
                    }
                    lblMainValue.Content = meterData.Data[0].StrValue;
                    lblMainUnit.Content = meterData.Data[0].Unit;

                    // Here the rows follow index order: PMax is Data[1], Avg is Data[2] and PMin
                    // is Data[3].
                    lblSupSybol.Content = "PMax";
                    lblSupValue.Content = meterData.Data[1].StrValue;
                    lblSupUnit.Content = meterData.Data[1].Unit;
                    lblSupSybol2.Content = "Avg";
                    lblSupValue2.Content = meterData.Data[2].StrValue;
                    lblSupUnit2.Content = meterData.Data[2].Unit;
                    lblSupSybol3.Content = "PMin";
                    lblSupValue3.Content = meterData.Data[3].StrValue;
                    lblSupUnit3.Content = meterData.Data[3].Unit;

                    break;
                case MeterDataType.DataDCAC:
                    //⑥ DCAC  (交流+直流电压、交流+直流电流) 
                    if (meterData.IsHOLD)
                    {
                        lblMainSybol.Content = "HOLD";
                    }
                    else
                    {
                        lblMainSybol.Content = "";
                    }
                    if (meterData.IsLO)
                    {
                        lblGlobalSybol.Content = "LO";
                    }
                    else
                    {
                        // "AC+DC" takes the global symbol's place whenever LO is not set, so LO
                        // hides the mode marker.
                        lblGlobalSybol.Content = "AC+DC";
                    }

                    // The main value is Data[2], while Data[1] and Data[0] fill rows one and two.
                    // The order is reversed compared with the other modes.
                    lblMainValue.Content = meterData.Data[2].StrValue;
                    lblMainUnit.Content = meterData.Data[2].Unit;
                    lblSupValue.Content = meterData.Data[1].StrValue;
                    lblSupUnit.Content = meterData.Data[1].Unit;
                    lblSupSybol.Content = "";
                    lblSupValue2.Content = meterData.Data[0].StrValue;
                    lblSupUnit2.Content = meterData.Data[0].Unit;
                    lblSupSybol2.Content = "";

                    lblSupValue3.Content = "";
                    lblSupUnit3.Content = "";
                    lblSupSybol3.Content = "";



                    break;
                // AC+dB: the AC reading is the main value, the dB level the first secondary row.
                case MeterDataType.DataACDB:
                    if (meterData.IsHOLD)
                    {
                        lblMainSybol.Content = "HOLD";
                    }
                    else
                    {
                        lblMainSybol.Content = "";
                    }
                    if (meterData.IsLO)
                    {
                        lblGlobalSybol.Content = "LO";
                    }
                    else
                    {
                        lblGlobalSybol.Content = "";
                    }
                    lblMainValue.Content = meterData.Data[0].StrValue;
                    lblMainUnit.Content = meterData.Data[0].Unit;
                    lblSupValue.Content = meterData.Data[1].StrValue;
                    lblSupUnit.Content = meterData.Data[1].Unit;
                    lblSupSybol.Content = "";

                    lblSupValue2.Content = "";
                    lblSupUnit2.Content = "";
                    lblSupSybol2.Content = "";

                    lblSupValue3.Content = "";
                    lblSupUnit3.Content = "";
                    lblSupSybol3.Content = "";
                    break;
                // Frequency records carry no LO flag, so the global symbol is cleared of the
                // previous mode's text.
                case MeterDataType.DataFreq:
                    // ⑦  频率
                    if (meterData.IsHOLD)
                    {
                        lblMainSybol.Content = "HOLD";
                    }
                    else
                    {
                        lblMainSybol.Content = "";
                    }
                    lblGlobalSybol.Content = "";
                    lblMainValue.Content = meterData.Data[0].StrValue;
                    lblMainUnit.Content = meterData.Data[0].Unit;
                  
                    // With IsHZ set, rows one and two are blanked; if none of IsHZ, IsMS, IsTRIGP
                    // or IsTRIGN is set, those rows keep what the previous record put there.
                    if (meterData.IsHZ)
                    {
                        lblSupValue.Content = "";
                        lblSupUnit.Content = "";
                        lblSupValue2.Content = "";
                        lblSupUnit2.Content = "";
                    }

                    // Either branch of the HZ1 check fills rows one and two from Data[1] and
                    // Data[2]. The result is the same whatever MeasType the record has, and this
                    // check runs after the IsHZ blanking.
                    if (meterData.IsMS || meterData.IsTRIGP || meterData.IsTRIGN)
                    {
                        // 脉宽
                        if (meterData.MeasType == (int)MainWindow.MeasType.HZ1)
                        {
                            lblSupValue.Content = meterData.Data[1].StrValue;
                            lblSupUnit.Content = meterData.Data[1].Unit;
                            lblSupValue2.Content = meterData.Data[2].StrValue;
                            lblSupUnit2.Content = meterData.Data[2].Unit;
                            
                        }
                        else
                        {
                            lblSupValue.Content = meterData.Data[1].StrValue;
                            lblSupUnit.Content = meterData.Data[1].Unit;
                            lblSupValue2.Content = meterData.Data[2].StrValue;
                            lblSupUnit2.Content = meterData.Data[2].Unit;

                        }
                    }

                    lblSupValue3.Content = "";
                    lblSupUnit3.Content = "";
                 
                    // All symbols are blanked first, so a trigger marker from an earlier record
                    // does not remain when the current record has no trigger flag.
                    lblSupSybol.Content = "";
                    lblSupSybol2.Content = "";
                    lblSupSybol3.Content = "";

                    if (meterData.IsTRIGP)
                    {
                        lblSupSybol2.Content = "TRIG+";
                    }

                    // Checked after TRIG+, so a record with both trigger flags set shows "TRIG-".
                    if (meterData.IsTRIGN)
                    {
                        lblSupSybol2.Content = "TRIG-";
                    }

                    break;
            }
        }

    }
}
