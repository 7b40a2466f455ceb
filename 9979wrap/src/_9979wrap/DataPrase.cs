/*
 * Turns a raw byte stream from the meter into typed readings and a data-logger record tree.
 * Enqueue appends bytes to m_buffer and runs Prase, which loops while Find locates a complete
 * frame (0xA0 first, 0xA1 last, length chosen by the second byte) and Dequeue moves it into buff.
 * Types 0xAA, 0xA8 and 0xA9 build DataHead, DataLogerHead and DataLogerData entries in the
 * DataLogerData list. Every other type goes through ClrClass.Parse to JSON and then JsonParse, and
 * its "Type" key picks the Data* object raised through praseEvent. An 0xA8 frame needs a prior
 * 0xAA, and 0xA9 a prior 0xA8, since both attach through DataHeadIndex.
 */
using meterwrap;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using System.Timers;

namespace _9979wrap
{
    public class DataPrase
    {
        /// <summary>
        /// Subscribers receive the base type and tell the concrete class apart by the Type field
        /// each constructor sets: 1 for DataCommon through 7 for DataFreq, one more than the JSON
        /// "Type" value that selected it.
        /// </summary>
        public delegate void PraseHandle(DataBase data);
        public event PraseHandle praseEvent;
        /// <summary>
        /// Converts every frame whose type byte is not 0xAA, 0xA8 or 0xA9 into a JSON string, which
        /// Prase reads back through JsonParse.
        /// </summary>
        private clrClass ClrClass = new clrClass();
        /// <summary>
        /// Receive buffer shared by Enqueue, Find and Dequeue: bytes accumulate here until a whole
        /// frame is present, and Find drops any bytes ahead of the next 0xA0 start byte.
        /// </summary>
        private List<byte> m_buffer = new List<byte>();

        /// <summary>
        /// Holds the most recently dequeued frame; Prase replaces it with a new array sized exactly
        /// to each frame before reading it.
        /// </summary>
        private byte[] buff = new byte[20];

        /// <summary>
        /// Frame length chosen by Find for the frame at the front of m_buffer; Prase relies on Find
        /// having set it in the loop test just before calling Dequeue.
        /// </summary>
        private int length;

        /// <summary>
        /// Position in DataLogerData of the head that the next 0xA8 frame fills; each 0xAA frame
        /// resets it to 0 and each 0xA8 advances it, so 0xA9 packets use DataHeadIndex - 1.
        /// </summary>
        public int DataHeadIndex;

        /// <summary>
        /// Count of 0xA9 packets seen since the last 0xAA or 0xA8 frame, compared against each
        /// packet's own sequence byte to decide whether that packet is stored.
        /// </summary>
        public int DataPacketIndex;
        /// <summary>
        /// Logger records collected so far; entries are only added, one DataHead per 0xAA frame.
        /// </summary>
        public List<meterwrap.DataHead> DataLogerData = new List<DataHead>();
        /// <summary>
        /// One-second timer started by each 0xAA frame; when it fires it sets DataHeadFlag and
        /// stops itself. As a System.Timers.Timer its Elapsed handler runs on a thread-pool thread,
        /// not on the thread calling Enqueue.
        /// </summary>
        private System.Timers.Timer countdown = new System.Timers.Timer(1000);
        /// <summary>
        /// Released after every 0xA8 and 0xA9 frame, including 0xA9 packets that are not stored; as
        /// an AutoResetEvent it lets one waiting thread through and then resets itself.
        /// </summary>
        public AutoResetEvent ResponseEvent = new AutoResetEvent(false);

        public DataPrase()
        {
            // The timer stays idle until the first 0xAA frame starts it.
            countdown.Elapsed += Countdown_Elapsed;
        }

        /// <summary>
        /// Set to true by the timer handler one second after an 0xAA frame starts the countdown;
        /// within this class only that handler writes it.
        /// </summary>
        public bool DataHeadFlag = false;

        private void Countdown_Elapsed(object sender, ElapsedEventArgs e)
        {
            DataHeadFlag = true;
            // Stopping makes each started countdown fire once rather than every second.
            countdown.Stop();
        }

