/*
 * Parses one pushed frame into a status, a Spo2Value and a Pulse. GenSPO2Meter builds one for each
 * checksum-valid frame and raises it through SPO2RealtimeDataEvent. The frame length is never
 * checked, so fewer than five bytes throws.
 */
using System;

namespace TeldaLor.BLE_PcLink.Meter.Record
{
    //上傳SPO2即時資料(Unit->PC)

    public class Spo2Monitor
    {
        public enum MeasureStatus
        {
            Normal,
            finger_off,
            NA
         };

        private MeasureStatus measure;
        public MeasureStatus MeasureType
        {
            get { return measure; }
        }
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

        public Spo2Monitor(byte[] DataBytes)
        {

             // Byte 3 maps 0x30 to Normal and 0x10 to finger_off; any other value gives NA.
             if (DataBytes[3] == 0x30)
                measure= MeasureStatus.Normal;
            else if (DataBytes[3] == 0x10)
                measure= MeasureStatus.finger_off;
             else
                measure = MeasureStatus.NA;

             spo2Value = DataBytes[2];
             pulse = DataBytes[4];

        }

    }
}
