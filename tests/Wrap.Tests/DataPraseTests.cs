/*
 * Feeds frames built with the Frames helpers into DataPrase and checks what it yields.
 * LiveFrameTests maps each live type from 0x80 to 0x86 to its DataBase subclass and checks how
 * values, flags, units and times are decoded and formatted. Other live tests cover input split
 * over several Enqueue calls, stray leading bytes, and frames with a bad trailer or checksum.
 * LoggerTests walks through a data-logger download: the 0xAA group list, the 0xA8 head of a group
 * and the 0xA9 packets. It also checks the DataHeadFlag and ResponseEvent signals raised along the
 * way.
 */
using _9979wrap;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Xunit;
using static Wrap.Tests.Frames;

namespace Wrap.Tests
{
    public class LiveFrameTests
    {
        /// <summary>
        /// BCD bytes that the asserts read back as 2024-12-15 13:05:09.
        /// </summary>
        static readonly byte[] Time = Bcd(0x24, 0x12, 0x15, 0x13, 0x05, 0x09);

        /// <summary>
        /// A new parser per call, so no buffered bytes carry over between tests. The asserts run
        /// right after Enqueue, so praseEvent must fire before Enqueue returns.
        /// </summary>
        static List<DataBase> Feed(params byte[][] chunks)
        {
            DataPrase prase = new DataPrase();
            List<DataBase> records = new List<DataBase>();
            prase.praseEvent += records.Add;
            foreach (byte[] chunk in chunks) prase.Enqueue(chunk);
            return records;
        }

        /// <summary>
        /// Requires exactly one record and that it is of type T, then returns it cast.
        /// </summary>
        static T One<T>(byte[] frame) => Assert.IsType<T>(Assert.Single(Feed(frame)));

        [Fact]
        public void CannedTestFrameGivesDataCommon()
        {
            // Canned is a ready-made frame fed as one chunk. Its OL bit makes StrValue "OL"
            // whatever the float holds.
            DataCommon d = One<DataCommon>(Canned);
            Assert.Equal(18, d.MeasType);
            Assert.True(d.IsRANGE);
            Assert.False(d.IsHOLD);
            Assert.Equal("Ω@", d.Unit);
            Assert.True(d.IsOL);
            Assert.Equal("OL", d.StrValue);
            Assert.Equal(new DateTime(2024, 8, 22, 7, 53, 54), d.Time);
            Assert.True(d.Is24Hour);
            Assert.True(d.IsMDY);
        }

        [Fact]
        public void CommonFrameFormatsValueAndFlags()
        {
            // Flag byte 0x09 sets HOLD and LO. Time-format byte 1 means a 24-hour clock with MDY
            // off. The last byte 0 leaves the value not OL.
            DataCommon d = One<DataCommon>(Frame(0x80, (byte)1, (byte)0x09, -11.1234f, 60f, "V   ", (byte)1, Time, (byte)0));
            Assert.Equal(-11.1234f, d.Value);
            // Values are formatted as three integer digits and four decimals, with a leading minus
            // sign when negative: -11.1234f becomes "-011.1234".
            Assert.Equal("-011.1234", d.StrValue);
            Assert.True(d.IsHOLD && d.IsLO && !d.IsRANGE && !d.IsOL);
            Assert.Equal("V", d.Unit);
            Assert.Equal(new DateTime(2024, 12, 15, 13, 5, 9), d.Time);
            Assert.True(d.Is24Hour);
            Assert.False(d.IsMDY);
        }

        [Fact]
        public void MaxMinFrame()
        {
            // The last byte carries one OL bit per value; 0x04 marks only the minimum, so the
            // asserts expect "OL" there and digits for the others.
            DataMaxMin d = One<DataMaxMin>(Frame(0x81, (byte)2, (byte)0, 1.5f, 6f, 2.5f, 0.5f, 1.25f,
                "V   ", "Mo  ", "mV  ", "V   ", Bcd(0x12, 0x30, 0x05), Bcd(0x12, 0x31, 0x00), Bcd(0x12, 0x32, 0x59),
                Time, (byte)0x04));
            Assert.Equal("001.5000", d.StrValue);
            Assert.Equal(2.5f, d.MaxValue);
            Assert.Equal("MΩ", d.MaxUnit);
            Assert.Equal("12:30:05", d.MaxTime);
            Assert.True(d.IsMinOL);
            Assert.Equal("OL", d.StrMinValue);
            Assert.False(d.IsMaxOL || d.IsAvgOL || d.IsOL);
            Assert.Equal("mV", d.MinUnit);
            Assert.Equal("001.2500", d.StrAvgValue);
            Assert.Equal("12:32:59", d.AvgTime);
            // StartTime is the Time bytes as "yy-MM-dd HH:mm:ss".
            Assert.Equal("24-12-15 13:05:09", d.StartTime);
        }

