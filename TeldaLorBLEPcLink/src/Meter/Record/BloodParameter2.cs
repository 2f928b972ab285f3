/*
 * Explicit values with gaps: Glucose is 0, and the others run from 0x06 to 0x0C, skipping 0x0A.
 */
namespace TeldaLor.BLE_PcLink.Meter.Record
{
   public enum BloodParameter2
    {
        Glucose=0,
        HCT = 0x06,
        Ketone=0x07,
        UA = 0x08,
        CHOL = 0x09,
        HB = 0x0B,
        Lactate=0x0C
    }
}
