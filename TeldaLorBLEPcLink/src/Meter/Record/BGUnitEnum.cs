/*
 * Enum of two units, mgDL (0) and mmolL (1); the trailing comma adds no member.
 */
namespace TeldaLor.BLE_PcLink.Meter.Record
{
    public enum BGUnitEnum
    {
        mgDL,
        mmolL,
    }
}
