/*
 * Holds one parsed meter reading: status flags, two integer type codes, a count byte and a list of
 * DetailData entries. DeepClone gives a copy whose list and entries are separate from the
 * original. Clear empties the readings but leaves the flags and type codes unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Multimeter
{
    /// <summary>
    /// 解析METER字节码结果
    /// </summary>
    [Serializable]
    public class MeterData
    {
        public MeterData()
        {
            Data = new List<DetailData>();
        }
        public bool IsHOLD { get; set; }
        public bool IsRANGE { get; set; }
        public bool IsTRIGP { get; set; }
        public bool IsTRIGN { get; set; }
        public bool IsMS { get; set; }
        public bool IsHZ { get; set; }
        public bool IsLO { get; set; }
        public byte DataCount { get; set; }

        public int Type { get; set; }
        public int MeasType { get; set; }
        public List<DetailData> Data { get; set; }

        /// <summary>
        /// 深克隆方法
        /// </summary>
        /// <returns></returns>
        public MeterData DeepClone()
        { // 复制所有属性
            // MemberwiseClone copies the flags and codes but shares the same list, so Data is
            // replaced next.
            MeterData clone = (MeterData)MemberwiseClone();
            // 逐项复制数据列表
            clone.Data = Data == null
                ? null
                : Data.Select(d => d == null ? null : new DetailData { Value = d.Value, StrValue = d.StrValue, Unit = d.Unit }).ToList();
            return clone;
        }

        public void Clear()
        {
            DataCount = 0;
            // Empties the existing list in place, so any caller holding this list sees it emptied
            // too.
            Data.Clear();
        }
    }

    [Serializable]
    public class DetailData
    {
        public float Value { get; set; }
        public string StrValue { get; set; }
        public string Unit { get; set; }
    }
}
