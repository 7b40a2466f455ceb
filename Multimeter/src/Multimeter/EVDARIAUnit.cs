/*
 * Turns the numeric unit and symbol codes reported by the meter into display text. GetUnit and
 * GetSymbol look codes up in two static tables filled by InitEVDARIAUnit. GetDCAC classifies a
 * unit code as DC, AC or AC+DC, and GetLegendUnit collapses runs of codes onto one shared code. A
 * lookup that misses returns an empty string rather than throwing, so callers cannot tell a
 * missing code from one mapped to an empty label.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace Multimeter
{
    /// <summary>
    /// Maps meter unit and symbol codes to display labels. InitEVDARIAUnit must run once before
    /// any lookup. A second call throws, because Dictionary.Add rejects duplicate keys.
    /// </summary>
    public static class EVDARIAUnit
    {
        /// <summary>
        /// Process-wide tables filled by InitUnit and InitSybol; they stay empty until
        /// InitEVDARIAUnit runs.
        /// </summary>
        private static Dictionary<byte, string> Unit = new Dictionary<byte, string>();
        private static Dictionary<byte, string> Symbol = new Dictionary<byte, string>();

        public static void InitEVDARIAUnit()
        {
            InitUnit();
            InitSybol();

        }

        /// <summary>
        /// A missing key raises KeyNotFoundException, which is caught and written to the debug
        /// output, and the method returns "". Before initialization every lookup returns "".
        /// </summary>
        public static string GetUnit(byte unit)
        {
            string str = "";
            try
            {
                str = Unit[unit];
            }
            catch (Exception ex)
            {

                Debug.WriteLine("Error:GetUnit:" + ex.Message);
            }
            return str;
        }

        /// <summary>
        /// Each run of codes from 1 to 29 maps to one fixed code; for example, 5 gives 0x06 and 27
        /// gives 0x1C. Any other value, including 0 and 30, is returned unchanged.
        /// </summary>
        public static byte GetLegendUnit(byte newUnit)
        {
            byte value = 0xFF;
            switch (newUnit)
            {
                case 1:
                case 2:
                case 3:
                    value = 0x02;
                    break;
                case 4:
                case 5:
                case 6:
                    value = 0x06;
                    break;
                case 7:
                case 8:
                case 9:
                    value = 0x08;
                    break;
                case 10:
                case 11:
                case 12:
                    value = 0x0C;
                    break;
                case 13:
                case 14:
                case 15:
                    value = 0x0E;
                    break;
                case 16:
                case 17:
                case 18:
                    value = 0x12;
                    break;
                case 19:
                case 20:
                case 21:
                    value = 0x15;
                    break;
                case 22:
                case 23:
                case 24:
                    value = 0x18;
                    break;
                case 25:
                case 26:
                case 27:
                case 28:
                case 29:
                    value = 0x1C;
                    break;
                default:
                    value = newUnit;
                    break;
            }
            return value;
        }

        /// <summary>
        /// Codes that are not listed, such as 0x18, yield an empty string. For example, 0x0E gives
        /// "AC+DC" and 0x14 gives "AC".
        /// </summary>
        public static string GetDCAC(byte unit)
        {
            string str = "";
            switch (unit)
            {
                case 0x01:
                case 0x02:
                case 0x03:
                case 0x04:
                case 0x05:
                case 0x06:
                    str = "DC";
                    break;
                case 0x07:
                case 0x08:
                case 0x09:
                case 0x0A:
                case 0x0B:
                case 0x0C:
                case 0x13:
                case 0x14:
                case 0x15:
                case 0x39:
                case 0x3A:
                    str = "AC";
                    break;
                case 0x0D:
                case 0x0E:
                case 0x0F:
                case 0x10:
                case 0x11:
                case 0x12:
                    str = "AC+DC";
                    break;
                default:
                    break;
            }
            return str;
        }
        /// <summary>
        /// This works like GetUnit. Codes 0x00, 0x01, 0x0C, 0x0E, 0x24 and 0x26 are stored as empty
        /// labels, so an empty result does not mean the code was unknown.
        /// </summary>
        public static string GetSymbol(byte symbol)
        {
            string str = "";
            try
            {
                str = Symbol[symbol];

            }
            catch (Exception ex)
            {

                Debug.WriteLine("Error:GetSymbol" + ex.Message);
            }
            return str;
        }

        private static void InitUnit()
        {
            // Codes 0x01–0x06 and 0x0D–0x12 carry identical labels, and only GetDCAC tells them
            // apart (DC versus AC+DC). Codes 0x07–0x0C add a "~" suffix.
            Unit.Add(0x01, "KV");
            Unit.Add(0x02, "V");
            Unit.Add(0x03, "mV");
            Unit.Add(0x04, "A");
            Unit.Add(0x05, "mA");
            Unit.Add(0x06, "uA");
            Unit.Add(0x07, "KV~");
            Unit.Add(0x08, "V~");
            Unit.Add(0x09, "mV~");
            Unit.Add(0x0A, "A~");
            Unit.Add(0x0B, "mA~");
            Unit.Add(0x0C, "uA~");
            Unit.Add(0x0D, "KV");
            Unit.Add(0x0E, "V");
            Unit.Add(0x0F, "mV");
            Unit.Add(0x10, "A");
            Unit.Add(0x11, "mA");
            Unit.Add(0x12, "uA");
            Unit.Add(0x13, "MHz");
            Unit.Add(0x14, "KHz");
            Unit.Add(0x15, "Hz");
            Unit.Add(0x16, "MΩ");
            Unit.Add(0x17, "KΩ");
            Unit.Add(0x18, "Ω");
            Unit.Add(0x19, "F");
            Unit.Add(0x1A, "mF");
            Unit.Add(0x1B, "uF");
            Unit.Add(0x1C, "nF");
            Unit.Add(0x1D, "pF");
            Unit.Add(0x1E, "%");
            // Codes 0x1F and 0x25–0x36 have no entry, so GetUnit returns "" for them.
            Unit.Add(0x20, "Ω");
            Unit.Add(0x21, "V");
            Unit.Add(0x22, "°C");
            Unit.Add(0x23, "°F");
            Unit.Add(0x24, "K");
            Unit.Add(0x37, "KW/h");
            Unit.Add(0x38, "PF");
            Unit.Add(0x39, "THD");
            Unit.Add(0x3A, "||||");
            Unit.Add(0x3B, "KW");
            Unit.Add(0x3C, "kVA");

        }
        /// <summary>
        /// Keys 0x12–0x17 have no entry, so GetSymbol returns "" for them.
        /// </summary>
        private static void InitSybol()
        {
            Symbol.Add(0x00, "");
            Symbol.Add(0x01, "");
            Symbol.Add(0x02, "Rel");
            Symbol.Add(0x03, "Max");
            Symbol.Add(0x04, "Min");
            Symbol.Add(0x05, "Pmax");
            Symbol.Add(0x06, "Pmin");
            Symbol.Add(0x07, "G");
            Symbol.Add(0x08, "H");
            Symbol.Add(0x09, "I");
            Symbol.Add(0x0A, "J");
            Symbol.Add(0x0B, "K");
            Symbol.Add(0x0C, "");
            Symbol.Add(0x0D, "E");
            Symbol.Add(0x0E, "");
            Symbol.Add(0x0F, "Fast");
            Symbol.Add(0x10, "Slow");
            Symbol.Add(0x11, "Avg");
            Symbol.Add(0x18, "温度传感器");
            Symbol.Add(0x19, "温湿度传感器 温度");
            Symbol.Add(0x1A, "风速");
            Symbol.Add(0x1B, "光照");
            Symbol.Add(0x1C, "湿度");
            Symbol.Add(0x1D, "流量");
            Symbol.Add(0x1E, "面积");
            Symbol.Add(0x1F, "温度");
            Symbol.Add(0x20, "温度");
            Symbol.Add(0x21, "L");
            Symbol.Add(0x22, "A");
            Symbol.Add(0x23, "B");
            Symbol.Add(0x24, "");
            Symbol.Add(0x25, "INRUSH");
            Symbol.Add(0x26, "");
            Symbol.Add(0x27, "THD");
            Symbol.Add(0x28, "Nx");
            Symbol.Add(0x29, "||||");
        }
    }
}