        /// <summary>
        /// Drains every complete frame currently in m_buffer and returns how many it handled. Each
        /// frame is removed before it is decoded, so an exception while decoding (a missing JSON
        /// key, a badly formed number or time) escapes to Enqueue, yet the next call continues with
        /// the bytes that follow.
        /// </summary>
        private int Prase()
        {
            int Result = 0;

            while (Find())
            {
                Result++;
                // Sized from length, which Find set in the same loop test; Dequeue then takes
                // exactly those bytes off the front of m_buffer.
                buff = new byte[length];
                Dequeue(buff, 0, length);

                string str = "";
                // Byte 0 is 0xA0 and the last byte 0xA1, as Find checked; byte 1 selects how the
                // rest is decoded.
                byte type = buff[1];

                switch (type)
                {
                    // Logger record head. Both indexes restart at 0, so the 0xA8 frame that
                    // follows fills the DataLogerData entry at index 0.
                    case 0xAA:
                        DataHeadIndex = 0;
                        DataPacketIndex = 0;
                        DataHead head = new DataHead();
                        // Bytes 2 to 4 are single-byte values; the multi-byte fields below are
                        // read by BitConverter in the host's byte order, least significant byte
                        // first on little-endian machines.
                        head.RecordNumber = buff[2];
                        head.RemaindNumber = buff[3];
                        head.MeasType = buff[4];
                        // Each of bytes 5 to 10 is printed as hexadecimal digits padded to two
                        // characters, so 0x09 gives "09" and 0x23 gives "23"; the six pairs are
                        // joined as "a-b-c d:e:f" with no validation.
                        head.StartTime = string.Format("{0}-{1}-{2} {3}:{4}:{5}", Convert.ToString(buff[5], 16).PadLeft(2, '0'), Convert.ToString(buff[6], 16).PadLeft(2, '0'), Convert.ToString(buff[7], 16).PadLeft(2, '0'), Convert.ToString(buff[8], 16).PadLeft(2, '0'), Convert.ToString(buff[9], 16).PadLeft(2, '0'), Convert.ToString(buff[10], 16).PadLeft(2, '0'));
                        head.SampleTime = BitConverter.ToInt32(buff, 11);
                        head.RecordTime = BitConverter.ToInt32(buff, 15);
                        // Reads bytes 19 to 22, which fits inside the 26 bytes Find assigns to
                        // 0xAA frames.
                        head.DataCount = BitConverter.ToInt32(buff, 19);
                        // The head is stored before any 0xA8 frame can reference it; the countdown
                        // started next sets DataHeadFlag one second later.
                        DataLogerData.Add(head);
                        //开始采集
                        countdown.Start();
                        break;

                    // Detailed logger header: the same fields as 0xAA moved two bytes earlier,
                    // without the record and remaining numbers, plus a 16-bit packet count at
                    // bytes 21 and 22. It replaces dataLogerHead on the entry at DataHeadIndex,
                    // and the list indexer throws ArgumentOutOfRangeException if no head exists at
                    // that index.
                    case 0xA8:
                        DataLogerHead logerHead = new DataLogerHead();
                        logerHead.MeasType = buff[2];
                        logerHead.StartTime = string.Format("{0}-{1}-{2} {3}:{4}:{5}", Convert.ToString(buff[3], 16).PadLeft(2, '0'), Convert.ToString(buff[4], 16).PadLeft(2, '0'), Convert.ToString(buff[5], 16).PadLeft(2, '0'), Convert.ToString(buff[6], 16).PadLeft(2, '0'), Convert.ToString(buff[7], 16).PadLeft(2, '0'), Convert.ToString(buff[8], 16).PadLeft(2, '0'));
                        logerHead.SampleTime = BitConverter.ToInt32(buff, 9);
                        logerHead.RecordTime = BitConverter.ToInt32(buff, 13);
                        logerHead.DataCount = BitConverter.ToInt32(buff, 17);
                        logerHead.DataPacketCount = BitConverter.ToUInt16(buff, 21);
                        DataLogerData[DataHeadIndex].dataLogerHead = logerHead;
                        // Advancing the index makes the following 0xA9 packets attach to this head
                        // as DataHeadIndex - 1, and clearing DataPacketIndex restarts their
                        // sequence check at 1.
                        DataHeadIndex++;
                        DataPacketIndex = 0;
                        ResponseEvent.Set();
                        break;

                    case 0xA9:
                        // Packets are expected with sequence byte buff[3] = 1, 2, 3 and so on:
                        // after an 0xA8, a first packet carrying 1 brings the counter to 1 and is
                        // stored, while a first packet carrying 2 is skipped though the counter
                        // still moves to 1.
                        DataPacketIndex++;

                        if (DataPacketIndex == buff[3])
                        {
                            meterwrap.DataLogerData data = new meterwrap.DataLogerData();

                            data.Index = buff[3];
                            // Byte 2 is the number of points, the same byte Find used to size the
                            // frame.
                            data.DataCount = buff[2];

                            // Each point takes 8 bytes from offset 5, a float then an int. With 2
                            // points the frame is 2 * 8 + 8 = 24 bytes, the points occupy bytes 5
                            // to 20 and the 0xA1 end byte sits at 23.
                            for (int i = 0; i < data.DataCount; i++)
                            {
                                SubData subData = new SubData();
                                subData.value = BitConverter.ToSingle(buff, 5 + i * 8);
                                subData.time = BitConverter.ToInt32(buff, 9 + i * 8);
                                data.Datas.Add(subData);
                            }

                            // Attached to the head most recently filled by an 0xA8 frame; with no
                            // 0xA8 since the last 0xAA, DataHeadIndex - 1 is -1 and the indexer
                            // throws.
                            DataLogerData[DataHeadIndex - 1].dataLogerHead.dataLogerDatas.Add(data);
                        }
                        // Signalled whether or not the packet was stored, so a waiting thread
                        // learns a frame arrived but not that it was kept.
                        ResponseEvent.Set();

                        break;

                    default:
                        // ClrClass.Parse fills str through the ref argument; the text must be a
                        // JSON object, because JsonParse uses JObject.Parse.
                        ClrClass.Parse(buff, ref str);
                        Dictionary<string, string> dict = JsonParse(str);
                        // JSON Type 0 to 6 selects DataCommon, DataMaxMin, DataRel, DataPeak,
                        // DataDCAC, DataACDB and DataFreq in that order; any other value builds
                        // nothing and raises no event.
                        int Type = Convert.ToInt32(dict["Type"]);

                        switch (Type)
                        {
                            case 0:
                                DataCommon dataCommon = new DataCommon();
                                // Flag bit 0 is HOLD, bit 1 RANGE and bit 3 LO; bit 2 is not read
                                // here. For example Flag 9 (binary 1001) gives HOLD and LO true
                                // and RANGE false. Convert.ToByte throws if the value exceeds 255.
                                byte dataCommonflag = Convert.ToByte(dict["Flag"]);
                                dataCommon.IsHOLD = Convert.ToBoolean(dataCommonflag & 0x01);
                                dataCommon.IsRANGE = Convert.ToBoolean((dataCommonflag >> 1) & 0x01);
                                dataCommon.IsLO = Convert.ToBoolean((dataCommonflag >> 3) & 0x01);
                                dataCommon.MeasType = Convert.ToInt32(dict["MeasType"]);
                                dataCommon.Value = Convert.ToSingle(dict["Value"]);
                                dataCommon.StrValue = Convert.ToString(dict["StrValue"]);
                                // Convert.ToBoolean on a string accepts only true or false text,
                                // ignoring case, and throws FormatException otherwise.
                                dataCommon.IsOL = Convert.ToBoolean(dict["IsOL"]);
                                dataCommon.Unit = GetUnit(Convert.ToString(dict["Unit"]));
                                // ParseExact needs exactly twelve digits, two each for year,
                                // month, day, hour, minute and second, and throws FormatException
                                // on anything else.
                                dataCommon.Time = DateTime.ParseExact(dict["Time"], "yyMMddHHmmss", CultureInfo.CurrentCulture);
                                // TimeFormat bit 0 sets Is24Hour and bit 1 sets IsMDY, so a value
                                // of 3 sets both and 2 sets only IsMDY.
                                byte dataCommonTimeFormat = Convert.ToByte(dict["TimeFormat"]);
                                dataCommon.Is24Hour = Convert.ToBoolean(dataCommonTimeFormat & 0x01);
                                dataCommon.IsMDY = Convert.ToBoolean((dataCommonTimeFormat >> 1) & 0x01);

                                // The handler runs synchronously on the thread that called
                                // Enqueue, before any remaining frames in m_buffer are decoded.
                                if (praseEvent != null)
                                {
                                    praseEvent(dataCommon);
                                }
                                break;

                            case 1:
                                DataMaxMin dataMaxMin = new DataMaxMin();
                                byte dataMaxMinflag = Convert.ToByte(dict["Flag"]);
                                dataMaxMin.IsHOLD = Convert.ToBoolean(dataMaxMinflag & 0x01);
                                dataMaxMin.IsRANGE = Convert.ToBoolean((dataMaxMinflag >> 1) & 0x01);
                                dataMaxMin.IsLO = Convert.ToBoolean((dataMaxMinflag >> 3) & 0x01);
                                dataMaxMin.MeasType = Convert.ToInt32(dict["MeasType"]);
                                dataMaxMin.Value = Convert.ToSingle(dict["Value"]);
                                dataMaxMin.StrValue = Convert.ToString(dict["StrValue"]);
                                dataMaxMin.IsOL = Convert.ToBoolean(dict["IsOL"]);
                                dataMaxMin.Unit = GetUnit(Convert.ToString(dict["Unit"]));

                                // Max, min and average each carry their own unit, passed through
                                // GetUnit, and their time strings are copied unparsed, unlike Time
                                // in DataCommon.
                                dataMaxMin.MaxValue = Convert.ToSingle(dict["MaxValue"]);
                                dataMaxMin.StrMaxValue = Convert.ToString(dict["StrMaxValue"]);
                                dataMaxMin.IsMaxOL = Convert.ToBoolean(dict["IsMaxOL"]);
                                dataMaxMin.MaxUnit = GetUnit(Convert.ToString(dict["MaxUnit"]));
                                dataMaxMin.MaxTime = Convert.ToString(dict["MaxTime"]);

                                dataMaxMin.MinValue = Convert.ToSingle(dict["MinValue"]);
                                dataMaxMin.StrMinValue = Convert.ToString(dict["StrMinValue"]);
                                dataMaxMin.IsMinOL = Convert.ToBoolean(dict["IsMinOL"]);
                                dataMaxMin.MinUnit = GetUnit(Convert.ToString(dict["MinUnit"]));
                                dataMaxMin.MinTime = Convert.ToString(dict["MinTime"]);

                                //平均值
                                dataMaxMin.AvgValue = Convert.ToSingle(dict["AvgValue"]);
                                dataMaxMin.StrAvgValue = Convert.ToString(dict["StrAvgValue"]);
                                dataMaxMin.IsAvgOL = Convert.ToBoolean(dict["IsAvgOL"]);
                                dataMaxMin.AvgUnit = GetUnit(Convert.ToString(dict["AvgUnit"]));
                                dataMaxMin.AvgTime = Convert.ToString(dict["AvgTime"]);

                                dataMaxMin.StartTime = Convert.ToString(dict["StartTime"]);

                                if (praseEvent != null)
                                {
                                    praseEvent(dataMaxMin);
                                }
                                break;

                            case 2:
                                DataRel dataRel = new DataRel();

                                byte dataRelflag = Convert.ToByte(dict["Flag"]);
                                dataRel.IsHOLD = Convert.ToBoolean(dataRelflag & 0x01);
                                dataRel.IsRANGE = Convert.ToBoolean((dataRelflag >> 1) & 0x01);
                                dataRel.IsLO = Convert.ToBoolean((dataRelflag >> 3) & 0x01);
                                dataRel.MeasType = Convert.ToInt32(dict["MeasType"]);
                                dataRel.Value = Convert.ToSingle(dict["Value"]);
                                dataRel.StrValue = Convert.ToString(dict["StrValue"]);
                                dataRel.IsOL = Convert.ToBoolean(dict["IsOL"]);
                                dataRel.Unit = GetUnit(Convert.ToString(dict["Unit"]));

                                // The reference and relative values have no unit keys of their
                                // own; only Unit is read for this reading.
                                dataRel.RefValue = Convert.ToSingle(dict["RefValue"]);
                                dataRel.StrRefValue = Convert.ToString(dict["StrRefValue"]);
                                dataRel.IsRefOL = Convert.ToBoolean(dict["IsRefOL"]);

                                dataRel.RelValue = Convert.ToSingle(dict["RelValue"]);
                                dataRel.StrRelValue = Convert.ToString(dict["StrRelValue"]);
                                dataRel.IsRelOL = Convert.ToBoolean(dict["IsRelOL"]);

                                dataRel.Time = DateTime.ParseExact(dict["Time"], "yyMMddHHmmss", CultureInfo.CurrentCulture);
                                byte dataRelTimeFormat = Convert.ToByte(dict["TimeFormat"]);
                                dataRel.Is24Hour = Convert.ToBoolean(dataRelTimeFormat & 0x01);
                                dataRel.IsMDY = Convert.ToBoolean((dataRelTimeFormat >> 1) & 0x01);

                                if (praseEvent != null)
                                {
                                    praseEvent(dataRel);
                                }
                                break;

                            case 3:
                                DataPeak dataPeak = new DataPeak();
                                byte dataPeakflag = Convert.ToByte(dict["Flag"]);
                                dataPeak.IsHOLD = Convert.ToBoolean(dataPeakflag & 0x01);
                                dataPeak.IsRANGE = Convert.ToBoolean((dataPeakflag >> 1) & 0x01);
                                dataPeak.IsLO = Convert.ToBoolean((dataPeakflag >> 3) & 0x01);
                                dataPeak.MeasType = Convert.ToInt32(dict["MeasType"]);

                                dataPeak.Value = Convert.ToSingle(dict["Value"]);
                                dataPeak.StrValue = Convert.ToString(dict["StrValue"]);
                                dataPeak.IsOL = Convert.ToBoolean(dict["IsOL"]);
                                dataPeak.Unit = GetUnit(Convert.ToString(dict["Unit"]));
                                //最大计
                                dataPeak.MaxValue = Convert.ToSingle(dict["MaxValue"]);
                                dataPeak.StrMaxValue = Convert.ToString(dict["StrMaxValue"]);
                                dataPeak.IsMaxOL = Convert.ToBoolean(dict["IsMaxOL"]);
                                dataPeak.MaxTime = Convert.ToString(dict["MaxTime"]);

                                dataPeak.MinValue = Convert.ToSingle(dict["MinValue"]);
                                dataPeak.StrMinValue = Convert.ToString(dict["StrMinValue"]);
                                dataPeak.IsMinOL = Convert.ToBoolean(dict["IsMinOL"]);
                                dataPeak.MinTime = Convert.ToString(dict["MinTime"]);

                                dataPeak.AvgValue = Convert.ToSingle(dict["AvgValue"]);
                                dataPeak.StrAvgValue = Convert.ToString(dict["StrAvgValue"]);
                                dataPeak.IsAvgOL = Convert.ToBoolean(dict["IsAvgOL"]);
                                dataPeak.AvgTime = Convert.ToString(dict["AvgTime"]);

                                dataPeak.StartTime = Convert.ToString(dict["StartTime"]);
                                if (praseEvent != null)
                                {
                                    praseEvent(dataPeak);
                                }
                                break;

                            case 4:
                                // The unit is read once and suffixed per component: a base unit of
                                // "V" gives DCUnit "VDC", ACUnit "VAC" and SumUnit "V".
                                string Unit = GetUnit(Convert.ToString(dict["Unit"]));

                                DataDCAC dataDCAC = new DataDCAC();

                                byte dataDCACflag = Convert.ToByte(dict["Flag"]);
                                dataDCAC.IsHOLD = Convert.ToBoolean(dataDCACflag & 0x01);
                                dataDCAC.IsRANGE = Convert.ToBoolean((dataDCACflag >> 1) & 0x01);
                                dataDCAC.IsLO = Convert.ToBoolean((dataDCACflag >> 3) & 0x01);
                                dataDCAC.MeasType = Convert.ToInt32(dict["MeasType"]);

                                dataDCAC.DCValue = Convert.ToSingle(dict["DCValue"]);
                                dataDCAC.StrDCValue = Convert.ToString(dict["StrDCValue"]);
                                dataDCAC.IsDCOL = Convert.ToBoolean(dict["IsDCOL"]);
                                dataDCAC.DCUnit = Unit + "DC";

                                dataDCAC.ACValue = Convert.ToSingle(dict["ACValue"]);
                                dataDCAC.StrACValue = Convert.ToString(dict["StrACValue"]);
                                dataDCAC.IsACOL = Convert.ToBoolean(dict["IsACOL"]);
                                dataDCAC.ACUnit = Unit + "AC";

                                // The sum keys are spelled with upper-case SUM in the JSON, unlike
                                // the Sum field names they fill.
                                dataDCAC.SumValue = Convert.ToSingle(dict["SUMValue"]);
                                dataDCAC.StrSumValue = Convert.ToString(dict["StrSUMValue"]);
                                dataDCAC.IsSumOL = Convert.ToBoolean(dict["IsSUMOL"]);
                                dataDCAC.SumUnit = Unit;
                                dataDCAC.ShowType = Convert.ToInt32(dict["ShowType"]);

                                dataDCAC.Time = DateTime.ParseExact(dict["Time"], "yyMMddHHmmss", CultureInfo.CurrentCulture);
                                byte dataDCACTimeFormat = Convert.ToByte(dict["TimeFormat"]);
                                dataDCAC.Is24Hour = Convert.ToBoolean(dataDCACTimeFormat & 0x01);
                                dataDCAC.IsMDY = Convert.ToBoolean((dataDCACTimeFormat >> 1) & 0x01);

                                if (praseEvent != null)
                                {
                                    praseEvent(dataDCAC);
                                }
                                break;

                            case 5:
                                DataACDB dataACDB = new DataACDB();

                                byte dataACDBflag = Convert.ToByte(dict["Flag"]);
                                dataACDB.IsHOLD = Convert.ToBoolean(dataACDBflag & 0x01);
                                dataACDB.IsRANGE = Convert.ToBoolean((dataACDBflag >> 1) & 0x01);
                                dataACDB.IsLO = Convert.ToBoolean((dataACDBflag >> 3) & 0x01);
                                dataACDB.MeasType = Convert.ToInt32(dict["MeasType"]);

                                dataACDB.ACValue = Convert.ToSingle(dict["ACValue"]);
                                dataACDB.StrACValue = Convert.ToString(dict["StrACValue"]);
                                dataACDB.IsACOL = Convert.ToBoolean(dict["IsACOL"]);
                                // The AC unit comes from the generic "Unit" key while the dB unit
                                // has its own key; DataACDB has no time fields, so no Time or
                                // TimeFormat key is read here.
                                dataACDB.ACUnit = GetUnit(Convert.ToString(dict["Unit"]));

                                dataACDB.DBValue = Convert.ToSingle(dict["DBValue"]);
                                dataACDB.DBUnit = GetUnit(Convert.ToString(dict["DBUnit"]));

                                if (praseEvent != null)
                                {
                                    praseEvent(dataACDB);
                                }
                                break;

                            case 6:
                                DataFreq dataFreq = new DataFreq();

                                // Frequency readings use six flag bits: bits 0 to 5 are HOLD,
                                // RANGE, TRIGP, TRIGN, HZ and MS, so Flag 20 (binary 10100) sets
                                // only IsTRIGP and IsHZ.
                                byte dataFreqflag = Convert.ToByte(dict["Flag"]);
                                dataFreq.IsHOLD = Convert.ToBoolean(dataFreqflag & 0x01);
                                dataFreq.IsRANGE = Convert.ToBoolean((dataFreqflag >> 1) & 0x01);
                                dataFreq.IsTRIGP = Convert.ToBoolean((dataFreqflag >> 2) & 0x01);
                                dataFreq.IsTRIGN = Convert.ToBoolean((dataFreqflag >> 3) & 0x01);
                                dataFreq.IsHZ = Convert.ToBoolean((dataFreqflag >> 4) & 0x01);
                                dataFreq.IsMS = Convert.ToBoolean((dataFreqflag >> 5) & 0x01);

                                dataFreq.MeasType = Convert.ToInt32(dict["MeasType"]);

                                dataFreq.Freq = Convert.ToSingle(dict["Freq"]);
                                dataFreq.StrFreq = Convert.ToString(dict["StrFreq"]);

                                dataFreq.FreqUnit = GetUnit(Convert.ToString(dict["FreqUnit"]));
                                dataFreq.Value = Convert.ToSingle(dict["Value"]);
                                dataFreq.DutyCycle = Convert.ToSingle(dict["DutyCycle"]);
                                dataFreq.Unit = GetUnit(Convert.ToString(dict["Unit"]));

                                dataFreq.Time = DateTime.ParseExact(dict["Time"], "yyMMddHHmmss", CultureInfo.CurrentCulture);
                                byte dataFreqTimeFormat = Convert.ToByte(dict["TimeFormat"]);
                                dataFreq.Is24Hour = Convert.ToBoolean(dataFreqTimeFormat & 0x01);
                                dataFreq.IsMDY = Convert.ToBoolean((dataFreqTimeFormat >> 1) & 0x01);

                                if (praseEvent != null)
                                {
                                    praseEvent(dataFreq);
                                }
                                break;
                        }
                        break;
                }
            }
            return Result;
        }

