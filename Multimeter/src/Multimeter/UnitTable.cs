namespace Multimeter.ObjectModel
{
    /// <summary>
    /// Unit text for each measurement type code of MainWindow.MeasType, indexed by the code's
    /// byte value. Codes with no measurement give null.
    /// </summary>
    public class UnitTable
    {
        public string[] unitTable = new string[256];

        public UnitTable()
        {
            unitTable[1] = "V";     // VAC
            unitTable[2] = "V";     // VDC
            unitTable[3] = "mV";    // mVDC
            unitTable[4] = "Ω";     // RES
            unitTable[5] = "F";     // CAP
            unitTable[6] = "℃";     // TEMP
            unitTable[7] = "A";     // ADC
            unitTable[8] = "mA";    // mADC
            unitTable[9] = "μA";    // uADC
            unitTable[10] = "%";    // mA20
            unitTable[11] = "mV";   // mVAC
            unitTable[12] = "A";    // AAC
            unitTable[13] = "mA";   // mAAC
            unitTable[14] = "μA";   // uAAC
            unitTable[15] = "V";    // Diode
            unitTable[16] = "Hz";   // HZ1
            unitTable[17] = "V";    // VACLO
            unitTable[18] = "Ω";    // RESBEEP
            unitTable[21] = "V";    // VACDC
            unitTable[31] = "Hz";   // HZ2
        }
    }
}
