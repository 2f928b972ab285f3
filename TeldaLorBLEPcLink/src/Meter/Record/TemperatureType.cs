// ReSharper disable InconsistentNaming

namespace TeldaLor.BLE_PcLink.Meter.Record
{
    /// <summary>
    /// Explicit values 0 to 5 pin each member's number even if members are reordered.
    /// </summary>
    public enum TemperatureType
    {
        Ear = 0,
        Forehead = 1,
        Rectal = 2,
        Armpit = 3,
        ObjectSurface = 4,
        Room = 5,
    }
}
