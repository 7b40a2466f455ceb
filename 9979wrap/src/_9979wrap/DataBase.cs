using System;

namespace _9979wrap
{
    /// <summary>
    /// Base of every record; Type tells subscribers which subclass they received. Live readings map
    /// JSON Type 0 to 6 onto record Type 1 to 7, one higher: JSON 4 becomes DataDCAC with Type 5.
    /// Types 8, 9 and 10 are logger records. They are kept in the parser's list and never raised as
    /// events.
    /// </summary>
    public class DataBase
    {
        /// <summary>
        /// Each subclass constructor sets this. A bare DataBase keeps 0, a value no subclass uses.
        /// </summary>
        public int Type;
    }

    /// <summary>
    /// 普通测量返回的数据包
    /// </summary>
    public class DataCommon : DataBase
    {
        /// <summary>
        /// 保持功能
        /// </summary>
        public bool IsHOLD;

        /// <summary>
        /// 量程功能
        /// </summary>
        public bool IsRANGE;

        /// <summary>
        /// LO功能
        /// </summary>
        public bool IsLO;

        /// <summary>
        /// 测量功能
        /// </summary>
        public int MeasType;

        /// <summary>
        /// 测量值，V的平方用V表示
        /// </summary>
        public float Value;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsOL;

        /// <summary>
        /// 单位
        /// </summary>
        public string Unit;

        /// <summary>
        /// 记录时间
        /// </summary>
        public DateTime Time;

        /// <summary>
        /// 24 小时制
        /// </summary>
        public bool Is24Hour;

        /// <summary>
        /// Ture：月周期  False：日周期
        /// </summary>
        public bool IsMDY;

        /// <summary>
        /// 构造函数
        /// </summary>
        public DataCommon() : base()
        {
            // Built from JSON Type 0. Flag bit 0 is HOLD, bit 1 is RANGE and bit 3 is LO; bit 2 is
            // not read, so flag 0x09 sets HOLD and LO and leaves RANGE clear. TimeFormat bit 0
            // sets Is24Hour and bit 1 sets IsMDY, so 3 sets both. Time must parse from a
            // "yyMMddHHmmss" string or the parser throws.
            Type = 1; //类型
        }
    }

    /// <summary>
    /// mm/max/min返回数据包
    /// </summary>
    public class DataMaxMin : DataBase
    {
        /// <summary>
        /// 保持功能
        /// </summary>
        public bool IsHOLD;

        /// <summary>
        /// 量程功能
        /// </summary>
        public bool IsRANGE;

        /// <summary>
        /// LO功能
        /// </summary>
        public bool IsLO;

        /// <summary>
        /// 测量功能
        /// </summary>
        public int MeasType;

        /// <summary>
        /// 测量值，V的平方用V表示
        /// </summary>
        public float Value;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsOL;

        /// <summary>
        /// 单位
        /// </summary>
        public string Unit;

        /// <summary>
        /// 最大测量值
        /// </summary>
        public float MaxValue;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrMaxValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsMaxOL;

        /// <summary>
        /// 单位
        /// </summary>
        public string MaxUnit;

        /// <summary>
        /// 最大值记录时间
        /// </summary>
        public string MaxTime;

        /// <summary>
        /// 最小测量值
        /// </summary>
        public float MinValue;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrMinValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsMinOL;

        /// <summary>
        /// 单位
        /// </summary>
        public string MinUnit;

        /// <summary>
        /// 最小值记录时间
        /// </summary>
        public string MinTime;

        /// <summary>
        /// 平均测量值
        /// </summary>
        public float AvgValue;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrAvgValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsAvgOL;

        /// <summary>
        /// 单位
        /// </summary>
        public string AvgUnit;

        /// <summary>
        /// 平均值记录时间
        /// </summary>
        public string AvgTime;

        /// <summary>
        /// 记录开始时间
        /// </summary>
        public string StartTime;

