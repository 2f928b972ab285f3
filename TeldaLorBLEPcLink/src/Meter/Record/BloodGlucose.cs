/*
 * Builds a glucose-type reading either from given values or by decoding eight joined reply bytes.
 * Bytes 0 and 1 hold the packed date, bytes 2 and 3 the minute and hour, bytes 4 and 5 the value,
 * byte 6 the ambient value, and byte 7 the code and both parameter fields. MeasuredStatus is never
 * decoded and stays at its default until it is set.
 */
using System;
using log4net;
using TeldaLor.BLE_PcLink.Meter.Record;

namespace TeldaLor.BLE_PcLink.Meter.Record
{
    public class BloodGlucose : AbstractRecord
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(BloodGlucose));

        private int _value;
        private int codeNo;
        private BloodParameter1 _bloodPara1;
        private BloodParameter2 _bloodPara2;
        private int ambient;
        private BloodMeasuredStatus _measuredStatus;

       
        /// <summary>
        /// Leaves the raw bytes null and MeasuredStatus at its default.
        /// </summary>
        public BloodGlucose(DateTime measureDateTime, int mValue, int codeNo, BloodParameter1 mbloodPara1, BloodParameter2 mbloodPara2, int ambient)
        {
            this.measureDateTime = measureDateTime;
            this._value = mValue;
            this.codeNo = codeNo;
            this._bloodPara1 = mbloodPara1;
            this._bloodPara2 = mbloodPara2;
            this.ambient = ambient;
        }

        public BloodGlucose(byte[] rx25Andrx26DataBytes)
        {
            int status = 0;
            this.recordRawBytes = rx25Andrx26DataBytes;

            // Uses the same packed date as the meter's date commands: the day in the low five bits
            // of byte 0, the month split between the top three bits of byte 0 and bit 0 of byte 1,
            // and the year offset in the rest of byte 1.
            int day = rx25Andrx26DataBytes[0] & 0x1f;
            int month = ((rx25Andrx26DataBytes[0] & 0xe0) >> 5) + ((rx25Andrx26DataBytes[1] & 0x01) << 3);
            int year = (rx25Andrx26DataBytes[1] >> 1) + 2000;

            int minute = rx25Andrx26DataBytes[2] & 0x3f;
            int hour = rx25Andrx26DataBytes[3] & 0x1f;

            // The top three bits of byte 3 are read only to pick out an exercise reading below and
            // are not stored.
            status = (rx25Andrx26DataBytes[3] & 0xe0) >> 5;
            
            this.measureDateTime = new DateTime(year, month, day, hour, minute, 0);

            // Little-endian, so bytes 0x78 and 0x00 give 120.
            this._value = rx25Andrx26DataBytes[5] * 256 + rx25Andrx26DataBytes[4];
            this.codeNo = rx25Andrx26DataBytes[7] & 0x3f;
            this.ambient = rx25Andrx26DataBytes[6];

            // Byte 7 is read three ways with overlapping bits: 0x5C gives code 0x5C & 0x3F = 28,
            // parameter1 (0x40 / 0x40) = 1 for AC, and parameter2 0x1C / 4 = 7 for Ketone.
            int parameter1 = (rx25Andrx26DataBytes[7] & 0xc0) / 0x40;
            int parameter2 = (rx25Andrx26DataBytes[7] & 0x3c) / 4;

            switch (parameter1)
            {
                case 0x00:
                    this._bloodPara1 = BloodParameter1.Gen;
                    // A general reading with status 4 is reported as Exercise instead.
                    if (status == 0x04)
                        this._bloodPara1 = BloodParameter1.Exercise;
                    break;
                case 0x01:
                    this._bloodPara1 = BloodParameter1.AC;
                    break;
                case 0x02:
                    this._bloodPara1 = BloodParameter1.PC;
                    break;
                case 0x03:
                    this._bloodPara1 = BloodParameter1.QC;
                    break;
                default:
                    this._bloodPara1 = BloodParameter1.QC;
                    break;
            }

            // Values with no case leave BloodPara2 at the enum's default value.
            switch (parameter2)
            {
                case 0x00:
                    this._bloodPara2 = BloodParameter2.Glucose;
                    break;
                case 0x06:
                    this._bloodPara2 = BloodParameter2.HCT;
                    break;
                case 0x07:
                    this._bloodPara2 = BloodParameter2.Ketone;
                    break;
                case 0x08:
                    this._bloodPara2 = BloodParameter2.UA;
                    break;
                case 0x09:
                    this._bloodPara2 = BloodParameter2.CHOL;
                    break;
                case 0x0B:
                    this._bloodPara2 = BloodParameter2.HB;
                    break;
                case 0x0C:
                    this._bloodPara2 = BloodParameter2.Lactate;
                    break;
            }
        }

        public int Value
        {
            get { return _value; }
        }
        public BloodParameter1 BloodPara1
        {
            get { return _bloodPara1; }
        }
        public BloodParameter2 BloodPara2
        {
            get { return _bloodPara2; }
        }

        public int CodeNo
        {
            get { return codeNo; }
        }

        public int Ambient
        {
            get { return ambient; }
        }

        public BloodMeasuredStatus MeasuredStatus
        {
            get { return _measuredStatus; }
            set
            {
                _measuredStatus = value;
            }
        }
       
        public override string ToString()
        {
            return "MeasureTime:" + MeasureDateTime + ",Glucose:" + Value + ",CodeNo:" + CodeNo + ",BloodPara1:" + _bloodPara1 + ",BloodPara2:" + _bloodPara2 + ",Status:" + _measuredStatus + ",Ambient:" + Ambient + ",RawData:" + MeterCmdUtil.ConvertToHexString(recordRawBytes);
        }
    }
}
