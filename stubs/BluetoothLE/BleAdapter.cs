// Stand-in for the Bluetooth LE stack (there is no Bluetooth on these machines): an adapter
// whose scan finds one device, the simulated meter in SimulatedMeter.cs. Only the calls that
// ScanWindow makes.
using System;
using System.Threading;

namespace BluetoothLE
{
    /// <summary>
    /// The machine's Bluetooth LE adapter. While scanning it reports each advertisement it
    /// receives through DeviceFound, on a thread-pool thread.
    /// </summary>
    public class BleAdapter
    {
        private static readonly BleAdapter adapter = new BleAdapter();

        private readonly BleDevice meter = new BleDevice("Multimeter (simulated)", "00:00:5E:00:53:01");

        private readonly object sync = new object();

        private Timer scanTimer;

        private int advertisements;

        /// <summary>
        /// A device advertised itself. A connected device no longer advertises.
        /// </summary>
        public event Action<BleDevice> DeviceFound;

        /// <summary>
        /// The default adapter, or null where the machine has none. The stand-in always has one.
        /// </summary>
        public static BleAdapter GetDefault()
        {
            return adapter;
        }

        public void StartScan()
        {
            lock (sync)
            {
                if (scanTimer == null)
                {
                    // The meter advertises about once a second.
                    scanTimer = new Timer(Advertise, null, 300, 1000);
                }
            }
        }

        public void StopScan()
        {
            lock (sync)
            {
                if (scanTimer != null)
                {
                    scanTimer.Dispose();
                    scanTimer = null;
                }
            }
        }

        private void Advertise(object state)
        {
            if (meter.IsConnected)
            {
                return;
            }
            // The signal strength wanders a little from one advertisement to the next.
            meter.Rssi = -58 - (advertisements++ % 4) * 3;
            Action<BleDevice> handler = DeviceFound;
            if (handler != null)
            {
                handler(meter);
            }
        }
    }
}