        /// <summary>
        /// 构造函数
        /// </summary>
        public DataMaxMin() : base()
        {
            // Built from JSON Type 1 with the same flag bits as DataCommon. Max, min and average
            // each carry their own unit, corrected like Unit, while their times stay as raw JSON
            // strings. No Time or TimeFormat is read for this record.
            Type = 2; //类型
        }
    }

    /// <summary>
    /// 相对值返回数据包
    /// </summary>
    public class DataRel : DataBase
    {
        /// <summary>
        /// 保持功能
        /// </summary>
        public bool IsHOLD;

        /// <summary>
        /// 量程功能
        /// </summary>
        public bool IsRANGE;

        /// <summary>
        /// LO功能
        /// </summary>
        public bool IsLO;

        /// <summary>
        /// 测量功能
        /// </summary>
        public int MeasType;

        /// <summary>
        /// 测量值，V的平方用V表示
        /// </summary>
        public float Value;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsOL;

        /// <summary>
        /// 单位
        /// </summary>
        public string Unit;

        /// <summary>
        /// 参考值
        /// </summary>
        public float RefValue;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrRefValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsRefOL;

        /// <summary>
        /// 相对值
        /// </summary>
        public float RelValue;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrRelValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsRelOL;

        /// <summary>
        /// 记录时间
        /// </summary>
        public DateTime Time;

        /// <summary>
        /// 24 小时制
        /// </summary>
        public bool Is24Hour;

        /// <summary>
        /// Ture：月周期  False：日周期
        /// </summary>
        public bool IsMDY;

        /// <summary>
        /// 构造函数
        /// </summary>
        public DataRel() : base()
        {
            // Built from JSON Type 2 with the same flag and TimeFormat bits as DataCommon. The
            // reference and relative values have no unit fields of their own; only Unit is set.
            Type = 3; //类型
        }
    }

    /// <summary>
    /// 峰值测量返回数据包
    /// </summary>
    public class DataPeak : DataBase
    {
        /// <summary>
        /// 保持功能
        /// </summary>
        public bool IsHOLD;

        /// <summary>
        /// 量程功能
        /// </summary>
        public bool IsRANGE;

        /// <summary>
        /// LO功能
        /// </summary>
        public bool IsLO;

        /// <summary>
        /// 测量功能
        /// </summary>
        public int MeasType;

        /// <summary>
        /// 测量值，V的平方用V表示
        /// </summary>
        public float Value;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsOL;

        /// <summary>
        /// 单位
        /// </summary>
        public string Unit;

        /// <summary>
        /// 最大测量值
        /// </summary>
        public float MaxValue;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrMaxValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsMaxOL;

        /// <summary>
        /// 最大值记录时间
        /// </summary>
        public string MaxTime;

        /// <summary>
        /// 最小测量值
        /// </summary>
        public float MinValue;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrMinValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsMinOL;

        /// <summary>
        /// 最小值记录时间
        /// </summary>
        public string MinTime;

        /// <summary>
        /// 平均测量值
        /// </summary>
        public float AvgValue;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrAvgValue;

        /// <summary>
        /// 是否超出量程
        /// </summary>
        public bool IsAvgOL;

        /// <summary>
        /// 平均值记录时间
        /// </summary>
        public string AvgTime;

        /// <summary>
        /// 记录开始时间
        /// </summary>
        public string StartTime;

        /// <summary>
        /// 构造函数
        /// </summary>
        public DataPeak() : base()
        {
            // Built from JSON Type 3. Unlike DataMaxMin, only the main Unit is read, because the
            // max, min and average values have no unit fields. No Time or TimeFormat is read for
            // this record.
            Type = 4; //类型
        }
    }

    /// <summary>
    /// AC+DC返回数据包
    /// </summary>
    public class DataDCAC : DataBase
    {
        /// <summary>
        /// 保持功能
        /// </summary>
        public bool IsHOLD;

        /// <summary>
        /// 量程功能
        /// </summary>
        public bool IsRANGE;

        /// <summary>
        /// LO功能
        /// </summary>
        public bool IsLO;

