// Stand-in for the meter at the other end of the Bluetooth LE link (there is no meter here).
// It speaks the meter's frame layout: a live frame every second, the front-panel commands and
// the data-logger commands answered from a stored log of two groups. Every frame is encoded
// here from the simulated values, with its checksum.
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;

namespace BluetoothLE
{
    /// <summary>
    /// Frames are A0, type, body, checksum (UInt16 little-endian, the sum of the bytes from the
    /// type to the end of the body), A1. Commands are B0 9x nn B1 and F3 hh ll F4.
    /// </summary>
    internal class SimulatedMeter
    {
        private const int PointsPerPacket = 10;

        private readonly Action<byte[]> send;

        private readonly object sync = new object();

        private readonly LogGroup[] log;

        private Timer timer;

        /// <summary>
        /// Seconds since the link came up; the reading follows it.
        /// </summary>
        private int tick;

        private int heldTick;

        /// <summary>
        /// Type byte of the live frame, 0x80 to 0x86.
        /// </summary>
        private byte type = 0x80;

        private bool hold;

        private bool manualRange;

        /// <summary>
        /// MAX/MIN and PEAK statistics since the mode was entered, and the REL reference.
        /// </summary>
        private DateTime statStart;
        private float max, min, sum, refValue;
        private int count;
        private TimeSpan maxAt, minAt;

        /// <summary>
        /// Logger group chosen by the last B0 96 nn, 0 before any.
        /// </summary>
        private int group;

        public SimulatedMeter(Action<byte[]> send)
        {
            this.send = send;
            DateTime today = DateTime.Today;
            log = new LogGroup[]
            {
                // VDC, a point a second.
                new LogGroup(2, today.AddDays(-1).AddHours(9), 1, 25, i => 5f + 0.2f * (float)Math.Sin(i / 4.0)),
                // Temperature, a point every five seconds.
                new LogGroup(6, today.AddHours(8).AddMinutes(30), 5, 12, i => 21.5f + 0.1f * i),
            };
        }

        public void Start()
        {
            lock (sync)
            {
                tick = 0;
                SetType(0x80);
                timer = new Timer(state => send(LiveFrame()), null, 1000, 1000);
            }
        }

        public void Stop()
        {
            lock (sync)
            {
                if (timer != null)
                {
                    timer.Dispose();
                    timer = null;
                }
            }
        }

        /// <summary>
        /// A write from the host. The answer is sent from a thread-pool thread, as a meter
        /// answers some time after the write.
        /// </summary>
        public void Receive(byte[] data)
        {
            byte[] cmd = (byte[])data.Clone();
            ThreadPool.QueueUserWorkItem(state =>
            {
                foreach (byte[] frame in Answer(cmd))
                {
                    send(frame);
                }
            });
        }

        private List<byte[]> Answer(byte[] cmd)
        {
            List<byte[]> frames = new List<byte[]>();
            if (cmd.Length != 4)
            {
                return frames;
            }
            lock (sync)
            {
                if (cmd[0] == 0xF3 && cmd[3] == 0xF4)
                {
                    int packet = cmd[1] << 8 | cmd[2];
                    if (group > 0 && packet >= 1 && packet <= log[group - 1].PacketCount)
                    {
                        frames.Add(PacketFrame(log[group - 1], packet));
                    }
                    return frames;
                }
                if (cmd[0] != 0xB0 || cmd[3] != 0xB1)
                {
                    return frames;
                }
                switch (cmd[1])
                {
                    case 0x90://HOLD
                        hold = !hold;
                        heldTick = tick;
                        break;
                    case 0x91://MAX/MIN
                        SetType(type == 0x81 ? (byte)0x80 : (byte)0x81);
                        break;
                    case 0x92://REL
                        SetType(type == 0x82 ? (byte)0x80 : (byte)0x82);
                        break;
                    case 0x93://PEAK
                        SetType(type == 0x83 ? (byte)0x80 : (byte)0x83);
                        break;
                    case 0x94://RANGE
                        manualRange = !manualRange;
                        break;
                    case 0x97://MODE
                        SetType((byte)(0x80 + (type - 0x80 + 1) % 7));
                        break;
                    case 0x95://记录组头
                        for (int i = 0; i < log.Length; i++)
                        {
                            frames.Add(GroupFrame(log[i], i + 1, log.Length - i - 1));
                        }
                        return frames;
                    case 0x96://某组数据头
                        if (cmd[2] >= 1 && cmd[2] <= log.Length)
                        {
                            group = cmd[2];
                            frames.Add(LoggerHeadFrame(log[group - 1]));
                        }
                        return frames;
                    default:
                        return frames;
                }
            }
            // A front-panel key shows its effect at once.
            frames.Add(LiveFrame());
            return frames;
        }

