/*
 * Stateless helpers for the byte frames: hex text for logs, additive checksums, a match against
 * one fixed reply, and appending or verifying a trailing one-byte checksum.
 */
using log4net;
using System;
using System.Linq;
using System.Text;
using TeldaLor.BLE_PcLink.Exceptions;
using TeldaLor.BLE_PcLink.Meter.Record;

namespace TeldaLor.BLE_PcLink.Meter
{
    public static class MeterCmdUtil
    {
        /// <summary>
        /// Produces uppercase two-digit bytes joined by commas in brackets, such as "[51,24,A3]";
        /// an empty array gives "[]".
        /// </summary>
        public static string ConvertToHexString(byte[] cmd)
        {
            if (cmd == null)
            {
                return "null";
            }

            StringBuilder result = new StringBuilder("[");

            for (int i = 0; i < cmd.Length; ++i)
            {
                result.Append(string.Format("{0:X2}", cmd[i]));
                if (i != cmd.Length - 1)
                {
                    result.Append(",");
                }
            }

            result.Append("]");

            return result.ToString();
        }

        /// <summary>
        /// Sums the bytes from startIndex to endIndex inclusive and keeps the low eight bits: 0x51
        /// + 0x24 + 0xa3 = 0x118 gives 0x18.
        /// </summary>
        public static byte CalcOneByteCheckSum(byte[] cmd,int startIndex,int endIndex)
        {
            Int32 addValue = 0;
            for (Int32 i = startIndex; i <= endIndex; ++i)
            {
                addValue += cmd[i];
            }
            return (byte)(addValue & 0x000000ff);
        }

        /// <summary>
        /// Bytes at even array positions add as low bytes and bytes at odd positions as high bytes,
        /// counted by absolute index, and 16 bits are kept. For example, 0x01 at index 0 and 0x02
        /// at index 1 give 0x0201.
        /// </summary>
        public static Int32 CalcTwoByteCheckSum(byte[] cmd, Int32 startIndex, Int32 endIndex)
        {
            Int32 addValue = 0;
            for (Int32 i = startIndex; i <= endIndex; ++i)
            {
                if (i % 2 == 0)
                {
                    addValue += cmd[i];
                }
                else
                {
                    addValue += (cmd[i] << 8);
                }
            }
            return ( addValue & 0x0000ffff );
        }

        /// <summary>
        /// Only an array whose first eight bytes are exactly 51 54 00 00 00 00 A5 4A passes; extra
        /// trailing bytes are ignored.
        /// </summary>
        public static Boolean IsReceiveCorrectRx54Cmd(byte[] rx54Cmd)
        {
            if (rx54Cmd.Length >= 8 && rx54Cmd[0] == 0x51
                                    && rx54Cmd[1] == 0x54
                                    && rx54Cmd[2] == 0x00
                                    && rx54Cmd[3] == 0x00
                                    && rx54Cmd[4] == 0x00
                                    && rx54Cmd[5] == 0x00
                                    && rx54Cmd[6] == 0xA5
                                    && rx54Cmd[7] == 0x4A)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns a new array one byte longer that ends with the checksum of every source byte.
        /// </summary>
        public static byte[] AppendOneByteCheckSumToCmd(byte[] sourceCmd)
        {
            byte checkSum = CalcOneByteCheckSum(sourceCmd, 0, sourceCmd.Length - 1);
            byte[] cmd = new byte[sourceCmd.Length + 1];
            Array.Copy(sourceCmd,cmd,sourceCmd.Length);
            cmd[cmd.Length - 1] = checkSum;

            return cmd;
        }

        /// <summary>
        /// A one-byte array passes only if that byte is 0, since nothing precedes it to sum.
        /// </summary>
        public static Boolean IsDoLastByteCheckSumSuccess(byte[] cmd)
        {
            byte sentChkSum = cmd[cmd.Length - 1];
            byte addUpChkSum = CalcOneByteCheckSum(cmd , 0 , cmd.Length - 2);
            if (sentChkSum == addUpChkSum)
            {
                 return true;
            }
            else
            {
                return false;
            }
        }
    }
}
