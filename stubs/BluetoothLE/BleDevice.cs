// Stand-in for the Bluetooth LE stack (there is no Bluetooth on these machines): a peripheral
// with connect, disconnect, a notified characteristic and a written one. Behind it sits the
// simulated meter (SimulatedMeter.cs). Only the calls that ScanWindow makes.
using System;

namespace BluetoothLE
{
    /// <summary>
    /// A Bluetooth LE peripheral. Notifications carry at most 20 bytes (the default ATT payload),
    /// so a longer frame of the meter arrives in several pieces, in order.
    /// </summary>
    public class BleDevice
    {
        private const int MaxPayload = 20;

        private readonly object sendLock = new object();

        private readonly SimulatedMeter meter;

        internal BleDevice(string name, string address)
        {
            Name = name;
            Address = address;
            meter = new SimulatedMeter(Notify);
        }

        public string Name { get; private set; }

        public string Address { get; private set; }

        /// <summary>
        /// Signal strength of the last advertisement, in dBm.
        /// </summary>
        public int Rssi { get; internal set; }

        internal bool IsConnected { get; private set; }

        /// <summary>
        /// Raised on the thread that connects or disconnects, with the new state.
        /// </summary>
        public event Action<BleDevice, bool> ConnectionChanged;

        /// <summary>
        /// A notification from the meter, raised on a thread-pool thread.
        /// </summary>
        public event Action<BleDevice, byte[]> ValueChanged;

        /// <summary>
        /// Opens the link and subscribes to the meter's notifications; false if that failed.
        /// </summary>
        public bool Connect()
        {
            lock (sendLock)
            {
                if (IsConnected)
                {
                    return true;
                }
                IsConnected = true;
            }
            RaiseConnectionChanged(true);
            meter.Start();
            return true;
        }

        public void Disconnect()
        {
            lock (sendLock)
            {
                if (!IsConnected)
                {
                    return;
                }
                IsConnected = false;
            }
            meter.Stop();
            RaiseConnectionChanged(false);
        }

        /// <summary>
        /// Writes to the meter's command characteristic; false when not connected.
        /// </summary>
        public bool Write(byte[] data)
        {
            if (!IsConnected)
            {
                return false;
            }
            meter.Receive(data);
            return true;
        }

        private void RaiseConnectionChanged(bool connected)
        {
            Action<BleDevice, bool> handler = ConnectionChanged;
            if (handler != null)
            {
                handler(this, connected);
            }
        }

        /// <summary>
        /// Sends one frame of the meter as notifications. The lock keeps the pieces of two frames
        /// from interleaving.
        /// </summary>
        private void Notify(byte[] frame)
        {
            lock (sendLock)
            {
                for (int offset = 0; offset < frame.Length && IsConnected; offset += MaxPayload)
                {
                    byte[] piece = new byte[Math.Min(MaxPayload, frame.Length - offset)];
                    Array.Copy(frame, offset, piece, 0, piece.Length);
                    Action<BleDevice, byte[]> handler = ValueChanged;
                    if (handler != null)
                    {
                        handler(this, piece);
                    }
                }
            }
        }
    }
}
