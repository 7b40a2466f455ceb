namespace Multimeter
{
    /// <summary>
    /// The meter's logger settings as WinSetting edits them.
    /// </summary>
    public class DevSetting
    {
        /// <summary>
        /// Whether the logger overwrites its oldest records when full.
        /// </summary>
        public bool CirculateLogging { get; set; }

        /// <summary>
        /// Logger sample interval in seconds; WinSetting offers 1 to 60 s or 1 to 60 min.
        /// </summary>
        public int SampleTime { get; set; } = 1;

        public bool AutoPowerOff { get; set; }
    }
}
