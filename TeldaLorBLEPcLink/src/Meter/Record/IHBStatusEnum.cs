// ReSharper disable InconsistentNaming
   
namespace TeldaLor.BLE_PcLink.Meter.Record
{
    /// <summary>
    /// IHB status type
    /// </summary>
    public enum IHBStatusEnum
    {
        /// <summary>
        /// Normal
        /// </summary>
        Normal,
        /// <summary>
        /// Heart rate has over setting threshold or less than setting threshold
        /// </summary>
        TachycardiaOrBradycardia,
        /// <summary>
        ///Heart rate fluctuating discomfort
        /// </summary>
        VariedHeartRate,
        /// <summary>
        /// Heart rate momentary fluctuating discomfort
        /// </summary>
        AtrailFibrillation
    }
}
