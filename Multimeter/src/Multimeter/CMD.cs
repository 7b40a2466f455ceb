/*
 * Builds request data for the meter. GetMeterCMD returns a frame as space-separated hex text,
 * while the other methods return raw four-byte headers or markers with an index embedded. No state
 * is kept, and each call builds a new value.
 */
using System;
using System.Text;

namespace Multimeter
{
    public static class CMD
    {
        /// <summary>
        /// For example, CMDType 0x15 with IsLong false gives "D5 03 00 00 00 03 15 00 00 0D". The
        /// type byte is written as two uppercase hex digits.
        /// </summary>
        public static string GetMeterCMD(byte CMDType, bool IsLong = false)
        {
            string cmd = "D5 03 00 00 00 03 ";
            cmd += CMDType.ToString("X2") + " ";
            if (!IsLong)
            {
                cmd += "00 00 0D";
            }
            else
            {
                cmd += "FF FF 0D";
            }
            return cmd;
        }

        public static byte[] GetDataHead()
        {
            byte[] dataHead = new byte[] { 0xB0, 0x95, 0x00, 0xB1 };
            return dataHead;
        }

        public static byte[] GetDataLogerHead(int index)
        {
            // The (byte) cast keeps only the low 8 bits, so index 256 becomes 0x00 and 257 becomes
            // 0x01.
            byte[] head = new byte[] { 0xB0, 0x96, (byte)index, 0xB1 };
            return head;
        }

        public static byte[] GetDataPacket(int index)
        {
            // Only the low 16 bits are kept, high byte first. For example, 300 (0x012C) gives F3
            // 01 2C F4; on a little-endian machine DataPacket[1] is the high byte of those 16
            // bits.
            byte[] DataPacket = BitConverter.GetBytes(index);
            DataPacket = new byte[] { 0xF3, DataPacket[1], DataPacket[0], 0xF4 };
            return DataPacket;
        }
    }
}
