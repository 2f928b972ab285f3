// Stand-in of the Windows Runtime (Windows.Devices.Bluetooth, Windows.Storage.Streams) for Mono:
// just the members that BLEConnection calls. Behind it the radio is StandInRadio, which holds the
// stand-in meters of the meters file (see StandInMeter.cs).
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using StandIn;
using Windows.Devices.Bluetooth.GenericAttributeProfile;
using Windows.Foundation;
using Windows.Storage.Streams;

namespace Windows.Foundation
{
    /// <summary>
    /// The interface is empty in this stub, unlike the Windows Runtime one, which has Status,
    /// Completed and GetResults, so here a result can only be reached through AsTask.
    /// </summary>
    public interface IAsyncOperation<TResult>
    {
    }

    public delegate void TypedEventHandler<TSender, TResult>(TSender sender, TResult args);

    internal class StandInOperation<TResult> : IAsyncOperation<TResult>
    {
        internal readonly Task<TResult> Task;

        internal StandInOperation(Func<TResult> work)
        {
            Task = System.Threading.Tasks.Task.Run(work);
        }
    }
}

namespace System
{
    public static class WindowsRuntimeSystemExtensions
    {
        public static Task<TResult> AsTask<TResult>(this IAsyncOperation<TResult> source)
        {
            // This AsTask accepts only operations built by this stub and throws
            // InvalidCastException for any other IAsyncOperation, whereas the real extension
            // adapts any operation.
            return ((StandInOperation<TResult>)source).Task;
        }
    }
}

namespace Windows.Storage.Streams
{
    public interface IBuffer
    {
        uint Length { get; }
    }

    internal class StandInBuffer : IBuffer
    {
        internal readonly byte[] Bytes;

        internal StandInBuffer(byte[] bytes)
        {
            Bytes = bytes;
        }

        public uint Length
        {
            get { return (uint)Bytes.Length; }
        }
    }

    public sealed class DataWriter
    {
        private readonly List<byte> bytes = new List<byte>();

        public void WriteBytes(byte[] value)
        {
            bytes.AddRange(value);
        }

        public IBuffer DetachBuffer()
        {
            IBuffer buffer = new StandInBuffer(bytes.ToArray());
            bytes.Clear();
            return buffer;
        }
    }

    public sealed class DataReader
    {
        private readonly byte[] bytes;
        private int position;

        private DataReader(IBuffer buffer)
        {
            bytes = ((StandInBuffer)buffer).Bytes;
        }

        public static DataReader FromBuffer(IBuffer buffer)
        {
            return new DataReader(buffer);
        }

        public void ReadBytes(byte[] value)
        {
            Array.Copy(bytes, position, value, 0, value.Length);
            position += value.Length;
        }
    }
}

namespace Windows.Devices.Bluetooth
{
    public enum BluetoothConnectionStatus
    {
        Disconnected,
        Connected
    }

    /// <summary>
    /// A link to one stand-in meter; it holds one GATT service with a write and a notify
    /// characteristic.
    /// </summary>
    public sealed class BluetoothLEDevice : IDisposable
    {
        private readonly StandInMeter meter;
        internal readonly GattCharacteristic WriteCharacteristic;
        internal readonly GattCharacteristic NotifyCharacteristic;

        private BluetoothLEDevice(StandInMeter meter)
        {
            this.meter = meter;
            WriteCharacteristic = new GattCharacteristic(this, GattCharacteristicProperties.Write | GattCharacteristicProperties.WriteWithoutResponse);
            NotifyCharacteristic = new GattCharacteristic(this, GattCharacteristicProperties.Notify);
        }

        public BluetoothConnectionStatus ConnectionStatus { get; private set; }

        /// <summary>
        /// In this stub the event is raised only when the meter drops the link, not when
        /// GetGattServicesAsync connects or Dispose disconnects, unlike Windows, which raises it on
        /// each change of ConnectionStatus.
        /// </summary>
        public event TypedEventHandler<BluetoothLEDevice, object> ConnectionStatusChanged;

        /// <summary>
        /// Null when no meter with that address is in range.
        /// </summary>
        public static IAsyncOperation<BluetoothLEDevice> FromBluetoothAddressAsync(ulong bluetoothAddress)
        {
            return new StandInOperation<BluetoothLEDevice>(() =>
            {
                StandInMeter meter = StandInRadio.Find(bluetoothAddress);
                return meter == null ? null : new BluetoothLEDevice(meter);
            });
        }

        public IAsyncOperation<GattDeviceServicesResult> GetGattServicesAsync()
        {
            return new StandInOperation<GattDeviceServicesResult>(() =>
            {
                if (ConnectionStatus == BluetoothConnectionStatus.Disconnected && meter.Link(this))
                    ConnectionStatus = BluetoothConnectionStatus.Connected;
                return ConnectionStatus == BluetoothConnectionStatus.Connected
                    ? new GattDeviceServicesResult(GattCommunicationStatus.Success, new[] { new GattDeviceService(this) })
                    : new GattDeviceServicesResult(GattCommunicationStatus.Unreachable, null);
            });
        }

        internal GattCommunicationStatus Write(byte[] frame)
        {
            if (ConnectionStatus != BluetoothConnectionStatus.Connected)
                return GattCommunicationStatus.Unreachable;
            meter.Handle(frame);
            return GattCommunicationStatus.Success;
        }

        /// <summary>
        /// Called by the meter when it drops the link.
        /// </summary>
        internal void Dropped()
        {
            ConnectionStatus = BluetoothConnectionStatus.Disconnected;
            ConnectionStatusChanged?.Invoke(this, null);
        }