        /// <summary>
        /// 测量功能
        /// </summary>
        public int MeasType;

        /// <summary>
        /// DC的值
        /// </summary>
        public float DCValue;

        /// <summary>
        /// DC字符串
        /// </summary>
        public string StrDCValue;

        /// <summary>
        /// DC是否过载
        /// </summary>
        public bool IsDCOL;

        /// <summary>
        /// DC单位
        /// </summary>
        public string DCUnit;

        /// <summary>
        /// AC的值
        /// </summary>
        public float ACValue;

        /// <summary>
        /// AC字符串
        /// </summary>
        public string StrACValue;

        /// <summary>
        /// AC是否过载
        /// </summary>
        public bool IsACOL;

        /// <summary>
        /// AC单位
        /// </summary>
        public string ACUnit;

        /// <summary>
        /// SUM的值
        /// </summary>
        public float SumValue;

        /// <summary>
        /// SUM字符串
        /// </summary>
        public string StrSumValue;

        /// <summary>
        /// SUM是否过载
        /// </summary>
        public bool IsSumOL;

        /// <summary>
        /// SUM单位
        /// </summary>
        public string SumUnit;

        /// <summary>
        /// 显示选择 0:DC 1:AC 2:DC+AC
        /// </summary>
        public int ShowType;

        /// <summary>
        /// 记录时间
        /// </summary>
        public DateTime Time;

        /// <summary>
        /// 24 小时制
        /// </summary>
        public bool Is24Hour;

        /// <summary>
        /// Ture：月周期  False：日周期
        /// </summary>
        public bool IsMDY;

        /// <summary>
        /// 构造函数
        /// </summary>
        public DataDCAC() : base()
        {
            // Built from JSON Type 4, whose keys spell the total as "SUMValue", "StrSUMValue" and
            // "IsSUMOL". All three units derive from one corrected "Unit" value: "V" yields DCUnit
            // "VDC", ACUnit "VAC" and SumUnit "V".
            Type = 5; //类型
        }
    }

    /// <summary>
    /// 频率返回数据包
    /// </summary>
    public class DataFreq : DataBase
    {
        /// <summary>
        /// 保持功能
        /// </summary>
        public bool IsHOLD;

        /// <summary>
        /// 量程功能
        /// </summary>
        public bool IsRANGE;

        /// <summary>
        /// 触发功能
        /// </summary>
        public bool IsTRIGP;

        /// <summary>
        /// 触发功能
        /// </summary>
        public bool IsTRIGN;

        /// <summary>
        /// 频率推算占空比
        /// </summary>
        public bool IsHZ;

        /// <summary>
        /// 脉宽功能
        /// </summary>
        public bool IsMS;

        /// <summary>
        /// 测量功能
        /// </summary>
        public int MeasType;

        /// <summary>
        /// 测量值，V的平方用V表示
        /// </summary>
        public float Freq;

        /// <summary>
        /// 结果字符串，如：-11.1234读数是-011.1234
        /// </summary>
        public string StrFreq;

        /// <summary>
        /// 单位
        /// </summary>
        public string FreqUnit;

        /// <summary>
        /// 测量值，V的平方用V表示
        /// </summary>
        public float Value;

        /// <summary>
        /// 结果值占空比
        /// </summary>
        public float DutyCycle;

        /// <summary>
        /// 单位
        /// </summary>
        public string Unit;

        /// <summary>
        /// 记录时间
        /// </summary>
        public DateTime Time;

        /// <summary>
        /// 24 小时制
        /// </summary>
        public bool Is24Hour;

        /// <summary>
        /// Ture：月周期  False：日周期
        /// </summary>
        public bool IsMDY;

        /// <summary>
        /// 构造函数
        /// </summary>
        public DataFreq() : base()
        {
            // Built from JSON Type 6. Flag bits 0 to 5 map in order to HOLD, RANGE, TRIGP, TRIGN,
            // HZ and MS, so 0x30 sets only IsHZ and IsMS. There is no LO flag and no overload flag
            // here.
            Type = 7;
        }
    }
}
