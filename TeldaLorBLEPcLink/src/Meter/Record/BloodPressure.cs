/*
 * Builds a pressure reading either from given values or by decoding eight joined reply bytes.
 * After the packed date, bytes 4 to 7 hold systolic, mean, diastolic and pulse as single bytes,
 * and the spare bits of the minute and hour bytes carry the arrhythmia, heartbeat-status and
 * average flags.
 */
using System;
using log4net;
using TeldaLor.BLE_PcLink.Meter.Record;

namespace TeldaLor.BLE_PcLink.Meter.Record
{
    public class BloodPressure : AbstractRecord
    {

        private static readonly ILog log = LogManager.GetLogger(typeof(BloodPressure));

        private int systolic;
        private int diastolic;
        private int meanPreasure;
        private int pulse;
        private bool isArrhythmia;
        private IHBStatusEnum ihbStatus;
        private bool isAvg;

        /// <summary>
        /// Leaves the raw bytes null.
        /// </summary>
        public BloodPressure(DateTime measureDateTime, int systolic, int diastolic, int meanPreasure, int pulse , Boolean isArrhythmia , IHBStatusEnum ihb , Boolean isAvg)
        {
            this.measureDateTime = measureDateTime;
            this.systolic = systolic;
            this.diastolic = diastolic;
            this.meanPreasure = meanPreasure;
            this.pulse = pulse;
            this.isArrhythmia = isArrhythmia;
            this.ihbStatus = ihb;
            this.isAvg = isAvg;
        }

        public BloodPressure(byte[] rx25Andrx26DataBytes)
        {
            this.recordRawBytes = rx25Andrx26DataBytes;

            int day = rx25Andrx26DataBytes[0] & 0x1f;
            int month = (rx25Andrx26DataBytes[0] >> 5) + ((rx25Andrx26DataBytes[1] & 0x01) << 3);
            int year = (rx25Andrx26DataBytes[1] >> 1) + 2000;

            // The masks keep only the minute and hour bits, because bits 6 and 7 of byte 2 and
            // bits 5 to 7 of byte 3 are flags.
            int minute = rx25Andrx26DataBytes[2] & 0x3f;
            int hour = rx25Andrx26DataBytes[3] & 0x1f;

            this.measureDateTime = new DateTime(year, month, day, hour, minute, 0);

            // Byte 5 holds the mean and byte 6 the diastolic, which is not the field order.
            this.systolic = rx25Andrx26DataBytes[4];
            this.diastolic = rx25Andrx26DataBytes[6];
            this.meanPreasure = rx25Andrx26DataBytes[5];
            this.pulse = rx25Andrx26DataBytes[7];

            // Bit 6 of byte 2 marks arrhythmia; when it is clear the flag stays false.
            if (((rx25Andrx26DataBytes[2] & 0x40) / 0x40) == 0x01)
            {
                this.isArrhythmia = true;
            }

            // Bits 5 and 6 of byte 3 cover all four statuses. For example, a byte 3 of 0xA9 gives
            // hour 9, status 1 (TachycardiaOrBradycardia) and, from bit 7, an average reading.
            switch ((rx25Andrx26DataBytes[3] & 0x60) / 0x20)
            {
                case 0:
                    this.ihbStatus = IHBStatusEnum.Normal;
                    break;
                case 1:
                    this.ihbStatus = IHBStatusEnum.TachycardiaOrBradycardia;
                    break;
                case 2:
                    this.ihbStatus = IHBStatusEnum.VariedHeartRate;
                    break;
                case 3:
                    this.ihbStatus = IHBStatusEnum.AtrailFibrillation;
                    break;
            }

            if (((rx25Andrx26DataBytes[3] & 0x80) / 0x80) == 0x01)
            {
                this.isAvg = true;
            }
        }

        public int Systolic
        {
            get { return systolic; }
        }

        public int Diastolic
        {
            get { return diastolic; }
        }

        public int Pulse
        {
            get { return pulse; }
        }

        public int MeanPreasure
        {
            get { return meanPreasure; }
        }

        public Boolean IsArrhythmia
        {
            get { return isArrhythmia; }
        }

        public Boolean IsAvg
        {
            get { return isAvg; }
        }

        public IHBStatusEnum IHBStatus
        {
            get { return ihbStatus; }
        }

        public override string ToString()
        {
            return "MeasureTime:" + MeasureDateTime + ",Systolic:" + Systolic + ",Diastolic:" + Diastolic + ",MAP:" + MeanPreasure + ",Pulse:" + Pulse + ",Arrhy:" + IsArrhythmia + ",Avg:" + IsAvg + ",IHB:" + ihbStatus + ",RawData:" + MeterCmdUtil.ConvertToHexString(recordRawBytes);
        }
    }
}
