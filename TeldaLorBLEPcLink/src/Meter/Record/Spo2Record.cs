/*
 * Decodes an eight-byte SpO2 record. Bytes 0-3 pack the date and time, bytes 4-5 the SpO2 value
 * low byte first, and byte 7 the pulse; byte 6 is not read.
 */
using System;

namespace TeldaLor.BLE_PcLink.Meter.Record
{
    /// <summary>
    /// SPO2 Member
    /// </summary>
    public class Spo2Record : AbstractRecord
    {
        /// <summary>
        /// Spo2 value
        /// </summary>
        int spo2Value;
        public int Spo2Value
        {
            get { return spo2Value; }
        }

        /// <summary>
        /// pulse
        /// </summary>
        int pulse;
        public int Pulse
        {
            get { return pulse; }
        }

        public Spo2Record(byte[] DataBytes)
        {
            recordRawBytes = DataBytes;

            // Day is the low five bits of byte 0, and month joins byte 0's top three bits with bit
            // 0 of byte 1 as a fourth bit. For example, a byte 0 of 0x4F gives day 15 and month 2,
            // plus 8 when byte 1 is odd. Year is byte 1 shifted right once, plus 2000.
            int day = DataBytes[0] & 0x1F;
            int month = (DataBytes[0] >> 5) + ((DataBytes[1] & 0x01) << 3);
            int year = (DataBytes[1] >> 1) + 2000;

            int minute = DataBytes[2] & 0x3F;
            int hour = DataBytes[3] & 0x1F;
            // Seconds are always 0. An out-of-range day, month, hour or minute makes the DateTime
            // constructor throw.
            this.measureDateTime = new DateTime(year, month, day, hour, minute, 0);

            // Example: bytes 4 and 5 of 0x62 and 0x00 give 98.
            this.spo2Value = DataBytes[5] * 256 + DataBytes[4];
            this.pulse = DataBytes[7];
        }

        /// <summary>
        /// Converts Spo2Record to string
        /// </summary>
        /// <returns>string of this record</returns>
        public override string ToString()
        {
            return "MeasureTime:" + MeasureDateTime + ",SPO2:" + Spo2Value + ",Pulse:" + Pulse + ",RawData:"
                + MeterCmdUtil.ConvertToHexString(recordRawBytes);
        }
    }
}
