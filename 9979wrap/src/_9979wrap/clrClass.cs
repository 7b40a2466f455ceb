/*
 * Decodes one real-time frame into a compact JSON object. Parse checks the checksum and the type
 * byte first, then picks a fixed byte layout for that type. The helpers read floats and integers
 * in machine byte order, units as ASCII, and times as BCD. Reading writes a value, its display
 * string and an overload flag, the flag taken from one bit of a per-frame overload byte.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Globalization;
using System.Text;

namespace _9979wrap
{
    /// <summary>
    /// 实时数据包解码：把 0x80–0x86 帧转成 DataPrase 读取的 JSON。
    /// A bad checksum or an unknown type gives {"Type":-1}.
    /// </summary>
    public class clrClass
    {
        /// <summary>
        /// 解析一帧
        /// </summary>
        /// <param name="buff">整帧，0xA0 开头 0xA1 结尾</param>
        /// <param name="json">输出的 JSON</param>
        public void Parse(byte[] buff, ref string json)
        {
            JObject o = new JObject();
            int len = buff.Length;
            int sum = 0;
            // Sums every byte after the start byte up to the one before the two checksum bytes at
            // len-3 and len-2; the last byte is the end byte. For a 10-byte frame it sums bytes 1
            // to 6.
            for (int i = 1; i <= len - 4; i++)
            {
                sum += buff[i];
            }
            // The ushort cast keeps the low 16 bits of the running sum, so the sum wraps before
            // the compare.
            if ((ushort)sum != BitConverter.ToUInt16(buff, len - 3) || buff[1] < 0x80 || buff[1] > 0x86)
            {
                json = "{\"Type\":-1}";
                return;
            }

            o["Type"] = buff[1] - 0x80;
            o["MeasType"] = buff[2];
            o["Flag"] = buff[3];
            switch (buff[1])
            {
                case 0x80:
                    // The byte at 23 holds the overload bits for this layout, and bit 0 is the
                    // main reading.
                    Reading(o, "", buff, 4, buff[23], 0);
                    o["Range"] = F32(buff, 8);
                    o["Unit"] = Text(buff, 12, 4);
                    Time(o, buff, 16);
                    break;

                case 0x81:
                    Reading(o, "", buff, 4, buff[55], 0);
                    o["Range"] = F32(buff, 8);
                    // Bits 1, 2 and 3 of the overload byte belong to Max, Min and Avg.
                    Reading(o, "Max", buff, 12, buff[55], 1);
                    Reading(o, "Min", buff, 16, buff[55], 2);
                    Reading(o, "Avg", buff, 20, buff[55], 3);
                    o["Unit"] = Text(buff, 24, 4);
                    o["MaxUnit"] = Text(buff, 28, 4);
                    o["MinUnit"] = Text(buff, 32, 4);
                    o["AvgUnit"] = Text(buff, 36, 4);
                    o["MaxTime"] = Bcd3(buff, 40);
                    o["MinTime"] = Bcd3(buff, 43);
                    o["AvgTime"] = Bcd3(buff, 46);
                    o["StartTime"] = StartTime(buff, 49);
                    break;

                case 0x82:
                    Reading(o, "", buff, 4, buff[31], 0);
                    o["Range"] = F32(buff, 8);
                    Reading(o, "Ref", buff, 12, buff[31], 1);
                    Reading(o, "Rel", buff, 16, buff[31], 2);
                    o["Unit"] = Text(buff, 20, 4);
                    Time(o, buff, 24);
                    break;

                case 0x83:
                    Reading(o, "", buff, 4, buff[43], 0);
                    o["Range"] = F32(buff, 8);
                    Reading(o, "Max", buff, 12, buff[43], 1);
                    Reading(o, "Min", buff, 16, buff[43], 2);
                    Reading(o, "Avg", buff, 20, buff[43], 3);
                    o["Unit"] = Text(buff, 24, 4);
                    o["MaxTime"] = Bcd3(buff, 28);
                    o["MinTime"] = Bcd3(buff, 31);
                    o["AvgTime"] = Bcd3(buff, 34);
                    o["StartTime"] = StartTime(buff, 37);
                    break;

                case 0x84:
                    Reading(o, "DC", buff, 4, buff[32], 0);
                    o["Range"] = F32(buff, 8);
                    Reading(o, "AC", buff, 12, buff[32], 1);
                    Reading(o, "SUM", buff, 16, buff[32], 2);
                    o["Unit"] = Text(buff, 20, 4);
                    o["ShowType"] = buff[24];
                    Time(o, buff, 25);
                    break;

                case 0x85:
                    Reading(o, "AC", buff, 4, buff[16], 0);
                    o["DBValue"] = F32(buff, 8);
                    o["Unit"] = Text(buff, 12, 2);
                    o["DBUnit"] = Text(buff, 14, 2);
                    break;

                case 0x86:
                    o["Freq"] = F32(buff, 4);
                    // Frequency has no overload bit, so its string never reads OL.
                    o["StrFreq"] = Str(F32(buff, 4), false);
                    o["Value"] = F32(buff, 8);
                    // The 16-bit count is divided by 10000, so 5000 gives 0.5.
                    o["DutyCycle"] = BitConverter.ToUInt16(buff, 12) / 10000.0;
                    o["FreqUnit"] = Text(buff, 14, 4);
                    o["Unit"] = Text(buff, 18, 2);
                    Time(o, buff, 20);
                    break;
            }
            // Formatting.None gives the JSON on one line with no indentation.
            json = o.ToString(Newtonsoft.Json.Formatting.None);
        }

        /// <summary>
        /// 写入 {name}Value、Str{name}Value、Is{name}OL（主读数为 Value、StrValue、IsOL）
        /// </summary>
        private static void Reading(JObject o, string name, byte[] buff, int offset, byte ol, int bit)
        {
            float value = F32(buff, offset);
            // With ol = 0x05 and bit 2, the result is (0x05 >> 2) & 1 = 1, so the reading is
            // overloaded.
            bool isOL = ((ol >> bit) & 0x01) != 0;
            o[name + "Value"] = value;
            o["Str" + name + "Value"] = Str(value, isOL);
            o["Is" + name + "OL"] = isOL;
        }

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234，过载为 OL
        /// </summary>
        private static string Str(float value, bool isOL)
        {
            // The format pads to three integer digits and rounds to four decimals. A value of
            // 1234.5 still shows every digit, as "1234.5000".
            return isOL ? "OL" : value.ToString("000.0000", CultureInfo.InvariantCulture);
        }

        private static float F32(byte[] buff, int offset)
        {
            return BitConverter.ToSingle(buff, offset);
        }

        private static string Text(byte[] buff, int offset, int count)
        {
            // Bytes above 0x7F decode as '?'.
            return Encoding.ASCII.GetString(buff, offset, count);
        }

        /// <summary>
        /// TimeFormat 字节和其后的 6 字节 BCD 时间（yyMMddHHmmss）
        /// </summary>
        private static void Time(JObject o, byte[] buff, int offset)
        {
            o["TimeFormat"] = buff[offset];
            // An empty separator joins the six bytes into twelve digits.
            o["Time"] = Bcd(buff, offset + 1, 6, "");
        }

        private static string Bcd3(byte[] buff, int offset)
        {
            return Bcd(buff, offset, 3, ":");
        }

        private static string StartTime(byte[] buff, int offset)
        {
            // The first three bytes form a date joined with "-" and the next three a time joined
            // with ":", so 01 02 03 04 05 06 gives "01-02-03 04:05:06".
            return Bcd(buff, offset, 3, "-") + " " + Bcd(buff, offset + 3, 3, ":");
        }

        private static string Bcd(byte[] buff, int offset, int count, string separator)
        {
            string[] parts = new string[count];
            for (int i = 0; i < count; i++)
            {
                // Hex formatting prints a BCD byte's two digits as they stand: 0x45 gives "45". A
                // nibble above 9 shows as a letter from a to f.
                parts[i] = buff[offset + i].ToString("x2");
            }
            return string.Join(separator, parts);
        }
    }
}