        private void SetType(byte newType)
        {
            type = newType;
            statStart = DateTime.Now;
            count = 0;
            sum = 0;
            max = float.MinValue;
            min = float.MaxValue;
            refValue = Reading(5f);
        }

        /// <summary>
        /// The measured quantity: nominal times a slow swing of ±5 %, frozen while HOLD is on.
        /// </summary>
        private float Reading(float nominal)
        {
            int t = hold ? heldTick : tick;
            return nominal * (1f + 0.05f * (float)Math.Sin(t * 0.5));
        }

        /// <summary>
        /// Flag bit 0 HOLD, bit 1 RANGE (manual).
        /// </summary>
        private byte Flag()
        {
            return (byte)((hold ? 0x01 : 0) | (manualRange ? 0x02 : 0));
        }

        private void Statistics(float value)
        {
            TimeSpan elapsed = DateTime.Now - statStart;
            if (value > max)
            {
                max = value;
                maxAt = elapsed;
            }
            if (value < min)
            {
                min = value;
                minAt = elapsed;
            }
            sum += value;
            count++;
        }

        private byte[] LiveFrame()
        {
            lock (sync)
            {
                tick++;
                DateTime now = DateTime.Now;
                Frame f = new Frame(type);
                float value;
                switch (type)
                {
                    case 0x80://DataCommon: VDC
                        f.Byte(2).Byte(Flag()).F32(Reading(5f)).F32(6f).Text("V", 4).Time(now).Byte(0);
                        break;
                    case 0x81://DataMaxMin: VDC
                        value = Reading(5f);
                        Statistics(value);
                        f.Byte(2).Byte(Flag()).F32(value).F32(6f).F32(max).F32(min).F32(sum / count);
                        f.Text("V", 4).Text("V", 4).Text("V", 4).Text("V", 4);
                        f.Bcd3(maxAt).Bcd3(minAt).Bcd3(now - statStart).Bcd6(statStart).Byte(0);
                        break;
                    case 0x82://DataRel: VDC against the reading when REL was pressed
                        value = Reading(5f);
                        f.Byte(2).Byte(Flag()).F32(value).F32(6f).F32(refValue).F32(value - refValue);
                        f.Text("V", 4).Time(now).Byte(0);
                        break;
                    case 0x83://DataPeak: VAC
                        value = Reading(230f);
                        Statistics(value);
                        f.Byte(1).Byte(Flag()).F32(value).F32(600f).F32(max).F32(min).F32(sum / count);
                        f.Text("V", 4).Bcd3(maxAt).Bcd3(minAt).Bcd3(now - statStart).Bcd6(statStart).Byte(0);
                        break;
                    case 0x84://DataDCAC: VACDC
                        float dc = Reading(5f);
                        float ac = Reading(0.5f);
                        f.Byte(21).Byte(Flag()).F32(dc).F32(6f).F32(ac).F32((float)Math.Sqrt(dc * dc + ac * ac));
                        f.Text("V", 4).Byte(0).Time(now).Byte(0);
                        break;
                    case 0x85://DataACDB: VAC and dBm (0 dBm = 0.7746 V)
                        value = Reading(1f);
                        f.Byte(1).Byte(Flag()).F32(value).F32(20f * (float)Math.Log10(value / 0.7746));
                        f.Text("V", 2).Text("dB", 2).Byte(0);
                        break;
                    default://0x86 DataFreq: frequency (flag bit 4 Hz), voltage, duty cycle 25 %
                        f.Byte(16).Byte((byte)(Flag() | 0x10)).F32(Reading(50f)).F32(Reading(230f)).U16(2500);
                        f.Text("Hz", 4).Text("V", 2).Time(now);
                        break;
                }
                return f.ToArray();
            }
        }