        public void Dispose()
        {
            if (ConnectionStatus == BluetoothConnectionStatus.Connected)
                meter.Unlink(this);
            ConnectionStatus = BluetoothConnectionStatus.Disconnected;
        }
    }
}

namespace Windows.Devices.Bluetooth.Advertisement
{
    public enum BluetoothLEScanningMode
    {
        Passive,
        Active
    }

    public sealed class BluetoothLEAdvertisement
    {
        public string LocalName { get; internal set; }
    }

    public sealed class BluetoothLEAdvertisementReceivedEventArgs
    {
        public ulong BluetoothAddress { get; internal set; }
        public BluetoothLEAdvertisement Advertisement { get; internal set; }
    }

    /// <summary>
    /// On Start, each stand-in meter that advertises is heard once.
    /// </summary>
    public sealed class BluetoothLEAdvertisementWatcher
    {
        public BluetoothLEScanningMode ScanningMode { get; set; }

        public event TypedEventHandler<BluetoothLEAdvertisementWatcher, BluetoothLEAdvertisementReceivedEventArgs> Received;

        public void Start()
        {
            // Each advertising meter is reported once, synchronously on the calling thread, before
            // Start returns, whereas the real watcher raises Received later, on other threads,
            // each time an advertisement arrives.
            foreach (StandInMeter meter in StandInRadio.Advertising())
            {
                Received?.Invoke(this, new BluetoothLEAdvertisementReceivedEventArgs
                {
                    BluetoothAddress = meter.Address,
                    // A passive scan gets no scan response, and so no name.
                    Advertisement = new BluetoothLEAdvertisement { LocalName = ScanningMode == BluetoothLEScanningMode.Active ? meter.Name : "" }
                });
            }
        }

        /// <summary>
        /// Stop does nothing in this stub because Start has already delivered every report, whereas
        /// the real Stop ends the scan and raises Stopped.
        /// </summary>
        public void Stop()
        {
        }
    }
}

namespace Windows.Devices.Bluetooth.GenericAttributeProfile
{
    public enum GattCommunicationStatus
    {
        Success,
        Unreachable
    }

    [Flags]
    public enum GattCharacteristicProperties : uint
    {
        WriteWithoutResponse = 4,
        Write = 8,
        Notify = 16
    }

    public enum GattWriteOption
    {
        WriteWithResponse,
        WriteWithoutResponse
    }

    public enum GattClientCharacteristicConfigurationDescriptorValue
    {
        None,
        Notify
    }

    public sealed class GattDeviceServicesResult
    {
        internal GattDeviceServicesResult(GattCommunicationStatus status, IReadOnlyList<GattDeviceService> services)
        {
            Status = status;
            Services = services;
        }

        public GattCommunicationStatus Status { get; private set; }
        public IReadOnlyList<GattDeviceService> Services { get; private set; }
    }

    public sealed class GattCharacteristicsResult
    {
        internal GattCharacteristicsResult(IReadOnlyList<GattCharacteristic> characteristics)
        {
            Characteristics = characteristics;
        }

        /// <summary>
        /// Status is fixed at Success here, whereas the real result reports the actual outcome of
        /// the request.
        /// </summary>
        public GattCommunicationStatus Status { get { return GattCommunicationStatus.Success; } }
        public IReadOnlyList<GattCharacteristic> Characteristics { get; private set; }
    }

    public sealed class GattDeviceService
    {
        private readonly Bluetooth.BluetoothLEDevice device;

        internal GattDeviceService(Bluetooth.BluetoothLEDevice device)
        {
            this.device = device;
        }

        public IAsyncOperation<GattCharacteristicsResult> GetCharacteristicsAsync()
        {
            return new StandInOperation<GattCharacteristicsResult>(() =>
                new GattCharacteristicsResult(new[] { device.WriteCharacteristic, device.NotifyCharacteristic }));
        }
    }

    public sealed class GattValueChangedEventArgs
    {
        public IBuffer CharacteristicValue { get; internal set; }
    }

    public sealed class GattCharacteristic
    {
        private readonly Bluetooth.BluetoothLEDevice device;
        private bool notifying;

        internal GattCharacteristic(Bluetooth.BluetoothLEDevice device, GattCharacteristicProperties properties)
        {
            this.device = device;
            CharacteristicProperties = properties;
        }

        public GattCharacteristicProperties CharacteristicProperties { get; private set; }

        public event TypedEventHandler<GattCharacteristic, GattValueChangedEventArgs> ValueChanged;

        public IAsyncOperation<GattCommunicationStatus> WriteValueAsync(IBuffer value, GattWriteOption writeOption)
        {
            // writeOption is ignored here, whereas the real call uses it to choose between a write
            // with a response and a write without one.
            return new StandInOperation<GattCommunicationStatus>(() => device.Write(((StandInBuffer)value).Bytes));
        }

        public IAsyncOperation<GattCommunicationStatus> WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue clientCharacteristicConfigurationDescriptorValue)
        {
            return new StandInOperation<GattCommunicationStatus>(() =>
            {
                notifying = clientCharacteristicConfigurationDescriptorValue == GattClientCharacteristicConfigurationDescriptorValue.Notify;
                return GattCommunicationStatus.Success;
            });
        }

        /// <summary>
        /// Called by the meter to send a frame; it arrives only while notifications are on.
        /// </summary>
        internal void Notify(byte[] frame)
        {
            if (notifying)
                ValueChanged?.Invoke(this, new GattValueChangedEventArgs { CharacteristicValue = new StandInBuffer(frame) });
        }
    }
}
