   
namespace TeldaLor.BLE_PcLink.Meter.Record
{
    /// <summary>
    /// blood measured status
    /// </summary>
    public enum BloodMeasuredStatus
    {
        /// <summary>
        /// Invalid is -1, so it sits outside the non-negative range of the other statuses.
        /// </summary>
        Normal = 0,
        Invalid = -1,
        Low = 1,
        High = 2,
        UnDefine = 3
    }
}
