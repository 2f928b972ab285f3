/*
 * Public enum of five meter kinds, numbered 0 to 4 in declaration order.
 */
namespace TeldaLor.BLE_PcLink.Meter
{
    public enum MeterType
    {
        BGandBP,
        BG,
        BP,
        IRT,
        SPO2
    }
}
