using System;

namespace _9979wrap
{
    /// <summary>
    /// AC+dB返回数据包
    /// </summary>
    public class DataACDB : DataBase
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
        /// dB的值
        /// </summary>
        public float DBValue;

        /// <summary>
        /// dB单位
        /// </summary>
        public string DBUnit;

        /// <summary>
        /// 构造函数
        /// </summary>
        public DataACDB() : base()
        {
            // Type 6 pairs with JSON Type 5 in the parser. This record carries no time fields, and
            // ACUnit is read from the JSON "Unit" key, not from an "ACUnit" key.
            Type = 6; //类型
        }
    }
}