        /// <summary>
        /// Aligns m_buffer on a frame and reports whether a whole one is present, leaving length
        /// set for Prase. It returns false both when more bytes are needed and after discarding a
        /// bad start byte; in the second case Prase stops and the bytes still buffered are examined
        /// on the next Enqueue.
        /// </summary>
        private bool Find()
        {
            //长度不够则等待收取
            if (m_buffer.Count < 2)
            {
                return false;
            }

            // With no 0xA0 anywhere the buffer holds no frame start, so it is emptied entirely.
            int flagIndex = m_buffer.FindIndex(o => { return (o == 0xa0); });
            if (flagIndex == -1)
            {
                m_buffer.Clear();
                return false;
            }
            if (flagIndex > 0)
            {
                // Bytes before the start marker are dropped; a lone start byte still needs its
                // type byte before a length can be picked.
                m_buffer.RemoveRange(0, flagIndex);
                if (m_buffer.Count < 2)
                {
                    return false;
                }
            }

            // 20 bytes applies to type 0x85 and to every type not listed.
            length = 20;
            switch (m_buffer[1])
            {
                case 0x80:
                    length = 27;
                    break;

                case 0x81:
                    length = 59;
                    break;

                case 0x82:
                    length = 35;
                    break;

                case 0x83:
                    length = 47;
                    break;

                case 0x84:
                    length = 36;
                    break;

                case 0x85:
                    break;

                case 0x86:
                    length = 30;
                    break;

                case 0xaa:
                    length = 26;
                    break;

                case 0xa8:
                    length = 26;
                    break;

                case 0xa9:
                    // The count byte at index 2 is read only once more than three bytes are
                    // buffered; until then length stays 20, which the buffer has not reached, so
                    // the call waits for more data. A count of n gives n * 8 + 8 bytes, from 8 for
                    // n = 0 up to 2048 for n = 255.
                    if (m_buffer.Count > 3)
                    {
                        int DataCount = m_buffer[2];
                        length = DataCount * 8 + 8;
                    }
                    break;
            }

            if (m_buffer.Count < length)
            {
                return false;
            }
            else
            {
                // A missing end byte means this 0xA0 did not start a frame; removing only that one
                // byte lets the next search find a later 0xA0 inside the span.
                if (m_buffer[length - 1] != 0xa1)
                {
                    m_buffer.RemoveRange(0, 1);
                    return false;
                }
            }

            return true;
        }

