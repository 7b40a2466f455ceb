/*
 * Declares message kinds, byte-coded receive modes and a struct pairing two USB device strings.
 */
namespace Multimeter
{
    public enum MsgType
    {
        Info,
        Status,
        CMD,
        Error

    }

    public enum RecMode:byte
    {
        Normal=0x01,
        Trig=0x02,
        CAP=0x03
    }

    public struct USBControllerDevice
    {
        public string Antecedent;
        public string Dependent;
    }
}
