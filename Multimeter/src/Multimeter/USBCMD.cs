/*
 * Builds the raw byte frames for reading the data log and for reading or writing meter settings.
 * Each method returns a new array that starts with 0xD5 and ends with 0x0D, with a selector byte
 * at index 6 and any argument bytes after it. In the frames whose second byte is 0x06, the byte at
 * index 2 equals the count of bytes from index 6 up to the final 0x0D. Values are written by fixed
 * index, so lengths and positions must stay in step.
 */
using System;
using System.Text;

namespace Multimeter
{
    public static class USBCMD
    {
        /// <summary>
        /// 获取数据记录的基本信息
        /// </summary>
        /// <returns></returns>
        public static byte[] GetDataLogInfo()
        {
            byte[] data = new byte[] { 0xD5, 0x03, 0x00, 0x00, 0x00, 0x03, 0x15, 0x00, 0x00, 0x0D};
            return data;
        }
        /// <summary>
        /// 获取数据记录的组信息
        /// </summary>
        /// <param name="group"></param>
        /// <returns></returns>
        public static byte[] GetDataLogGroupInfo(byte group)
        {
            // The group number is placed at index 8; GetDataLogGroupData uses the same layout with
            // a different selector.
            byte[] data = new byte[] { 0xD5, 0x03, 0x00, 0x00, 0x00, 0x03, 0x16, 0x00, group, 0x0D };
            return data;
        }
        /// <summary>
        /// 获取数据记录的数据
        /// </summary>
        /// <param name="group"></param>
        /// <returns></returns>
        public static byte[] GetDataLogGroupData(byte group)
        {
            byte[] data = new byte[] { 0xD5, 0x03, 0x00, 0x00, 0x00, 0x03, 0x17, 0x00, group, 0x0D };
            return data;
        }
        /// <summary>
        /// 设置万用表时间
        /// </summary>
        /// <returns></returns>
        public static byte[] SetDateTime(DateTime time)
        {
            // The year is reduced to its last two digits, so 2024 gives 24. The % 1000 step does
            // not change the result of % 100.
            byte year = (byte)(time.Year % 1000 % 100);
            byte month = (byte)time.Month;
            byte day = (byte)time.Day;
            byte hour = (byte)time.Hour;
            byte minute = (byte)time.Minute;
            byte second = (byte)time.Second;
            // Index 2 is 7: the selector plus six date and time bytes.
            byte[] data = new byte[] { 0xD5, 0x06, 0x07, 0x00, 0x00, 0x00, 0x3D, year, month, day, hour, minute, second, 0x0D };
            return data;
        }
        /// <summary>
        /// 设置循环记录的状态
        /// </summary>
        /// <returns></returns>
        public static byte[] SetCirculateLog(bool on)
        {
            // Index 8 is 0x01 for on and is changed to 0x02 for off.
            byte[] data = new byte[] { 0xD5, 0x06, 0x03, 0x00, 0x00, 0x00, 0x3C, 0x00, 0x01, 0x0D };
            if (!on)
                data[8] = 0x02;
            return data;
        }
        /// <summary>
        /// 获取循环记录的状态
        /// </summary>
        /// <returns></returns>
        public static byte[] GetCirculateLog()
        {
            byte[] data = new byte[] { 0xD5, 0x06, 0x01, 0x00, 0x00, 0x00, 0x3C, 0x0D };
            return data;
        }
        /// <summary>
        /// 设置自动关机的状态
        /// </summary>
        /// <param name="on">如果为false,则time无效</param>
        /// <param name="time">code</param>
        /// <returns></returns>
        public static byte[] SetAutoPowerOff(bool on, short time = 600)
        {
            // When off, the 0xFF 0xFF placeholder at indexes 7–8 is kept and time is ignored.
            byte[] data = new byte[] { 0xD5, 0x06, 0x03, 0x00, 0x00, 0x00, 0x0F, 0xFF, 0xFF, 0x0D };
            if (on)
            {
                // The value is stored high byte first on a little-endian machine. For example, the
                // default 600 (0x0258) gives 0x02 at index 7 and 0x58 at index 8.
                byte[] times = BitConverter.GetBytes(time);
                data[7] = times[1];
                data[8] = times[0];
            }
            return data;
        }
        /// <summary>
        /// 获取自动关机的状态
        /// </summary>
        /// <returns></returns>
        public static byte[] GetAutoPowerOff()
        {
            byte[] data = new byte[] { 0xD5, 0x06, 0x01, 0x00, 0x00, 0x00, 0x0F, 0x0D };
            return data;
        }
        /// <summary>
        /// 设置数据记录采样间隔
        /// </summary>
        /// <param name="time"></param>
        /// <returns></returns>
        public static byte[] SetSampleTime(float time)
        {
            // The four bytes at indexes 7–10 are always overwritten below.
            byte[] data = new byte[] { 0xD5, 0x06, 0x05, 0x00, 0x00, 0x00, 0x3E, 0x00, 0x00, 0x20, 0x41, 0x0D };
            // The float is copied in BitConverter order, which is low byte first on a
            // little-endian machine. For example, 1.0f (0x3F800000) gives 00 00 80 3F.
            byte[] times = BitConverter.GetBytes(time);
            data[7] = times[0];
            data[8] = times[1];
            data[9] = times[2];
            data[10] = times[3];
            return data;
        }
        /// <summary>
        /// 获取数据记录采样间隔
        /// </summary>
        /// <returns></returns>
        public static byte[] GetSampleTime()
        {
            byte[] data = new byte[] { 0xD5, 0x06, 0x01, 0x00, 0x00, 0x00, 0x3E, 0x0D };
            return data;
        }
    }
}
