/*
 * Holds firmware details exactly as the caller passes them: date parts as strings and two revision
 * numbers, read-only after construction; GetFirmwareInfo passes zero-padded date text.
 */
namespace TeldaLor.BLE_PcLink.Meter.Record
{
    public class FirmwareInfo
    {
        private int firmwareRev;
        private int maskRev;
        private string year;
        private string month;
        private string day;

        /// <summary>
        /// The mask revision comes before the firmware revision here, and both are ints, so swapped
        /// arguments still compile.
        /// </summary>
        public FirmwareInfo(string year, string month, string day , int maskRev , int firmwareRev)
        {
            this.year = year;
            this.month = month;
            this.day = day;
            this.maskRev = maskRev;
            this.firmwareRev = firmwareRev;
        }

        public string Year
        {
            get { return year; }
        }

        public string Month
        {
            get { return month; }
        }

        public string Day
        {
            get { return day; }
        }

        public int MaskRev
        {
            get { return maskRev; }
        }

        public int FirmwareRev
        {
            get { return firmwareRev; }
        }
    }
}