        private void Dequeue(byte[] buffer, int offset, int size)
        {
            // Precondition: Find returned true, so m_buffer holds at least size bytes; otherwise
            // CopyTo throws before anything is removed.
            m_buffer.CopyTo(0, buffer, offset, size);
            m_buffer.RemoveRange(0, size);
        }

        /// <summary>
        /// 接收数据
        /// </summary>
        /// <param name="buffer"></param>
        public void Enqueue(byte[] buffer)
        {
            // Parsing runs synchronously, so events for every frame these bytes complete fire
            // before Enqueue returns; a partial frame stays in m_buffer for the next call.
            m_buffer.AddRange(buffer);
            Prase();
        }

        /// <summary>
        /// 修正单位标识
        /// </summary>
        /// <param name="unit"></param>
        /// <returns></returns>
        private string GetUnit(string unit)
        {
            // Trims the unit, maps a few device codes to symbols and otherwise replaces every
            // lower-case 'o' with 'Ω': "s" becomes "°C", "h" becomes "°F", and " Mo " becomes
            // "MΩ".
            string Result = unit.Trim();
            switch (Result)
            {
                case "o@":
                    Result = "Ω@";
                    break;

                case "s":
                    Result = "°C";
                    break;

                case "h":
                    Result = "°F";
                    break;

                case "VE":
                    Result = "VE";
                    break;

                default:
                    Result = Result.Replace('o', 'Ω');
                    break;
            }
            return Result;
        }

        /// <summary>
        /// json字符串转换成字典存储格存储
        /// </summary>
        /// <param name="str"></param>
        private Dictionary<string, string> JsonParse(string str)
        {
            Dictionary<string, string> dict = new Dictionary<string, string>();

            // Only top-level properties are copied; a nested object or array is stored as its JSON
            // text. JObject.Parse throws if str is not a JSON object.
            JObject json = JObject.Parse(str);
            foreach (KeyValuePair<string, JToken> t in json)
            {
                dict.Add(t.Key, t.Value.ToString());
            }
            return dict;
        }
    }
}
