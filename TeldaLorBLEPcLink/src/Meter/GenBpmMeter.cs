/*
 * Reads blood-pressure records and overrides only GetRecord of AbstractMeter. Each record takes
 * two commands, 0x25 and 0x26, with the same index and user. Bytes 2-5 of each reply are joined
 * into the eight bytes that BloodPressure decodes.
 */
using System;
using System.Linq;
using TeldaLor.BLE_PcLink.Connection;
using TeldaLor.BLE_PcLink.Meter.Record;

namespace TeldaLor.BLE_PcLink.Meter
{
    public class GenBpmMeter : AbstractMeter
    {
        public GenBpmMeter(AbstractConnection connection)
            : base(connection)
        {
        }

        public GenBpmMeter(AbstractConnection connection, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes)
            : base(connection, txCommandDelayInMs, rxTimeoutInMS, retryTimes)
        {
        }

        /// <summary>
        /// Get record with index and administer
        /// </summary>
        /// <param name="recIndex">record index , from 0 to (record amount - 1)</param>
        /// <param name="userNo">user number</param>
        /// <returns></returns>
        public override AbstractRecord GetRecord(int recIndex, MeterUserNo userNo)
        {
            int recIndexLo = 0, recIndexHi = 0;

            // Indexes above 255 are split into two bytes, so 300 goes out as low byte 44 and high
            // byte 1; smaller indexes keep a high byte of 0.
            if (recIndex > 255)
            {
                recIndexLo = recIndex & 0xFF;
                recIndexHi = recIndex >> 8;
            }
            else
            {
                recIndexLo = recIndex;
            }

            if (IsSingleUserMeter())//Force to be MeterUserNo.CurrentUser for single user machine
                userNo = MeterUserNo.CurrentUser;


            byte[] command1 = connection.SendAndReceive(new byte[] { 0x51, 0x25, (byte)recIndexLo, (byte)recIndexHi, 0x00, (byte)userNo, 0xA3 }, 8);
            byte[] command2 = connection.SendAndReceive(new byte[] { 0x51, 0x26, (byte)recIndexLo, (byte)recIndexHi, 0x00, (byte)userNo, 0xA3 }, 8);

            // Bytes 2-5 of the 0x25 reply come first, followed by bytes 2-5 of the 0x26 reply.
            return new BloodPressure((new Byte[] { command1[2], command1[3], command1[4], command1[5], command2[2], command2[3], command2[4], command2[5] }));
        }
    }
}
