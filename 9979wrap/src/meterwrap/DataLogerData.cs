using _9979wrap;
using System.Collections.Generic;

namespace meterwrap
{
    /// <summary>
    /// 记录数据包
    /// </summary>
    public class DataLogerData : DataBase
    {
        /// <summary>
        /// 数据编号
        /// </summary>
        public int Index;
        /// <summary>
        /// 数据点个数
        /// </summary>
        public int DataCount;
        /// <summary>
        /// 数据点
        /// </summary>
        public List<SubData> Datas = new List<SubData>();

        /// <summary>
        /// 记录数据
        /// </summary>
        public DataLogerData() : base()
        {
            // Type 10 marks a stored data packet. The parser fills Index from the sequence byte
            // and DataCount from the count byte, so both range from 0 to 255.
            Type = 10;
        }
    }

    /// <summary>
    /// 子数据
    /// </summary>
    public class SubData
    {
        /// <summary>
        /// 数据
        /// </summary>
        public float value;
        /// <summary>
        /// 时间
        /// </summary>
        public int time;
    }
}
