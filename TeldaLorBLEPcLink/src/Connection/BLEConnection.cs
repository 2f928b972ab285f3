using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using log4net;
using TeldaLor.BLE_PcLink.Exceptions;
using TeldaLor.BLE_PcLink.Meter;
using Windows.Devices.Bluetooth;
using Windows.Devices.Bluetooth.Advertisement;
using Windows.Devices.Bluetooth.GenericAttributeProfile;
using Windows.Storage.Streams;

namespace TeldaLor.BLE_PcLink.Connection
{
    /// <summary>
    /// PCLink over Bluetooth LE (Windows Runtime). Command frames are written to the meter's
    /// write characteristic; the meter's frames come back as notifications of its notify
    /// characteristic, both found in the first GATT service that offers the two.
    /// A notified frame is told apart by its opcode (byte 1): 0x4A (live SpO2 values), 0x4B (IR
    /// wave) and 0x4C (R wave) are frames the meter pushes on its own and go to rtEvent2,
    /// rtEvent_IRWave and rtEvent_RWave; every other frame is a reply and waits for Receive.
    /// </summary>
    public class BLEConnection : AbstractConnection
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(BLEConnection));

        private const byte LiveValueOpcode = 0x4A, IRWaveOpcode = 0x4B, RWaveOpcode = 0x4C;
        private const int ScanTimeInMs = 2000;

        public class BLE_devices
        {
            public string MAC;
            public string deviceName;
        }

        public delegate void returnEvent(byte[] frame);
        public event returnEvent rtEvent2;
        public event returnEvent rtEvent_IRWave;
        public event returnEvent rtEvent_RWave;

        /// <summary>
        /// True from a successful ConnectMeter until DisconnectMeter or the meter drops the link.
        /// </summary>
        public bool isConnect { get; private set; }

        private BluetoothLEDevice device;
        private GattCharacteristic writeCharacteristic;
        private GattCharacteristic notifyCharacteristic;
        private readonly List<byte> rxBuffer = new List<byte>();

        /// <summary>
        /// Scans for ScanTimeInMs and lists each named device heard once, its MAC as 12 hex digits.
        /// </summary>
        public List<BLE_devices> Find_BLE_Devices()
        {
            List<BLE_devices> found = new List<BLE_devices>();
            BluetoothLEAdvertisementWatcher watcher = new BluetoothLEAdvertisementWatcher();
            // The name comes in the scan response, which only an active scan asks for.
            watcher.ScanningMode = BluetoothLEScanningMode.Active;
            watcher.Received += (sender, args) =>
            {
                string mac = args.BluetoothAddress.ToString("X12");
                string name = args.Advertisement.LocalName;
                lock (found)
                {
                    if (name != "" && !found.Exists(d => d.MAC == mac))
                        found.Add(new BLE_devices { MAC = mac, deviceName = name });
                }
            };
            watcher.Start();
            Thread.Sleep(ScanTimeInMs);
            watcher.Stop();
            lock (found)
                return new List<BLE_devices>(found);
        }

        public override bool ConnectMeter(string MAC)
        {
            DisconnectMeter();
            try
            {
                device = BluetoothLEDevice.FromBluetoothAddressAsync(Convert.ToUInt64(MAC, 16)).AsTask().Result;
                if (device == null)
                    return false;

                GattDeviceServicesResult services = device.GetGattServicesAsync().AsTask().Result;
                if (services.Status == GattCommunicationStatus.Success)
                {
                    foreach (GattDeviceService service in services.Services)
                    {
                        GattCharacteristicsResult result = service.GetCharacteristicsAsync().AsTask().Result;
                        if (result.Status != GattCommunicationStatus.Success)
                            continue;
                        writeCharacteristic = result.Characteristics.FirstOrDefault(c => (c.CharacteristicProperties & (GattCharacteristicProperties.Write | GattCharacteristicProperties.WriteWithoutResponse)) != 0);
                        notifyCharacteristic = result.Characteristics.FirstOrDefault(c => (c.CharacteristicProperties & GattCharacteristicProperties.Notify) != 0);
                        if (writeCharacteristic != null && notifyCharacteristic != null)
                            break;
                    }
                }

                if (writeCharacteristic == null || notifyCharacteristic == null ||
                    notifyCharacteristic.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify).AsTask().Result != GattCommunicationStatus.Success)
                {
                    DisconnectMeter();
                    return false;
                }

                notifyCharacteristic.ValueChanged += Characteristic_ValueChanged;
                device.ConnectionStatusChanged += Device_ConnectionStatusChanged;
                isConnect = true;
                return true;
            }
            catch (Exception ex)
            {
                log.Debug("Connect " + MAC + " failed: " + ex.Message);
                DisconnectMeter();
                return false;
            }
        }

        public override void DisconnectMeter()
        {
            if (notifyCharacteristic != null)
                notifyCharacteristic.ValueChanged -= Characteristic_ValueChanged;
            if (device != null)
            {
                device.ConnectionStatusChanged -= Device_ConnectionStatusChanged;
                device.Dispose();
            }
            device = null;
            writeCharacteristic = null;
            notifyCharacteristic = null;
            isConnect = false;
        }

        /// <summary>
        /// Bytes not yet read are dropped first, so a late reply to an earlier command is never
        /// read as this one's.
        /// </summary>
        public override void Send(byte[] txCmd)
        {
            lock (rxBuffer)
                rxBuffer.Clear();

            DataWriter writer = new DataWriter();
            writer.WriteBytes(txCmd);
            GattWriteOption option = (writeCharacteristic.CharacteristicProperties & GattCharacteristicProperties.WriteWithoutResponse) != 0
                ? GattWriteOption.WriteWithoutResponse : GattWriteOption.WriteWithResponse;
            GattCommunicationStatus status = writeCharacteristic.WriteValueAsync(writer.DetachBuffer(), option).AsTask().Result;
            log.Debug("Tx " + MeterCmdUtil.ConvertToHexString(txCmd) + " " + status);
            if (status != GattCommunicationStatus.Success)
                throw new MeterCommandException("Write failed: " + status);

            Thread.Sleep(TxCommandDelayInMs);
        }

        public override byte[] Receive(int rxCmdLength)
        {
            return Receive(rxCmdLength, RxTimeoutInMs);
        }

        /// <summary>
        /// Waits for rxCmdLength reply bytes; throws a TimeoutException ("Receive timeout") when
        /// they have not all come within rxTimeoutInMS.
        /// </summary>
        public override byte[] Receive(int rxCmdLength, int rxTimeoutInMS)
        {
            DateTime deadline = DateTime.Now.AddMilliseconds(rxTimeoutInMS);
            lock (rxBuffer)
            {
                while (rxBuffer.Count < rxCmdLength)
                {
                    int left = (int)(deadline - DateTime.Now).TotalMilliseconds;
                    if (left <= 0)
                        throw new TimeoutException("Receive timeout: " + rxBuffer.Count + " of " + rxCmdLength + " bytes in " + rxTimeoutInMS + " ms");
                    Monitor.Wait(rxBuffer, left);
                }
                byte[] rxCmd = rxBuffer.GetRange(0, rxCmdLength).ToArray();
                rxBuffer.RemoveRange(0, rxCmdLength);
                log.Debug("Rx " + MeterCmdUtil.ConvertToHexString(rxCmd));
                return rxCmd;
            }
        }

        private void Characteristic_ValueChanged(GattCharacteristic sender, GattValueChangedEventArgs args)
        {
            byte[] frame = new byte[args.CharacteristicValue.Length];
            DataReader.FromBuffer(args.CharacteristicValue).ReadBytes(frame);

            returnEvent pushed = null;
            if (frame.Length > 1)
            {
                switch (frame[1])
                {
                    case LiveValueOpcode: pushed = rtEvent2; break;
                    case IRWaveOpcode: pushed = rtEvent_IRWave; break;
                    case RWaveOpcode: pushed = rtEvent_RWave; break;
                    default:
                        lock (rxBuffer)
                        {
                            rxBuffer.AddRange(frame);
                            Monitor.PulseAll(rxBuffer);
                        }
                        return;
                }
            }
            if (pushed != null)
                pushed(frame);
        }

        private void Device_ConnectionStatusChanged(BluetoothLEDevice sender, object args)
        {
            isConnect = sender.ConnectionStatus == BluetoothConnectionStatus.Connected;
        }
    }
}
