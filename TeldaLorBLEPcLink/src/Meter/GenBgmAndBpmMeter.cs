/*
 * Reads one stored record from a meter that keeps glucose and pressure readings in a single list.
 * GetRecord sends commands 0x25 and 0x26 for the same index and user, joins bytes 2 to 5 of both
 * replies into eight bytes, and lets one flag bit choose the record type.
 */
using System;
using TeldaLor.BLE_PcLink.Connection;
using TeldaLor.BLE_PcLink.Exceptions;
using TeldaLor.BLE_PcLink.Meter.Record;

namespace TeldaLor.BLE_PcLink.Meter
{
    public class GenBgmAndBpmMeter : AbstractMeter
    {
        public GenBgmAndBpmMeter(AbstractConnection connection) : base(connection)
        {
        }

        public GenBgmAndBpmMeter(AbstractConnection connection, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes) : base(connection, txCommandDelayInMs, rxTimeoutInMS, retryTimes)
        {
        }

        public override AbstractRecord GetRecord(Int32 recIndex, MeterUserNo userNo)
        {
            Int32 lowByte = 0;
            Int32 hiByte = 0;

            // Splits the index little-endian, so 300 gives low byte 0x2C and high byte 0x01;
            // indexes up to 255 leave the high byte 0.
            if (recIndex > 255)
            {
                lowByte = recIndex & 0x000000ff;
                hiByte = recIndex >> 8;
            }
            else
            {
                lowByte = recIndex;
            }

            if (IsSingleUserMeter())
            {
                userNo = MeterUserNo.CurrentUser;
            }

            // Here the user number goes in byte 5, not in byte 2 as in GetRecordAmount.
            byte[] rx25Cmd = connection.SendAndReceive(new byte[] { 0x51, 0x25, (byte)lowByte, (byte)hiByte, 0, (byte)userNo, 0xa3 }, 8);
            byte[] rx26Cmd = connection.SendAndReceive(new byte[] { 0x51, 0x26, (byte)lowByte, (byte)hiByte, 0, (byte)userNo, 0xa3 }, 8);

            byte[] combineRx25Rx26 = new byte[8];
            combineRx25Rx26[0] = rx25Cmd[2];
            combineRx25Rx26[1] = rx25Cmd[3];
            combineRx25Rx26[2] = rx25Cmd[4];
            combineRx25Rx26[3] = rx25Cmd[5];
            combineRx25Rx26[4] = rx26Cmd[2];
            combineRx25Rx26[5] = rx26Cmd[3];
            combineRx25Rx26[6] = rx26Cmd[4];
            combineRx25Rx26[7] = rx26Cmd[5];
            
            // Bit 7 of the joined byte 2, which is byte 4 of the 0x25 reply, selects glucose when
            // clear and pressure when set.
            if (((combineRx25Rx26[2] & 0x80) / 0x80) == 0)
            {
                return new BloodGlucose2in1(combineRx25Rx26);
            }
            else
            {
                return new BloodPressure(combineRx25Rx26);
            }
        }
    }
}
