/*
 * Shows a recorded meter data file as lists and a ZedGraph chart. The constructor splits the
 * records into up to three channels by how often each number No repeats, then builds per-channel
 * points and min/max values, binds the lists and checks the first channel's box. The check box
 * handlers maintain CurrentCurveList, where position i names the channel that curve slot i and its
 * Y axis show. Both handlers end in LoadData, which refills the curve slots, widens the axis
 * scales and rewrites the summary text. The Paint handler places curve name labels above the axes,
 * MouseMove shows a tooltip for each point, and the context menu restores zoom or saves the chart
 * as an image.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Windows.Forms;
using ZedGraph;
using static Multimeter.Common;
using System.Drawing.Imaging;
using UserControl = System.Windows.Controls.UserControl;
using ContextMenu = System.Windows.Forms.ContextMenu;
using MessageBox = System.Windows.MessageBox;
using ToolTip = System.Windows.Controls.ToolTip;

namespace Multimeter
{
    public partial class Page_DataSheet : UserControl
    {
        public enum NameIndex
        {
            Index1 = 0,
            Index2 = 1,
            Index3 = 2,
        }
        /// <summary>
        /// One point list per channel, filled in the constructor in record order, so point k of
        /// channel c belongs to record ObsSubColect[c][k].
        /// </summary>
        public List<PointPairList> dataList = new List<PointPairList>();
        /// <summary>
        /// Every record as passed in, including any beyond the third with the same No, which no
        /// channel list receives.
        /// </summary>
        public ObservableCollection<ListData> ObsAllColect = new ObservableCollection<ListData>();
        /// <summary>
        /// Channel lists: the first record carrying a given No goes to index 0, the second to index
        /// 1 and the third to index 2.
        /// </summary>
        public List<ObservableCollection<ListData>> ObsSubColect = new List<ObservableCollection<ListData>>
        {
            new ObservableCollection<ListData>(),
            new ObservableCollection<ListData>(),
            new ObservableCollection<ListData>()
        };

        /// <summary>
        /// Reading extremes per channel for the summary text; maxValues is forced to
        /// double.MaxValue by any "OL" record, so LoadData then prints "OL" as the maximum.
        /// </summary>
        public List<double> minValues = new List<double>();
        public List<double> maxValues = new List<double>();
        /// <summary>
        /// Extremes of the numeric readings only, which LoadData uses to widen the Y axis scales; a
        /// channel with no numeric reading keeps MaxValue and MinValue here.
        /// </summary>
        public List<double> minGraphs = new List<double>();
        public List<double> maxGraphs = new List<double>();
        /// <summary>
        /// Both lists take the Unit of each channel's first record, so a channel's label and its
        /// unit text are the same string.
        /// </summary>
        public List<string> nameValues = new List<string>();
        public List<string> unitValues = new List<string>();
        public ToolTip tootip = new ToolTip();
        /// <summary>
        /// Chart time range in XDate form, taken from the first and last records; LoadData pins the
        /// X axis to it.
        /// </summary>
        private double minDateTime = double.MaxValue;
        private double maxDateTime = double.MinValue;

        private bool IsInitUnit = false;

        /// <summary>
        /// Channel indices shown, in slot order: entry i is the channel drawn by CurveList[i] on
        /// the i-th Y axis in use.
        /// </summary>
        List<int> CurrentCurveList = new List<int>();
        /// <summary>
        /// Number of channels found, from 0 to 3; it sets the size of the per-channel lists and
        /// which check boxes and tabs appear.
        /// </summary>
        int ListCount = 0;
        /// <summary>
        /// Grouping cursor: CurrentIndex is the No being matched and odometer counts records
        /// already seen with that No.
        /// </summary>
        int CurrentIndex = 1;
        int odometer = 0;

        /// <summary>
        /// Expects showData to be non-empty, ordered by time and with No values climbing as "1",
        /// "2", ...; First() and Last() throw on an empty list.
        /// </summary>
        public Page_DataSheet(MeterData meterData, List<ListData> showData,string fileName)
        {
            InitializeComponent();
            dataList.Add(new PointPairList());
            dataList.Add(new PointPairList());
            dataList.Add(new PointPairList());

            for (int i = 0; i < showData.Count; i++)
            {
                 
                ObsAllColect.Add(showData[i]);
                // Advances CurrentIndex until it equals this record's No and resets the count at
                // each step. Example: Nos "1","1","2" give counts 1, 2, 1, so the records go to
                // channels 0, 1 and 0.
                while(true)
                {
                    if (showData[i].No == CurrentIndex.ToString())
                    {
                        odometer++;

                        switch (odometer)
                        {
                            case 1:
                                ObsSubColect[0].Add(showData[i]);
                                // ListCount only grows, so it ends as the largest number of
                                // records that any single No carried, capped at 3.
                                ListCount = 1 > ListCount ? 1 : ListCount;
                                break;
                            case 2:
                                ObsSubColect[1].Add(showData[i]);
                                ListCount = 2 > ListCount ? 2 : ListCount;
                                break;
                            case 3:
                                ObsSubColect[2].Add(showData[i]);
                                ListCount = 3 > ListCount ? 3 : ListCount;
                                break;
                        }
                        break;
                    }
                    CurrentIndex++;
                    // A No that is never reached, such as a lower number or non-numeric text, ends
                    // the search here, and the constructor returns before any date, chart or list
                    // setup runs.
                    if(CurrentIndex>100000)
                    {
                        return;
                    }
                    odometer = 0;
               }
            }
            minDateTime = new XDate(DateTime.Parse(showData.First().Time));
            maxDateTime = new XDate(DateTime.Parse(showData.Last().Time));
            // Each channel is assumed to have at least one record, since its first record's Unit
            // is read; case 1 above guarantees this for channels below ListCount.
            for (int i = 0; i < ListCount; i++)
            {
                minValues.Add(double.MaxValue);
                maxValues.Add(double.MinValue);
                minGraphs.Add(double.MaxValue);
                maxGraphs.Add(double.MinValue);
                nameValues.Add(ObsSubColect[i][0].Unit);
                unitValues.Add(ObsSubColect[i][0].Unit);
                for (int j = 0; j < ObsSubColect[i].Count; j++)
                {
                    // An "OL" reading is kept as a point with Y at double.MaxValue so point
                    // indices stay aligned with the channel's records for the tooltip. It is left
                    // out of minValues and of the graph range.
                    if (ObsSubColect[i][j].Value != "OL")
                    {
                        // double.Parse reads the stored text with the current culture, so a value
                        // written with another decimal separator throws here.
                        minValues[i] = Math.Min(minValues[i], double.Parse(ObsSubColect[i][j].Value));
                        maxValues[i] = Math.Max(maxValues[i], double.Parse(ObsSubColect[i][j].Value));

                        minGraphs[i] = Math.Min(minGraphs[i], double.Parse(ObsSubColect[i][j].Value));
                        maxGraphs[i] = Math.Max(maxGraphs[i], double.Parse(ObsSubColect[i][j].Value));
                        var date = DateTime.Parse(ObsSubColect[i][j].Time);
                        var d = new XDate(date);
                        dataList[i].Add(d, double.Parse(ObsSubColect[i][j].Value));
                    }
                    else
                    {
                        maxValues[i] = double.MaxValue;
                        var date = DateTime.Parse(ObsSubColect[i][j].Time);
                        var d = new XDate(date);
                        dataList[i].Add(d, double.MaxValue);
                    }
                }


            }
            // The three channel lists are bound in the same order as the channel check boxes
            // below: chkVPeak, chkV and chkIPeak.
            listAll.ItemsSource = ObsAllColect;
            listVPeak.ItemsSource = ObsSubColect[0];
            listV.ItemsSource = ObsSubColect[1];
            listIPeak.ItemsSource = ObsSubColect[2];
            InitZedGraph(zedControl1);
            zedControl1.Paint += ZedControl1_Paint;
            zedControl1.MouseMove += ZedControl1_MouseMove;
            zedControl1.MouseLeave += (s, e) => tootip.IsOpen = false;

            // The WinForms menu is needed because the chart is a WinForms control; item 0 restores
            // the zoom and item 1 saves an image.
            ContextMenu ctxMenu = new ContextMenu();
            ctxMenu.MenuItems.Add(FindResource("menuRestoreScale").ToString());
            ctxMenu.MenuItems.Add(FindResource("menuItemSave").ToString());
            ctxMenu.MenuItems[0].Click += new System.EventHandler(RestoreScale);
            ctxMenu.MenuItems[1].Click += new System.EventHandler(saveImg);
            zedControl1.ContextMenu = ctxMenu;
            
            lblFileName.Content = fileName;
            // Shows a check box and tab for each channel found, labelled with its unit text, and
            // hides the rest.
            switch (ListCount)
            {
                case 1:
                    chkVPeak.Content = nameValues[0];
                    tabVPEAK.Header = nameValues[0];
                    chkVPeak.Visibility = Visibility.Visible;
                    tabVPEAK.Visibility = Visibility.Visible;
                    chkIPeak.Visibility = Visibility.Hidden;
                    tabIPEAK.Visibility = Visibility.Hidden;
                    chkV.Visibility = Visibility.Hidden;
                    tabV.Visibility = Visibility.Hidden;
                    break;
                case 2:
                    chkVPeak.Content = nameValues[0];
                    tabVPEAK.Header = nameValues[0];
                    chkV.Content = nameValues[1];
                    tabV.Header = nameValues[1];
                    chkVPeak.Visibility = Visibility.Visible;
                    tabVPEAK.Visibility = Visibility.Visible;
                    chkV.Visibility = Visibility.Visible;
                    tabV.Visibility = Visibility.Visible;
                    chkIPeak.Visibility = Visibility.Hidden;
                    tabIPEAK.Visibility = Visibility.Hidden;
                    break;
                case 3:
                    chkVPeak.Content = nameValues[0];
                    tabVPEAK.Header = nameValues[0];
                    chkV.Content = nameValues[1];
                    tabV.Header = nameValues[1];
                    chkIPeak.Content = nameValues[2];
                    tabIPEAK.Header = nameValues[2];
                    chkVPeak.Visibility = Visibility.Visible;
                    tabVPEAK.Visibility = Visibility.Visible;
                    chkIPeak.Visibility = Visibility.Visible;
                    tabIPEAK.Visibility = Visibility.Visible;
                    chkV.Visibility = Visibility.Visible;
                    tabV.Visibility = Visibility.Visible;
                    break;
            }

            // Setting IsChecked raises the box's Checked event, which is how the first channel is
            // plotted initially.
            chkVPeak.IsChecked = true;

            // The combined list tab is hidden when there is only one channel.
            if(ListCount<2)
            {
                tabALL.Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Undoes every zoom and pan step stored for the pane.
        /// </summary>
        private void RestoreScale(object sender, EventArgs e)
        {
            zedControl1.ZoomOutAll(zedControl1.GraphPane);
        }

        /// <summary>
        /// Shows the record behind the nearest visible point (No, value and unit, time) in tootip
        /// beside the pointer; away from every point the tooltip closes. Curve slot i shows
        /// channel CurrentCurveList[i], whose records map one to one onto its points.
        /// </summary>
        private void ZedControl1_MouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            CurveItem curve;
            int iPt;
            // The index check skips curves in slots that no selected channel fills, since
            // CurrentCurveList has no entry for them.
            if (zedControl1.GraphPane.FindNearestPoint(new PointF(e.X, e.Y), out curve, out iPt) && curve.IsVisible
                && zedControl1.GraphPane.CurveList.IndexOf(curve) < CurrentCurveList.Count)
            {
                ListData data = ObsSubColect[CurrentCurveList[zedControl1.GraphPane.CurveList.IndexOf(curve)]][iPt];
                tootip.Content = "No.:" + data.No + "\r\n" + data.Value + " " + data.Unit + "\r\n" + data.Time;
                // Mouse coordinates are device pixels; the offsets are in WPF units.
                double factor = this.GetDpiFactor();
                tootip.PlacementTarget = wfHost;
                tootip.Placement = System.Windows.Controls.Primitives.PlacementMode.Relative;
                tootip.HorizontalOffset = (e.X + 16) * factor;
                tootip.VerticalOffset = (e.Y + 16) * factor;
                tootip.IsOpen = true;
            }
            else
            {
                tootip.IsOpen = false;
            }
        }
        /// <summary>
        /// The new channel takes the next free slot, and the slot picks its axis: 0 uses the left
        /// YAxis, 1 the Y2Axis with its scale shown, 2 the second entry in YAxisList.
        /// </summary>
        private void chkData_Checked(object sender, RoutedEventArgs e)
        {
            FrameworkElement ckBoxTag = sender as FrameworkElement;
            int curveIndex = -1;
            Axis v = zedControl1.GraphPane.YAxis;

            switch (CurrentCurveList.Count)
            {
                case 0:
                    curveIndex = 0;
                    v = zedControl1.GraphPane.YAxis;
                    break;
                case 1:
                    curveIndex = 1;
                    v = zedControl1.GraphPane.Y2Axis;
                    v.Scale.IsVisible = true;
                    v.MajorTic.IsOutside = true;
                    break;
                case 2:
                    curveIndex = 2;
                    v = zedControl1.GraphPane.YAxisList[1];
                    break;
                // With three curves already shown, the box is unchecked again. The Unchecked
                // handler is detached for the reset so that it does not hide a curve and drop a
                // channel from CurrentCurveList.
                case 3:
                    MessageBox.Show(FindResource("msgShowCurves").ToString());
                    var c = ckBoxTag as System.Windows.Controls.CheckBox;
                    c.Unchecked -= chkData_UnChecked;
                    c.IsChecked = false;
                    c.Unchecked += chkData_UnChecked;
                    return;
            }

            v.IsVisible = true;
            // The box name, not its position, maps to the channel index, so these names must stay
            // in line with the XAML and the ItemsSource binding order.
            switch (ckBoxTag.Name)
            {
                case "chkVPeak":
                    CurrentCurveList.Add(0);
                    break;
                case "chkV":
                    CurrentCurveList.Add(1);
                    break;
                case "chkIPeak":
                    CurrentCurveList.Add(2);
                    break;
            }
            LoadData();
        }
        /// <summary>
        /// Hides the highest filled slot and its axis, then removes the unchecked channel by value.
        /// Example: with [0, 2], unchecking chkVPeak hides slot 1 and the Y2 scale, leaving [2],
        /// and LoadData then moves channel 2 into slot 0 on the left axis.
        /// </summary>
        private void chkData_UnChecked(object sender, RoutedEventArgs e)
        {
            FrameworkElement ckBoxTag = sender as FrameworkElement;
            int curveIndex = -1;
            Axis v = zedControl1.GraphPane.YAxis;

            switch (CurrentCurveList.Count)
            {
                // Nothing is shown, so there is no slot to clear.
                case 0:
                    return;
                case 1:
                    curveIndex = 0;
                    v = zedControl1.GraphPane.YAxis;
                    zedControl1.GraphPane.CurveList[curveIndex].IsVisible = false;
                    break;
                case 2:
                    curveIndex = 1;
                    v = zedControl1.GraphPane.Y2Axis;
                    zedControl1.GraphPane.CurveList[curveIndex].IsVisible = false;
                    v.Scale.IsVisible = false;
                    v.MajorTic.IsOutside = false;
                    break;
                case 3:
                    curveIndex = 2;
                    v = zedControl1.GraphPane.YAxisList[1];
                    zedControl1.GraphPane.CurveList[curveIndex].IsVisible = false;
                    v.IsVisible = false;
                    break;
            }
            switch (ckBoxTag.Name)
            {
                case "chkVPeak":
                    CurrentCurveList.Remove(0);
                    break;
                case "chkV":
                    CurrentCurveList.Remove(1);
                    break;
                case "chkIPeak":
                    CurrentCurveList.Remove(2);
                    break;
            }
            LoadData();
        }
        /// <summary>
        /// Slots at or beyond CurrentCurveList.Count keep their old points; only their IsVisible
        /// flag, set by the check box handlers, keeps them hidden.
        /// </summary>
        private void LoadData()
        {
            txtDataInfo.Text = "";
            string dataInfo = "";
            dataInfo += string.Format("{0}{1}\r\n", FindResource("lblFileName"), lblFileName.Content);
            dataInfo += string.Format("{0}{1}\r\n", FindResource("lblStatrTime"), new XDate(minDateTime).ToString("yy/MM/dd HH:mm:ss"));
            dataInfo += string.Format("{0}{1}\r\n", FindResource("lblEndTime"), new XDate(maxDateTime).ToString("yy/MM/dd HH:mm:ss"));
            // Each selected channel is placed in the slot matching its position, gets its name as
            // Tag for the Paint labels, and adds one summary line.
            for (int i = 0; i < CurrentCurveList.Count; i++)
            {
                double maxgraph = 1;
                double mingraph = 0;

                string max = "OL";
                string min = "OL";
                zedControl1.GraphPane.CurveList[i].Points = dataList[CurrentCurveList[i]];
                zedControl1.GraphPane.CurveList[i].Tag = string.Format("{0}", nameValues[CurrentCurveList[i]]);
                zedControl1.GraphPane.CurveList[i].IsVisible = true;
                // Shows "OL" for the minimum when the channel had no numeric reading. For the
                // maximum it shows "OL" when any reading was "OL".
                if (minValues[CurrentCurveList[i]] != double.MaxValue)
                {
                    min = minValues[CurrentCurveList[i]].ToString("F2");
                }

                if (maxValues[CurrentCurveList[i]] != double.MaxValue)
                {
                    max = maxValues[CurrentCurveList[i]].ToString("F2");
                }
                maxgraph = maxGraphs[CurrentCurveList[i]];
                mingraph = minGraphs[CurrentCurveList[i]];
                dataInfo += string.Format("{0},MIN:{1} {2},MAX:{3} {4}\r\n", nameValues[CurrentCurveList[i]], min, unitValues[CurrentCurveList[i]], max, unitValues[CurrentCurveList[i]]);
                // Axis scales only ever widen. Example: a scale of 0 to 10 with readings from 2 to
                // 15 keeps its minimum and takes 16 as its maximum. A channel with only "OL"
                // readings leaves both ends unchanged, because MaxValue minus 1 and MinValue plus
                // 1 fail both tests.
                switch (i)
                {
                    case 0:
                        zedControl1.GraphPane.YAxis.Scale.Min = zedControl1.GraphPane.YAxis.Scale.Min <= mingraph ? zedControl1.GraphPane.YAxis.Scale.Min : mingraph - 1;
                        zedControl1.GraphPane.YAxis.Scale.Max = zedControl1.GraphPane.YAxis.Scale.Max >= maxgraph ? zedControl1.GraphPane.YAxis.Scale.Max : maxgraph + 1;
                        break;
                    case 1:
                        zedControl1.GraphPane.Y2Axis.Scale.Min = zedControl1.GraphPane.Y2Axis.Scale.Min <= mingraph ? zedControl1.GraphPane.Y2Axis.Scale.Min : mingraph - 1;
                        zedControl1.GraphPane.Y2Axis.Scale.Max = zedControl1.GraphPane.Y2Axis.Scale.Max >= maxgraph ? zedControl1.GraphPane.Y2Axis.Scale.Max : maxgraph + 1;
                        break;
                    case 2:
                        zedControl1.GraphPane.YAxisList[1].Scale.Min= zedControl1.GraphPane.YAxisList[1].Scale.Min <= mingraph ? zedControl1.GraphPane.YAxisList[1].Scale.Min : mingraph - 1;
                        zedControl1.GraphPane.YAxisList[1].Scale.Max= zedControl1.GraphPane.YAxisList[1].Scale.Max >= maxgraph ? zedControl1.GraphPane.YAxisList[1].Scale.Max : maxgraph + 1;
                        break;
                }
            }


            txtDataInfo.Text += dataInfo;

            // The X axis always spans the whole file, whichever channels are shown.
            zedControl1.GraphPane.XAxis.Scale.Min = minDateTime;
            zedControl1.GraphPane.XAxis.Scale.Max = maxDateTime;
   
            zedControl1.AxisChange();
            zedControl1.Refresh();
        }
        /// <summary>
        /// Labels are placed in pane fractions from each axis width, so they follow axis size
        /// changes on every repaint. The objects list is cleared first so labels do not pile up.
        /// CurveList needs at least three curves, and every visible one needs a Tag.
        /// </summary>
        private void ZedControl1_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
            GraphPane pane = zedControl1.GraphPane;
            float leftMargins = 0;
            float rightMargins = 0;
            float rightMargins2 = 0;

            float factor = zedControl1.GraphPane.CalcScaleFactor();
            // CalcSpace's return value replaces the out value written into the same variable; the
            // result is the left axis width in pixels.
            leftMargins = zedControl1.GraphPane.YAxis.CalcSpace(e.Graphics, zedControl1.GraphPane, zedControl1.GraphPane.CalcScaleFactor(), out leftMargins);

            // With only one Y axis, the right-side widths stay 0.
            if (zedControl1.GraphPane.YAxisList.Count != 1)
            {
                rightMargins = zedControl1.GraphPane.YAxisList[1].CalcSpace(e.Graphics, zedControl1.GraphPane, zedControl1.GraphPane.CalcScaleFactor(), out rightMargins);
                rightMargins2 = zedControl1.GraphPane.Y2AxisList[0].CalcSpace(e.Graphics, zedControl1.GraphPane, zedControl1.GraphPane.CalcScaleFactor(), out rightMargins2);
            }
            double posX = leftMargins / zedControl1.GraphPane.Rect.Width;
            double posX2 = rightMargins / zedControl1.GraphPane.Rect.Width;
            double posX3 = rightMargins2 / zedControl1.GraphPane.Rect.Width;
            float TagWidth = 0;
            Font tagFont = new Font("Arial", 12 * factor);
            // Each visible label on the left side adds half its width as a fraction of the pane.
            // This pushes slot 0's label right of slot 2's label, which sits at 1.1 times the left
            // axis fraction.
            if (zedControl1.GraphPane.CurveList[2].IsVisible)
            {
                TagWidth += e.Graphics.MeasureString(zedControl1.GraphPane.CurveList[2].Tag.ToString(), tagFont).Width / (zedControl1.GraphPane.Rect.Width * 2);
            }
            if (zedControl1.GraphPane.CurveList[0].IsVisible)
            {
                TagWidth += e.Graphics.MeasureString(zedControl1.GraphPane.CurveList[0].Tag.ToString(), tagFont).Width / (zedControl1.GraphPane.Rect.Width * 2);
            }
            tagFont.Dispose();
            pane.GraphObjList.Clear();
            if (zedControl1.GraphPane.CurveList[0].IsVisible)
            {
                TextObj textObj = new TextObj(
                zedControl1.GraphPane.CurveList[0].Tag.ToString(),
                posX + TagWidth,
                0.02,
                CoordType.PaneFraction,
                AlignH.Center,
                AlignV.Top);
                textObj.FontSpec.Border.IsVisible = false;
                textObj.FontSpec.FontColor = fontRed;
                textObj.ZOrder = ZOrder.D_BehindAxis;
                textObj.FontSpec.Fill.Color = Color.FromArgb(248, 249, 251);
                pane.GraphObjList.Add(textObj);
            }
            if (zedControl1.GraphPane.CurveList[2].IsVisible)
            {
                TextObj textObj = new TextObj(
                zedControl1.GraphPane.CurveList[2].Tag.ToString(),
                posX * 1.1,
                0.02,
                CoordType.PaneFraction,
                AlignH.Center,
                AlignV.Top);
                textObj.FontSpec.Border.IsVisible = false;
                textObj.FontSpec.FontColor = fontGreen;
                textObj.ZOrder = ZOrder.D_BehindAxis;
                textObj.FontSpec.Fill.Color = Color.FromArgb(248, 249, 251);
                pane.GraphObjList.Add(textObj);
            }
            // Slot 1's label sits inside the right edge, one and a half right-axis widths from it.
            if (zedControl1.GraphPane.CurveList[1].IsVisible)
            {
                TextObj textObj = new TextObj(
                zedControl1.GraphPane.CurveList[1].Tag.ToString(),
                1 - posX3 - posX3 / 2,
                0.02,
                CoordType.PaneFraction,
                AlignH.Center,
                AlignV.Top);
                textObj.FontSpec.Border.Width = 0;
                textObj.FontSpec.Border.IsVisible = false;
                textObj.FontSpec.FontColor = fontBlue;
                textObj.FontSpec.Fill.Color = Color.FromArgb(248, 249, 251);
                textObj.ZOrder = ZOrder.D_BehindAxis;
                pane.GraphObjList.Add(textObj);
            }
        }

        /// <summary>
        /// Any failure, in the dialog, in drawing or in writing the file, is shown in a message box
        /// instead of being thrown.
        /// </summary>
        private void saveImg(object sender, EventArgs e)
        {
            try
            {
                SaveFileDialog saveFileDialog = new SaveFileDialog();
                saveFileDialog.Filter = "*.png|*.png";
                if (saveFileDialog.ShowDialog() == DialogResult.OK)
                {

                    // Both the target and source sizes are the control's own size, and with dec at
                    // 0 there is no border to trim.
                    int expW = zedControl1.Width;
                    int expH = zedControl1.Height;
                    double expR = (double)expW / expH;

                    int imgW = zedControl1.Width;
                    int imgH = zedControl1.Height;
                    double imgR = (double)imgW / imgH;

                    int newW = 0;
                    int newH = 0;
                    int dec = 0;
                    Bitmap temp;
                    if (expR > imgR)
                    {
                        newW = zedControl1.Width - dec * 2;
                        newH = (int)((double)expH * newW / expW - dec * 2);
                        temp = new Bitmap(zedControl1.Width, zedControl1.Height);
                        zedControl1.DrawToBitmap(temp, new System.Drawing.Rectangle(0, 0, zedControl1.Width, zedControl1.Height));

                        Bitmap bitmap = new Bitmap(newW, newH, PixelFormat.Format24bppRgb);
                        Graphics graphics = Graphics.FromImage(bitmap);
                        graphics.DrawImage(temp, new System.Drawing.Rectangle(0, 0, newW, newH), new System.Drawing.Rectangle(0, (zedControl1.Height - newH) / 2, newW, newH), System.Drawing.GraphicsUnit.Pixel);

                        graphics.Dispose();
                        bitmap.Save(saveFileDialog.FileName);
                        bitmap.Dispose();


                    }
                    else
                    {
                        // Example: an 800×600 control gives newH 600 and newW 800·600/600 = 800
                        // with a source origin of (0, 0), so the whole chart is copied unchanged
                        // into a 24-bit bitmap.
                        newH = zedControl1.Height - dec * 2;
                        newW = (int)((double)expW * newH / expH - dec * 2);
                        temp = new Bitmap(zedControl1.Width, zedControl1.Height);
                        zedControl1.DrawToBitmap(temp, new System.Drawing.Rectangle(0, 0, zedControl1.Width, zedControl1.Height));

                        Bitmap bitmap = new Bitmap(newW, newH, PixelFormat.Format24bppRgb);
                        Graphics graphics = Graphics.FromImage(bitmap);
                        graphics.DrawImage(temp, new System.Drawing.Rectangle(0, 0, newW, newH), new System.Drawing.Rectangle((zedControl1.Width - newW) / 2, 0, newW, newH), System.Drawing.GraphicsUnit.Pixel);

                        graphics.Dispose();
                        bitmap.Save(saveFileDialog.FileName);
                        bitmap.Dispose();
                    }
                    // The full-size capture is released after either branch has copied from it.
                    temp.Dispose();
                }
            }
            catch (Exception ex)
            {
				MessageBox.Show(ex.Message);
            }
        }
    }
}
