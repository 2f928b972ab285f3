namespace TeldaLor.BLE_PcLink.Meter.Record
{
    /// <summary>
    /// Hour format type.
    /// </summary>
    public enum TimeExpEnum
    {
        /// <summary>
        /// 24 hour format
        /// </summary>
        Exp24=0,
        /// <summary>
        /// 12 hour format
        /// </summary>
        Exp12=1
    }
}