        [Fact]
        public void RelFrame()
        {
            // Time-format byte 2 gives MDY without a 24-hour clock, the opposite of byte 1 above.
            // Flag 0x02 is RANGE, and OL byte 0x04 here marks the relative value.
            DataRel d = One<DataRel>(Frame(0x82, (byte)3, (byte)0x02, 5f, 6f, 2f, 3f, "A   ", (byte)2, Time, (byte)0x04));
            Assert.Equal(2f, d.RefValue);
            Assert.Equal("002.0000", d.StrRefValue);
            Assert.True(d.IsRelOL);
            Assert.Equal("OL", d.StrRelValue);
            Assert.Equal("A", d.Unit);
            Assert.True(d.IsMDY && !d.Is24Hour && d.IsRANGE);
        }

        [Fact]
        public void PeakFrame()
        {
            // In this frame OL byte 0x02 marks the maximum, which the asserts check through
            // IsMaxOL.
            DataPeak d = One<DataPeak>(Frame(0x83, (byte)4, (byte)0, 1f, 6f, 4f, -4f, 0f, "V   ",
                Bcd(0x01, 0x02, 0x03), Bcd(0x04, 0x05, 0x06), Bcd(0x07, 0x08, 0x09), Time, (byte)0x02));
            Assert.True(d.IsMaxOL);
            Assert.Equal("-004.0000", d.StrMinValue);
            Assert.Equal("04:05:06", d.MinTime);
            Assert.Equal("24-12-15 13:05:09", d.StartTime);
        }

        [Fact]
        public void DcAcFrameDerivesUnits()
        {
            // Byte 2 after the unit is ShowType, then come a time-format byte and the time. OL
            // byte 0x02 marks the AC value. One "V" unit yields "VDC", "VAC" and "V".
            DataDCAC d = One<DataDCAC>(Frame(0x84, (byte)5, (byte)0, 1f, 6f, 2f, 3f, "V   ", (byte)2, (byte)1, Time, (byte)0x02));
            Assert.Equal(1f, d.DCValue);
            Assert.True(d.IsACOL);
            Assert.Equal("OL", d.StrACValue);
            Assert.Equal("003.0000", d.StrSumValue);
            Assert.Equal(("VDC", "VAC", "V"), (d.DCUnit, d.ACUnit, d.SumUnit));
            Assert.Equal(2, d.ShowType);
        }

        [Fact]
        public void AcDbFrame()
        {
            // This type has no time fields; the two units are two characters each.
            DataACDB d = One<DataACDB>(Frame(0x85, (byte)6, (byte)0, 230f, 49.5f, "V ", "dB", (byte)0));
            Assert.Equal("230.0000", d.StrACValue);
            Assert.Equal(49.5f, d.DBValue);
            Assert.Equal(("V", "dB"), (d.ACUnit, d.DBUnit));
        }

        [Fact]
        public void FreqFrame()
        {
            // Flag 0x30 sets the Hz and ms bits. The UInt16 duty cycle is in units of 0.01 %, so
            // 2500 is read as 0.25.
            DataFreq d = One<DataFreq>(Frame(0x86, (byte)7, (byte)0x30, 50f, 1.5f, (ushort)2500, "Hz  ", "V ", (byte)1, Time));
            Assert.Equal("050.0000", d.StrFreq);
            Assert.Equal(0.25f, d.DutyCycle);
            Assert.Equal(("Hz", "V"), (d.FreqUnit, d.Unit));
            Assert.True(d.IsHZ && d.IsMS && !d.IsTRIGP);
        }

        [Fact]
        public void SplitFrameIsJoined()
        {
            DataPrase prase = new DataPrase();
            int count = 0;
            prase.praseEvent += d => count++;
            // The first ten bytes end mid-frame, so no record is raised until the rest arrives;
            // the parser keeps the partial frame between calls.
            prase.Enqueue(Canned.Take(10).ToArray());
            Assert.Equal(0, count);
            prase.Enqueue(Canned.Skip(10).ToArray());
            Assert.Equal(1, count);
        }

        [Fact]
        public void StrayBytesBeforeAFrameAreSkipped()
        {
            // A stray byte in the same chunk as the frame and stray bytes in a separate chunk
            // before it are both skipped.
            Assert.Single(Feed(new byte[] { 0x55 }.Concat(Canned).ToArray()));
            Assert.Single(Feed(new byte[] { 0x01, 0x02, 0x03 }, Canned));
        }

