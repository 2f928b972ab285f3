/*
 * Decodes the 8 payload bytes that GenBgmAndBpmMeter joins from its 0x25 and 0x26 replies into a
 * glucose record with date, value, code number, ambient byte and meal flag. The byte constructor
 * unpacks each field, then sets the status from the value. The field constructor skips decoding
 * and leaves raw bytes and status unset.
 */
using System;
using log4net;
using TeldaLor.BLE_PcLink.Meter.Record;

namespace TeldaLor.BLE_PcLink.Meter.Record
{
    /// <summary>
    /// Glucose record for combined meters. Its status is derived from the value instead of the
    /// status bits.
    /// </summary>
    public class BloodGlucose2in1 : AbstractRecord
    {
        /// <summary>
        /// The logger is registered under BloodGlucose, so its output appears under that name.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(BloodGlucose));

        private int glucose;
        private int codeNo;
        private BloodParameter1 _bloodPara1;
        private BloodParameter2 _bloodPara2;
        private int ambient;
        private BloodMeasuredStatus _measuredStatus;
        /// <summary>
        /// Readings from 20 to 600 inclusive count as Normal, lower as Low and higher as High.
        /// </summary>
        private int _SpecGlucoseLow = 20; 
        private int _SpecGlucoseHigh = 600;

        /// <summary>
        /// Status keeps its default enum value here unless it is assigned later through
        /// MeasuredStatus, and recordRawBytes stays null.
        /// </summary>
        public BloodGlucose2in1(DateTime measureDateTime, int glucose, int codeNo, BloodParameter1 mBloodPara1, BloodParameter2 mBloodPara2, int ambient)
        {
            this.measureDateTime = measureDateTime;
            this.glucose = glucose;
            this.codeNo = codeNo;
            this._bloodPara1 = mBloodPara1;
            this._bloodPara2 = mBloodPara2;
            this.ambient = ambient;
        }

        public BloodGlucose2in1(byte[] rx25Andrx26DataBytes)
        {
            this.recordRawBytes = rx25Andrx26DataBytes;

            int day = rx25Andrx26DataBytes[0] & 0x1f;
            // The month spans two bytes. For example, 0x2A,0x31 gives day 10, month 1 + 8 = 9 and
            // year 24 + 2000 = 2024.
            int month = ((rx25Andrx26DataBytes[0] & 0xe0) >> 5) + ((rx25Andrx26DataBytes[1] & 0x01) << 3);
            int year = (rx25Andrx26DataBytes[1] >> 1) + 2000;

            // The 6-bit mask drops bit 7, which GenBgmAndBpmMeter checks to tell glucose records
            // from pressure ones. Seconds are fixed at 0, and an out-of-range field makes the
            // DateTime constructor throw.
            int minute = rx25Andrx26DataBytes[2] & 0x3f;
            int hour = rx25Andrx26DataBytes[3] & 0x1f;

            this.measureDateTime = new DateTime(year, month, day, hour, minute, 0);

            // Little-endian 16 bits. For example, 0x78,0x00 gives 120.
            this.glucose = rx25Andrx26DataBytes[5] * 256 + rx25Andrx26DataBytes[4];
            // Byte 7 holds two fields: the low six bits are the code number, and the top two bits
            // select BloodParameter1.
            this.codeNo = rx25Andrx26DataBytes[7] & 0x3f;
            this.ambient = rx25Andrx26DataBytes[6];

            // Masking and dividing by 0x40 yields 0 to 3. For example, 0x85 gives 2, so PC, with
            // code number 5.
            switch ((rx25Andrx26DataBytes[7] & 0xc0) / 0x40)
            {
                case 0x00:
                    this._bloodPara1 = BloodParameter1.Gen;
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
                    this._bloodPara1 = BloodParameter1.Gen;
                    break;
	        }

            // Always glucose, because this meter's records carry no parameter2.
            this._bloodPara2 = BloodParameter2.Glucose;

            // 0xFFFF is treated as the no-reading marker before the range checks run.
            if (glucose == 0xFFFF)
                this._measuredStatus = BloodMeasuredStatus.Invalid;
            else if (glucose >= _SpecGlucoseLow && glucose <= _SpecGlucoseHigh) 
                this._measuredStatus = BloodMeasuredStatus.Normal;
            else if (glucose < _SpecGlucoseLow) 
                this._measuredStatus = BloodMeasuredStatus.Low;
            else if (glucose > _SpecGlucoseHigh) 
                this._measuredStatus = BloodMeasuredStatus.High;
            else
                this._measuredStatus = BloodMeasuredStatus.Invalid;
        }

        public int Glucose
        {
            get { return glucose; }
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
            get { return codeNo;  }
        }

        public int Ambient
        {
            get { return ambient;  }
        }

        public BloodMeasuredStatus MeasuredStatus
        {
            get { return _measuredStatus; }
            // Lets a caller replace the status that the byte constructor derived from the value.
            set
            {
                _measuredStatus = value;
            }
        }

        public override string ToString()
        {
            // MeasuredStatus is not included. For a record built from fields, the raw data prints
            // as "null".
            return "MeasureTime:" + MeasureDateTime + ",Glucose:" + Glucose + ",CodeNo:" + CodeNo + ",BloodPara1:" + _bloodPara1 + ",BloodPara2:" + _bloodPara2 + ",Ambient:" + Ambient + ",RawData:" + MeterCmdUtil.ConvertToHexString(recordRawBytes);
        }
    }
}
