/*
 * Byte-backed enum whose members take values 0 to 4 in declaration order.
 */
namespace TeldaLor.BLE_PcLink.Meter.Record
{
    public enum BloodParameter1 : byte
    {
        Gen,
        AC,
        PC,
        QC,
        Exercise
    }
}
