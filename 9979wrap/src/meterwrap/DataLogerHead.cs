using _9979wrap;
using System.Collections.Generic;

namespace meterwrap
{
    /// <summary>
    /// 记录头
    /// </summary>
    public class DataLogerHead : DataBase
    {
        /// <summary>
        /// 测量功能
        /// </summary>
        public int MeasType;

        /// <summary>
        /// 起始时间
        /// </summary>
        public string StartTime;

        /// <summary>
        /// 采样周期
        /// </summary>
        public int SampleTime;

        /// <summary>
        /// 记录时长,单位s
        /// </summary>
        public int RecordTime;

        /// <summary>
        /// 数据点个数
        /// </summary>
        public int DataCount;

        /// <summary>
        /// 数据包个数
        /// </summary>
        public int DataPacketCount;

        /// <summary>
        /// Filled by 0xA9 packets accepted in sequence order. The parser never compares its size
        /// with DataPacketCount.
        /// </summary>
        public List<DataLogerData> dataLogerDatas = new List<DataLogerData>();

        /// <summary>
        /// 构造函数
        /// </summary>
        public DataLogerHead() : base()
        {
            // Type 9 marks a logger header. It is attached to a DataHead and is never raised as an
            // event.
            Type = 9;
        }
    }
}
