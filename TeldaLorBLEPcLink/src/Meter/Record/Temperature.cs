/*
 * Holds one thermometer reading: object temperature, ambient temperature, measurement site and
 * time. It is built either from ready values or from the eight record bytes assembled by
 * GenIrtMeter. Those bytes share Spo2Record's date layout, and spare bits in bytes 2 and 3 select
 * the site.
 */
using System;
using log4net;

namespace TeldaLor.BLE_PcLink.Meter.Record
{
    /// <summary>
    /// Temperature
    /// </summary>
    public class Temperature : AbstractRecord
    {
        /// <summary>
        /// Log for this class
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(Temperature));

        private decimal objectTemperature;
        /// <summary>
        /// Temperature
        /// </summary>
        public decimal ObjectTemperature
        {
            get { return objectTemperature; }
        }

        private decimal ambientTemperature;
        /// <summary>
        /// Ambient temperature
        /// </summary>
        public decimal AmbientTemperature
        {
            get { return ambientTemperature; }
        }

        private TemperatureType objectType;
        /// <summary>
        /// Measure type
        /// </summary>
        public TemperatureType ObjectType
        {
            get { return objectType; }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="measureDateTime">datetime</param>
        /// <param name="objectTemperature">temperature</param>
        /// <param name="ambientTemperature">ambient temperature</param>
        /// <param name="objectType">measure type</param>
        public Temperature(DateTime measureDateTime, decimal objectTemperature, decimal ambientTemperature, TemperatureType objectType)
        {
            this.measureDateTime = measureDateTime;
            this.objectTemperature = objectTemperature;
            this.ambientTemperature = ambientTemperature;
            this.objectType = objectType;
        }

        /// <summary>
        /// Normal temperature record
        /// </summary>
        /// <param name="rx25Andrx26DataBytes">raw data bytes</param>
        public Temperature(byte[] rx25Andrx26DataBytes)
        {
            recordRawBytes = rx25Andrx26DataBytes;

            // Same date and time layout as Spo2Record, so a day, month, hour or minute out of
            // range makes DateTime throw.
            int day = rx25Andrx26DataBytes[0] & 0x1F;
            int month = (rx25Andrx26DataBytes[0] >> 5) + ((rx25Andrx26DataBytes[1] & 0x01) << 3);
            int year = (rx25Andrx26DataBytes[1] >> 1) + 2000;
            int minute = rx25Andrx26DataBytes[2] & 0x3F;
            int hour = rx25Andrx26DataBytes[3] & 0x1F;
            this.measureDateTime = new DateTime(year, month, day, hour, minute, 0);

            // Both temperatures are 16-bit, low byte first, in tenths. Bytes 4 and 5 of 0x71 and
            // 0x01 give 369 / 10 = 36.9, and the decimal cast before dividing keeps the fraction.
            this.objectTemperature = (decimal)(rx25Andrx26DataBytes[5] * 256 + rx25Andrx26DataBytes[4]) / 10;
            this.ambientTemperature = (decimal)(rx25Andrx26DataBytes[7] * 256 + rx25Andrx26DataBytes[6]) / 10;
            int hourFormat_Forehead_Mouth_Underarms_Ear_Anus = (rx25Andrx26DataBytes[3] & 0x20) / 32; //1: 24Hour, 0: AM/PM
            int bit7bit6 = (rx25Andrx26DataBytes[2] & 0xC0) / 64;//== bit7<<1+bit6
            // Bit 5 of byte 3 weighs 4 and bits 7-6 of byte 2 add 0-3, giving a code from 0 to 7.
            // For example, bit 5 set with a byte 2 of 0x40 gives 4 + 1 = 5, Room.
            switch (hourFormat_Forehead_Mouth_Underarms_Ear_Anus * 4 + bit7bit6)
            {
                case 0:
                    objectType = TemperatureType.Ear;
                    break;
                case 1:
                    objectType = TemperatureType.Forehead;
                    break;
                case 2:
                    objectType = TemperatureType.Rectal;
                    break;
                case 3:
                    objectType = TemperatureType.Armpit;
                    break;
                case 4:
                    objectType = TemperatureType.ObjectSurface;
                    break;
                case 5:
                    objectType = TemperatureType.Room;
                    break;
                // Codes 6 and 7 have no site of their own and fall back to Ear, the same as code
                // 0.
                default:
                    objectType = TemperatureType.Ear;
                    break;
            }
            return;
        }

        /// <summary>
        /// Converts The Temperature to string
        /// </summary>
        /// <returns>string of this record</returns>
        public override string ToString()
        {
            return "MeasureTime:" + MeasureDateTime + ",ObjectTemperature:" + ObjectTemperature
                + ",AmbientTemperature:" + AmbientTemperature + ",ObjectType:" + ObjectType
                + ",RawData:" + MeterCmdUtil.ConvertToHexString(recordRawBytes);
        }
    }
}
