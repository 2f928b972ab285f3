   
/*
 * Explicit values do not follow declaration order; Ear and Forhead are 0x3C and 0x3D.
 */
namespace TeldaLor.BLE_PcLink.Meter.Record
{
    /// <summary>
    /// measurement type
    /// </summary>
    public enum MeasurementType
    {
        BG=0x01,
        BP=0x02,
        Ear=0x3C,
        Forhead=0x3D,
        SPO2=0x07,
        BW=0x08
    }
}