        /// <summary>
        /// 0xAA: one stored group, in the list that B0 95 00 B1 asks for.
        /// </summary>
        private static byte[] GroupFrame(LogGroup g, int number, int remaining)
        {
            return new Frame(0xAA).Byte((byte)number).Byte((byte)remaining).Byte(g.MeasType).Bcd6(g.Start)
                .I32(g.SampleTime).I32(g.RecordTime).I32(g.Values.Length).ToArray();
        }

        /// <summary>
        /// 0xA8: the head of the group that B0 96 nn B1 chose.
        /// </summary>
        private static byte[] LoggerHeadFrame(LogGroup g)
        {
            return new Frame(0xA8).Byte(g.MeasType).Bcd6(g.Start).I32(g.SampleTime).I32(g.RecordTime)
                .I32(g.Values.Length).U16(g.PacketCount).ToArray();
        }

        /// <summary>
        /// 0xA9: packet number (1-based) of the chosen group, points of value and seconds.
        /// </summary>
        private static byte[] PacketFrame(LogGroup g, int number)
        {
            int first = (number - 1) * PointsPerPacket;
            int n = Math.Min(PointsPerPacket, g.Values.Length - first);
            Frame f = new Frame(0xA9).Byte((byte)n).Byte((byte)number).Byte(0);
            for (int i = first; i < first + n; i++)
            {
                f.F32(g.Values[i]).I32(i * g.SampleTime);
            }
            return f.ToArray();
        }

        /// <summary>
        /// One group of the meter's data logger.
        /// </summary>
        private class LogGroup
        {
            public readonly byte MeasType;
            public readonly DateTime Start;
            public readonly int SampleTime;
            public readonly float[] Values;

            public LogGroup(byte measType, DateTime start, int sampleTime, int count, Func<int, float> value)
            {
                MeasType = measType;
                Start = start;
                SampleTime = sampleTime;
                Values = new float[count];
                for (int i = 0; i < count; i++)
                {
                    Values[i] = value(i);
                }
            }

            public int RecordTime
            {
                get { return Values.Length * SampleTime; }
            }

            public int PacketCount
            {
                get { return (Values.Length + PointsPerPacket - 1) / PointsPerPacket; }
            }
        }

        /// <summary>
        /// Builds a frame field by field, little-endian.
        /// </summary>
        private class Frame
        {
            private readonly List<byte> bytes = new List<byte>();

            public Frame(byte type)
            {
                bytes.Add(0xA0);
                bytes.Add(type);
            }

            public Frame Byte(byte b)
            {
                bytes.Add(b);
                return this;
            }

            public Frame U16(int v)
            {
                return Byte((byte)v).Byte((byte)(v >> 8));
            }

            public Frame I32(int v)
            {
                return U16(v).U16(v >> 16);
            }

            public Frame F32(float v)
            {
                return I32(BitConverter.ToInt32(BitConverter.GetBytes(v), 0));
            }

            /// <summary>
            /// ASCII, space padded to count characters.
            /// </summary>
            public Frame Text(string s, int count)
            {
                bytes.AddRange(Encoding.ASCII.GetBytes(s.PadRight(count)));
                return this;
            }

            private Frame Bcd(int v)
            {
                return Byte((byte)(v / 10 % 10 << 4 | v % 10));
            }

            /// <summary>
            /// yy MM dd HH mm ss as BCD.
            /// </summary>
            public Frame Bcd6(DateTime t)
            {
                return Bcd(t.Year % 100).Bcd(t.Month).Bcd(t.Day).Bcd(t.Hour).Bcd(t.Minute).Bcd(t.Second);
            }

            /// <summary>
            /// TimeFormat (bit 0: 24-hour clock) and the time.
            /// </summary>
            public Frame Time(DateTime t)
            {
                return Byte(0x01).Bcd6(t);
            }

            /// <summary>
            /// HH mm ss of a duration as BCD.
            /// </summary>
            public Frame Bcd3(TimeSpan t)
            {
                return Bcd((int)t.TotalHours).Bcd(t.Minutes).Bcd(t.Seconds);
            }

            public byte[] ToArray()
            {
                int sum = 0;
                for (int i = 1; i < bytes.Count; i++)
                {
                    sum += bytes[i];
                }
                U16(sum).Byte(0xA1);
                return bytes.ToArray();
            }
        }
    }
}
