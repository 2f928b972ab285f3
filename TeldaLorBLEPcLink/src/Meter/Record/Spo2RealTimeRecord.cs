/*
 * Immutable Spo2Value and Pulse pair returned by GenSPO2Meter.GetRealTimeRecord; both are set only
 * in the constructor and exposed read-only.
 */
namespace TeldaLor.BLE_PcLink.Meter.Record
{
    /// <summary>
    /// spo2 record
    /// </summary>
    public class Spo2RealTimeRecord
    {

        private int spo2Value;
        public int Spo2Value
        {
            get { return spo2Value; }
        }

        private int pulse;
        public int Pulse
        {
            get { return pulse; }
        }

        public Spo2RealTimeRecord(int spo2Value, int pulse)
        {

            this.spo2Value = spo2Value;
            this.pulse = pulse;

        }
    }

}
