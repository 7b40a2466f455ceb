using _9979wrap;

namespace meterwrap
{
    /// <summary>
    /// 数据包头
    /// </summary>
    public class DataHead : DataBase
    {
        /// <summary>
        /// 编号
        /// </summary>
        public int RecordNumber;
        /// <summary>
        /// 剩余记录
        /// </summary>
        public int RemaindNumber;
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
        /// 记录头
        /// </summary>
        public DataLogerHead dataLogerHead;

        /// <summary>
        /// 构造函数
        /// </summary>
        public DataHead() : base()
        {
            // Type 8 marks a record head from an 0xAA frame. dataLogerHead stays null until a
            // later 0xA8 frame is matched to this entry by arrival order.
            Type = 8;
        }
    }
}
