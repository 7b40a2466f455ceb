/*
 * Holds static helpers and shared state used across the program: decoding a 4-byte float from a
 * buffer, finding the serial port names of USB devices by vendor and product ID in the Windows
 * registry, turning a code into a one-character string, and preparing a ZedGraph chart for three
 * time-based curves. The methods do not depend on each other and keep no state between calls. The
 * static collections, Mode and the colors are shared by the whole process. The three colors repeat
 * the line colors InitZedGraph gives its curves, so text drawn in them matches the chart.
 */
using System;
using System.IO.Ports;
using System.Windows.Forms;
using System.Windows;
using System.Data;
using System.Drawing;
using System.Text;
using System.Collections.Generic;
using Microsoft.Win32;
using System.Text.RegularExpressions;
using ZedGraph;
using System.Collections.ObjectModel;


namespace Multimeter
{
    public class Common
    {

        /// <summary>
        /// Reads four bytes from value at startIndex as a single-precision float; value must hold
        /// at least startIndex + 4 bytes or an exception is thrown.
        /// </summary>
        public static float GetFloat(byte[] value, int startIndex, bool dataSwap)
        {
            // With dataSwap the four bytes are reversed before conversion, because BitConverter
            // reads in the machine's own byte order. On a little-endian machine, input bytes 3F 80
            // 00 00 become 00 00 80 3F and give 1.0f; without the swap the same bytes would be
            // read as a tiny denormal value.
            if (dataSwap)
            {
                byte[] data = new byte[4];
                data[3] = value[startIndex];
                data[2] = value[startIndex + 1];
                data[1] = value[startIndex + 2];
                data[0] = value[startIndex + 3];
                return BitConverter.ToSingle(data, 0);
            }
            else
            {
                // Uses the bytes in place, in machine byte order.
                return BitConverter.ToSingle(value, startIndex);
            }
        }

