namespace Multimeter
{
    /// <summary>
    /// 万用表返回结果类型
    /// </summary>
    public enum MeterDataType
    {
        /// <summary>
        /// 普通，单一值
        /// </summary>
        DataCommon = 0x01,
        /// <summary>
        /// 最大最小
        /// </summary>
        DataMaxMin = 0x02,
        /// <summary>
        /// 相对值
        /// </summary>
        DataRel = 0x03,
        /// <summary>
        /// 峰值检测
        /// </summary>
        DataPeak = 0x04,
        /// <summary>
        /// 交直流
        /// </summary>
        DataDCAC = 0x05,
        /// <summary>
        /// 交流+dB
        /// </summary>
        DataACDB = 0x06,
        /// <summary>
        /// 非占空比\频率
        /// </summary>
        DataFreq = 0x07,
    }
}
