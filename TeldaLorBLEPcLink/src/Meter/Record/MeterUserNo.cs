/*
 * CurrentUser is 0, so User1 through User4 map to 1 through 4.
 */
namespace TeldaLor.BLE_PcLink.Meter.Record
{
    /// <summary>
    /// 血糖機量測記錄使用者編號
    /// </summary>
    public enum MeterUserNo
    {
        CurrentUser,
        User1,
        User2,
        User3,
        User4
    }
}