        /// <summary>
        /// Returns the PortName values of USB device instances whose registry key name starts with
        /// the given VID and PID; the result may be empty but is never null.
        /// </summary>
        public static List<string> ComPortNames(String VID, String PID)
        {
            List<string> comports = new List<string>();
            try
            {
                // VID and PID go into the pattern unchanged, and the dot matches any one
                // character. With VID 1234 and PID ABCD, a key named VID_1234&PID_ABCD matches,
                // and so does one with more text after it, since only the start is anchored;
                // letter case is ignored.
                String pattern = String.Format("^VID_{0}.PID_{1}", VID, PID);

                Regex regex = new Regex(pattern, RegexOptions.IgnoreCase);

                RegistryKey localMachine = Registry.LocalMachine;

                // Device enumeration lives under HKLM\SYSTEM\CurrentControlSet\Enum, with one
                // subkey per bus enumerator.
                RegistryKey enumKey = localMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Enum");

                foreach (string enumeratorName in enumKey.GetSubKeyNames())
                {
                    RegistryKey enumeratorKey = enumKey.OpenSubKey(enumeratorName);
                    // Only the USB enumerator is searched, so devices under any other enumerator
                    // are never returned.
                    if (enumeratorName == "USB")
                    {
                        foreach (string deviceName in enumeratorKey.GetSubKeyNames())
                        {
                            if (regex.Match(deviceName).Success)
                            {
                                RegistryKey deviceKey = enumeratorKey.OpenSubKey(deviceName);
                                foreach (string instanceName in deviceKey.GetSubKeyNames())
                                {
                                    RegistryKey instanceKey = deviceKey.OpenSubKey(instanceName);
                                    RegistryKey parametersKey = instanceKey.OpenSubKey("Device Parameters");
                                    // Each instance key under a matching device adds one name, so
                                    // several recorded instances give several entries. An instance
                                    // without Device Parameters is passed over.
                                    if (parametersKey != null)
                                        comports.Add((string)parametersKey.GetValue("PortName"));
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                // Any failure, such as a missing or unreadable key, ends the search and returns
                // the names gathered so far, so a partial list is possible.
                return comports;
            }
            return comports;
        }

        public static String Chr(int asciiCode)
        {
            // Codes outside 0 to 255 throw. Codes 128 to 255 pass this check, but ASCIIEncoding
            // decodes bytes above 127 to '?', so only 0 to 127 give their own character; for
            // example, 65 gives "A".
            if (asciiCode >= 0 && asciiCode <= 255)
            {
                ASCIIEncoding asciiEncoding = new ASCIIEncoding();
                byte[] byteArray = new byte[] { (byte)asciiCode };
                return asciiEncoding.GetString(byteArray);
            }
            else
            {
                throw new Exception("ASCII Code is not valid.");
            }
        }

        /// <summary>
        /// Resets the control's pane and sets up an empty chart with a date X axis and three line
        /// curves, each on its own Y axis, then recomputes the scales and redraws. The curves start
        /// with no points.
        /// </summary>
        public static void InitZedGraph(ZedGraphControl control)
        {
            Color titleColor = Color.FromArgb(48, 91, 127);
            Color bgColor = Color.FromArgb(248, 249, 251);
            Color gridColor = Color.FromArgb(119, 144, 226);
            int penWidth = 2;

            // Removes earlier curves and graph objects so that the three curves added below are
            // the only ones.
            control.GraphPane.CurveList.Clear();
            control.GraphPane.GraphObjList.Clear();

            GraphPane cgp = control.GraphPane;
            // Adds a second left-side Y axis at YAxisList index 1 for the H2Oppm curve. It stays
            // hidden, and the settings below that use index 1 style this axis.
            cgp.YAxisList.Add(new YAxis("H2Oppm"));
            cgp.YAxisList[1].IsVisible = false;
            cgp.Chart.Fill.IsVisible = false;
            cgp.Chart.Border.IsVisible = false;
            cgp.Legend.IsVisible = false;
            cgp.X2Axis.IsVisible = true;
            cgp.Y2Axis.IsVisible = true;

            cgp.XAxis.Color = titleColor;
            cgp.XAxis.Title.FontSpec.IsAntiAlias = true;
            cgp.XAxis.Title.FontSpec.IsBold = false;
            cgp.XAxis.Title.FontSpec.FontColor = titleColor;
            cgp.XAxis.Scale.FontSpec.FontColor = titleColor;
            cgp.XAxis.MajorTic.Color = titleColor;
            // With inside, outside and opposite all false, no tick marks are drawn on this axis;
            // only its grid lines, labels and axis line show.
            cgp.XAxis.MajorTic.IsInside = false;
            cgp.XAxis.MajorTic.IsOutside = false;
            cgp.XAxis.MajorTic.IsOpposite = false;
            cgp.XAxis.MinorTic.IsInside = false;
            cgp.XAxis.MinorTic.IsOutside = false;
            cgp.XAxis.MinorTic.IsOpposite = false;
            cgp.XAxis.MajorGrid.IsVisible = true;
            cgp.XAxis.MajorGrid.Color = gridColor;
            cgp.XAxis.IsAxisSegmentVisible = true;
            cgp.XAxis.MajorTic.PenWidth = penWidth;

            cgp.X2Axis.Color = titleColor;
            cgp.X2Axis.Title.FontSpec.IsAntiAlias = true;
            cgp.X2Axis.Title.FontSpec.IsBold = false;
            cgp.X2Axis.Title.FontSpec.FontColor = titleColor;
            cgp.X2Axis.Scale.FontSpec.FontColor = titleColor;
            cgp.X2Axis.MajorTic.Color = titleColor;
            cgp.X2Axis.MajorTic.IsInside = false;
            cgp.X2Axis.MajorTic.IsOutside = false;
            cgp.X2Axis.MajorTic.IsOpposite = false;
            cgp.X2Axis.MinorTic.IsInside = false;
            cgp.X2Axis.MinorTic.IsOutside = false;
            cgp.X2Axis.MinorTic.IsOpposite = false;
            // The top axis shows its line but no scale labels.
            cgp.X2Axis.Scale.IsVisible = false;
            cgp.X2Axis.IsAxisSegmentVisible = true;
            cgp.X2Axis.MajorTic.PenWidth = penWidth;

            cgp.YAxis.Color = titleColor;
            cgp.YAxis.MajorTic.IsInside = false;
            cgp.YAxis.MajorTic.IsOpposite = false;
            cgp.YAxis.MinorTic.IsInside = false;
            cgp.YAxis.MinorTic.IsOutside = false;
            cgp.YAxis.MinorTic.IsOpposite = false;
            cgp.YAxis.Title.FontSpec.FontColor = titleColor;
            cgp.YAxis.MajorGrid.IsVisible = true;
            cgp.YAxis.MajorGrid.Color = gridColor;
            cgp.YAxis.MajorTic.Color = titleColor;
            cgp.YAxis.Title.FontSpec.IsAntiAlias = true;
            cgp.YAxis.Scale.FontSpec.FontColor = titleColor;
            cgp.YAxis.Type = AxisType.Linear;
            cgp.YAxis.IsAxisSegmentVisible = true;
            cgp.YAxis.MajorTic.PenWidth = penWidth;
            // MagAuto false stops ZedGraph from scaling labels by a power of ten, so the labels
            // show the data values directly.
            cgp.YAxis.Scale.MagAuto = false;

            cgp.YAxisList[1].Color = titleColor;
            cgp.YAxisList[1].MajorTic.IsInside = false;
            cgp.YAxisList[1].MajorTic.IsOpposite = false;
            cgp.YAxisList[1].MinorTic.IsInside = false;
            cgp.YAxisList[1].MinorTic.IsOutside = false;
            cgp.YAxisList[1].MinorTic.IsOpposite = false;
            cgp.YAxisList[1].Title.FontSpec.FontColor = titleColor;
            cgp.YAxisList[1].MajorGrid.IsVisible = true;
            cgp.YAxisList[1].MajorGrid.Color = gridColor;
            cgp.YAxisList[1].MajorTic.Color = titleColor;
            cgp.YAxisList[1].Title.FontSpec.IsAntiAlias = true;
            cgp.YAxisList[1].Scale.FontSpec.FontColor = titleColor;
            cgp.YAxisList[1].Type = AxisType.Linear;
            cgp.YAxisList[1].IsAxisSegmentVisible = true;
            cgp.YAxisList[1].MajorTic.PenWidth = penWidth;
            cgp.YAxisList[1].Scale.MagAuto = false;

            cgp.Y2Axis.Color = titleColor;
            cgp.Y2Axis.MajorTic.IsInside = false;
            cgp.Y2Axis.MajorTic.IsOutside = false;
            cgp.Y2Axis.MajorTic.IsOpposite = false;
            cgp.Y2Axis.MinorTic.IsInside = false;
            cgp.Y2Axis.MinorTic.IsOutside = false;
            cgp.Y2Axis.MinorTic.IsOpposite = false;
            cgp.Y2Axis.Title.FontSpec.FontColor = titleColor;
            // The right axis draws no grid of its own; its scale labels are hidden further down.
            cgp.Y2Axis.MajorGrid.IsVisible = false;
            cgp.Y2Axis.MajorGrid.Color = gridColor;
            cgp.Y2Axis.MajorTic.Color = titleColor;
            cgp.Y2Axis.Title.FontSpec.IsAntiAlias = true;
            cgp.Y2Axis.Scale.FontSpec.FontColor = titleColor;
            cgp.Y2Axis.Type = AxisType.Linear;
            cgp.Y2Axis.IsAxisSegmentVisible = true;
            cgp.Y2Axis.MajorTic.PenWidth = penWidth;
            cgp.Y2Axis.Scale.MagAuto = false;

            cgp.YAxis.MajorGrid.IsZeroLine = false;
            cgp.YAxisList[1].MajorGrid.IsZeroLine = false;
            cgp.Y2Axis.MajorGrid.IsZeroLine = false;

            cgp.Title.Text = "";
            cgp.Fill = new Fill(bgColor);
            cgp.Border.IsVisible = false;
            cgp.Border.Color = titleColor;
            // The border is hidden, so its color and width have no visible effect unless IsVisible
            // is later set to true.
            cgp.Border.Width = 10.0F;

            cgp.XAxis.Title.IsVisible = false;
            cgp.YAxis.Title.IsVisible = false;
            cgp.YAxisList[0].Title.IsVisible = false;
            cgp.YAxisList[1].Title.IsVisible = false;
            cgp.Y2AxisList[0].Title.IsVisible = false;
            control.GraphPane.Title.Text = " ";
            control.GraphPane.Title.IsVisible = true;
            control.GraphPane.YAxis.Title.Text = "T";
            control.GraphPane.YAxis.Title.FontSpec.Angle = 90.0f;
            control.GraphPane.YAxis.Title.IsOmitMag = true;
            control.GraphPane.Y2Axis.Title.IsOmitMag = true;
            control.GraphPane.Y2Axis.Scale.IsVisible = false;

            control.IsShowContextMenu = false;
            // Curve X values are read as ZedGraph XDate numbers, and the format puts the time
            // above the date on two label lines.
            control.GraphPane.XAxis.Type = AxisType.Date;
            control.GraphPane.XAxis.Scale.Format = "HH:mm:ss\r\nyy/MM/dd";

            // Curves are added in this order, so CurveList positions 0, 1 and 2 hold T, Td/f and
            // H2Oppm. SymbolType.None draws lines without point markers, so the symbol colors do
            // not show.
            LineItem myCurve1 = control.GraphPane.AddCurve("T", new PointPairList(), Color.FromArgb(196, 39, 39));
            myCurve1.Symbol = new Symbol(SymbolType.None, Color.Red);
            myCurve1.Tag = "";

            LineItem myCurve2 = control.GraphPane.AddCurve("Td/f", new PointPairList(), Color.FromArgb(74, 74, 177));
            myCurve2.Symbol = new Symbol(SymbolType.None, Color.Green);
            // Td/f is plotted against the right axis, whose scale labels are hidden.
            myCurve2.IsY2Axis = true;
            myCurve2.Tag = "";

            LineItem myCurve3 = control.GraphPane.AddCurve("H2Oppm", new PointPairList(), Color.FromArgb(143, 196, 50));
            myCurve3.Symbol = new Symbol(SymbolType.None, Color.Blue);
            // H2Oppm is bound to the hidden axis added at index 1, so it scales independently of
            // T.
            myCurve3.YAxisIndex = 1;
            myCurve3.Tag = "";

            myCurve1.Line.Width = 2.0F;
            myCurve2.Line.Width = 2.0F;
            myCurve3.Line.Width = 2.0F;

            // AxisChange recomputes the axis ranges for the current data before Refresh repaints
            // the control.
            control.AxisChange();
            control.Refresh();
        }

        /// <summary>
        /// Static, so one instance of each collection is shared across the whole process.
        /// </summary>
        public static ObservableCollection<ListData> ObsCollect = new ObservableCollection<ListData>();
        public static ObservableCollection<ListData> ObsCurveColect = new ObservableCollection<ListData>();

        /// <summary>
        /// A process-wide value starting at 0; nothing in this class reads it.
        /// </summary>
        public static int Mode = 0;

        /// <summary>
        /// The same color as the T curve line in InitZedGraph; fontBlue and fontGreen likewise
        /// match the Td/f and H2Oppm lines.
        /// </summary>
        public static Color fontRed = Color.FromArgb(196, 39, 39);

        public static Color fontBlue = Color.FromArgb(74, 74, 177);

        public static Color fontGreen = Color.FromArgb(143, 196, 50);
    }
}
