/*
 * ListData holds one measurement record: a number, the value text, its unit, the raw float
 * reading, a flag, a numeric timestamp and the time text. The explicit cast to Cut_ListData keeps
 * only the five string display fields.
 */
using System;

namespace Multimeter
{
    public class ListData
    {
        public string No { get; set; }
        public string Value { get; set; }
        public string Unit { get; set; }
        public float OriginValue { get; set; }
        public string Flag { get; set; }
        public Int64 Timestamp { get; set; }
        public string Time { get; set; }

        /// <summary>
        /// OriginValue and Timestamp have no counterpart in Cut_ListData, so they are dropped by
        /// this cast.
        /// </summary>
        public static explicit operator Cut_ListData(ListData v) {
            Cut_ListData cut = new Cut_ListData();
            cut.No = v.No;
            cut.Value = v.Value;
            cut.Unit = v.Unit;
            cut.Flag = v.Flag;
            cut.Time = v.Time;
            return cut;
        }

    }

    public class Cut_ListData
    {
        public string No { get; set; }
        public string Flag { get; set; }
        public string Value { get; set; }
        public string Unit { get; set; }
        public string Time { get; set; }
    }
}
