/*
 * Converts between DateTime values and millisecond counts from 1 January 1970.
 * ConvertDateTimeToInt and GetDateTimeFrom1970Ticks measure from that epoch after the current time
 * zone's ToLocalTime has converted it, while ConvertStringToDateTime adds the milliseconds to the
 * UTC epoch and then converts the result to local time.
 */
using System;

namespace Multimeter
{
    public class TimeHelp
    {
        public static string GetTimeStamp(DateTime time)
        {
            return ConvertDateTimeToInt(time).ToString();
        }
        
        /// <summary>
        /// 转换为linux时间戳 精确到毫秒
        /// </summary>
        /// <param name="time"></param>
        /// <returns></returns>
        public static long ConvertDateTimeToInt(System.DateTime time)
        {

            DateTime start = TimeZone.CurrentTimeZone.ToLocalTime(new System.DateTime(1970, 1, 1, 0, 0, 0, 0));
            // A tick is 100 ns, so 10,000 ticks make one millisecond: a time 1.5 s after start is
            // 15,000,000 ticks and returns 1500.
            var t = (time.Ticks - start.Ticks) / 10000; //除10000调整为13位
            return t;
        }
        /// <summary>
        /// 时间戳转换为时间
        /// </summary>
        /// <param name="timeStamp"></param>
        /// <returns></returns>
        public static DateTime ConvertStringToDateTime(string timeStamp)
        {
            // long.Parse throws on text that is not a whole number, so a malformed timestamp is
            // not turned into a default date.
            return new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMilliseconds(long.Parse(timeStamp)).ToLocalTime();
        }

        /// <summary>
        /// 时间戳转换为时间
        /// </summary>
        /// <param name="milliseconds"></param>
        /// <returns></returns>
        public static DateTime GetDateTimeFrom1970Ticks(long milliseconds)
        {
            return TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1)).AddMilliseconds(milliseconds);
        }
    }
}
