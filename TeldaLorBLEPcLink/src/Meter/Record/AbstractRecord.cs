/*
 * Base class for decoded readings. Subclasses fill in the raw reply bytes and the measurement
 * time, and ToString prints both, showing "null" when no raw bytes were set.
 */
using System;

namespace TeldaLor.BLE_PcLink.Meter.Record
{
    public abstract class AbstractRecord
    {
        protected byte[] recordRawBytes;
        protected DateTime measureDateTime;

        public DateTime MeasureDateTime
        {
            get { return measureDateTime; }
        }

        public byte[] RecordRawBytes
        {
            get { return recordRawBytes; }
        }

        public override string ToString()
        {
            return "MeasureTime:" + MeasureDateTime + ",RawData:" + MeterCmdUtil.ConvertToHexString(recordRawBytes);
        }
    }
}