        [Fact]
        public void WrongTrailerOrChecksumRaisesNothing()
        {
            byte[] trailer = (byte[])Canned.Clone();
            // Byte 26 is the trailer and byte 24 a checksum byte of Canned; each change makes the
            // frame invalid on its own.
            trailer[26] = 0x00;
            byte[] checksum = (byte[])Canned.Clone();
            checksum[24]++;
            Assert.Empty(Feed(trailer));
            Assert.Empty(Feed(checksum));
            // The two bad frames must not swallow the good one behind them, so exactly one record
            // comes out.
            Assert.Single(Feed(checksum, trailer, Canned));
        }

        [Fact]
        public void UnitsAreCorrected()
        {
            foreach (var (raw, unit) in new[] { ("Mo  ", "MΩ"), ("s   ", "°C"), ("h   ", "°F"), ("kHz ", "kHz") })
            {
                // Padding is trimmed, and some raw unit codes are mapped to other symbols, such as
                // "s" to "°C"; "kHz" passes unchanged.
                Assert.Equal(unit, One<DataCommon>(Frame(0x80, (byte)1, (byte)0, 1f, 1f, raw, (byte)0, Time, (byte)0)).Unit);
            }
        }
    }

    public class LoggerTests
    {
        /// <summary>
        /// Builds a group entry with group number, groups remaining (2 - number), measurement type
        /// 1, start time, sample time 1, record time 60 and 3 points. The last BCD byte 0x1a is not
        /// a valid BCD digit pair.
        /// </summary>
        static byte[] Head(byte number) => Frame(0xAA, number, (byte)(2 - number), (byte)1, Bcd(0x24, 0x08, 0x22, 0x07, 0x53, 0x1a), 1, 60, 3);

        /// <summary>
        /// Each point is a float value followed by an int time of seq * 10 + index, so packet 1
        /// gives times 10 and 11.
        /// </summary>
        static byte[] Packet(byte seq, params float[] values) =>
            Frame(0xA9, new object[] { (byte)values.Length, seq, (byte)0 }.Concat(values.SelectMany((v, i) => new object[] { v, seq * 10 + i })).ToArray());

        [Fact]
        public void DownloadBuildsTheLoggerTree()
        {
            DataPrase prase = new DataPrase();
            prase.Enqueue(Head(1).Concat(Head(2)).ToArray());
            Assert.Equal(2, prase.DataLogerData.Count);
            // DataHeadFlag is still false right after the list arrives. It becomes true within the
            // 1.5 s sleep below, with no further input.
            Assert.False(prase.DataHeadFlag);
            meterwrap.DataHead head = prase.DataLogerData[0];
            Assert.Equal((1, 1, 1), (head.RecordNumber, head.RemaindNumber, head.MeasType));
            // StartTime shows the raw BCD bytes as hex digits, so 0x1a appears as "1a".
            Assert.Equal("24-08-22 07:53:1a", head.StartTime);
            Assert.Equal((1, 60, 3), (head.SampleTime, head.RecordTime, head.DataCount));
            Thread.Sleep(1500);
            Assert.True(prase.DataHeadFlag);

            // The 0xA8 head attaches to the first group as its dataLogerHead and signals
            // ResponseEvent; WaitOne(0) only checks the state without blocking.
            prase.Enqueue(Frame(0xA8, (byte)1, Bcd(0x24, 0x08, 0x22, 0x07, 0x53, 0x54), 1, 60, 3, (ushort)2));
            Assert.True(prase.ResponseEvent.WaitOne(0));
            meterwrap.DataLogerHead logerHead = head.dataLogerHead;
            Assert.Equal(2, logerHead.DataPacketCount);
            Assert.Equal("24-08-22 07:53:54", logerHead.StartTime);

            prase.Enqueue(Packet(1, 1.5f, 2.5f));
            Assert.True(prase.ResponseEvent.WaitOne(0));
            // Packet 3 is beyond the two packets the head announced. It still signals
            // ResponseEvent, but the assert below finds only packet 1 stored.
            prase.Enqueue(Packet(3, 9f));
            Assert.True(prase.ResponseEvent.WaitOne(0));

            meterwrap.DataLogerData packet = Assert.Single(logerHead.dataLogerDatas);
            Assert.Equal((1, 2), (packet.Index, packet.DataCount));
            Assert.Equal(new[] { 1.5f, 2.5f }, packet.Datas.Select(p => p.value));
            Assert.Equal(new[] { 10, 11 }, packet.Datas.Select(p => p.time));
        }
    }
}
