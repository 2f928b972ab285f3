using System;
using TeldaLor.BLE_PcLink.Config;
using TeldaLor.BLE_PcLink.Meter;
using TeldaLor.BLE_PcLink.Meter.Record;
using log4net;

namespace TeldaLor.BLE_PcLink.Connection
{
    /// <summary>
    /// equipment and devices that support PCLink instructions
    /// </summary>
    public abstract class AbstractConnection
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(AbstractConnection));
        /// <summary>
        /// Connect Bluetooth meter by using MAC information.
        /// (MAC info can be retrieved by GetBluetoothDevices first)
        /// </summary>
        public abstract bool ConnectMeter(String MAC);

        /// <summary>
        /// Disconnect meter.
        /// </summary>
        public abstract void DisconnectMeter();
        
        /// <summary>
        /// delay time after sending one command to avoid losing continuing receiving bytes
        /// Unit = ms
        /// Default = 100ms
        /// </summary>
        private int txCommandDelayInMs = 100;

        /// <summary>
        /// delay time after sending one command to avoid losing continuing receiving bytes
        /// Unit = ms
        /// Default = 100ms
        /// </summary>
        public int TxCommandDelayInMs
        {
            get { return txCommandDelayInMs; }
            set { txCommandDelayInMs = value; }
        }

        /// <summary>
        /// rx timeout setting in ms, so the library will behave like blocked, and wait until timeout.
        /// Unit = ms
        /// Default = 1000ms
        /// </summary>
        private int rxTimeoutInMS = 1000;

        /// <summary>
        /// rx timeout setting in ms, so the library will behave like blocked, and wait until timeout.
        /// Unit = ms
        /// Default = 1000ms
        /// </summary>
        public virtual int RxTimeoutInMs
        {
            get { return rxTimeoutInMS; }
            set { rxTimeoutInMS = value; }
        }

        /// <summary>
        /// Default times of retrying tx/rx one command before throwing exception.
        /// Range = [1 ~ int.MaxValue]
        /// </summary>
        private int retryTimes = 3;

        /// <summary>
        /// The send-and-receive loop runs this many times; values below 1 make it throw without
        /// sending.
        /// </summary>
        public int RetryTimes
        {
            get { return retryTimes; }
            set { retryTimes = value; }
        }

        public abstract byte[] Receive(Int32 rxCmdLength);

        /// <summary>
        /// PCLink命令返回，需放一個 byte lastByteCheckSum下去，讓Library做CheckSum
        /// Default retryTimes = 3.
        /// </summary>
        public virtual byte[] SendAndReceive(byte[] txCmdWithoutLastByteCheckSum,int rxCmdLength, int retryTimes)
        {
            Exception lastException = null;

            // The checksum is appended once, before the loop, so each retry resends the identical
            // frame.
            byte[] txCmdWithLastByteCheckSum = MeterCmdUtil.AppendOneByteCheckSumToCmd(txCmdWithoutLastByteCheckSum);
            // Every failure, including checksum and echo mismatches, is caught and retried; only
            // the last exception is rethrown. If retryTimes is zero or less, the loop never runs
            // and lastException, still null, is thrown.
            for (int i = 0; i < retryTimes; i++)
            {
                try
                {
                    this.Send(txCmdWithLastByteCheckSum);

                    byte[] rxCmdV2 = Receive(rxCmdLength);

                    if (MeterCmdUtil.IsDoLastByteCheckSumSuccess(rxCmdV2) == false)
                    {
                        throw new Exceptions.CheckSumException();
                    }

                    // A reply is accepted only if its second byte echoes the command byte sent and
                    // its second-to-last byte is 0xa5; otherwise the attempt counts as failed and
                    // is retried.
                    if (rxCmdV2[1] != txCmdWithLastByteCheckSum[1] || rxCmdV2[rxCmdV2.Length-2] != 0xa5)
                    {
                        throw new Exceptions.MeterCommandException();
                    }

                    return rxCmdV2;
                }
                catch (Exception e)
                {
                    lastException = e;
                }
            }

            throw lastException;
        }
        /// <summary>
        /// Retrieve meter information (project number/sub-model/user number)
        /// </summary>
        /// <returns>MeterInfo</returns>
        public MeterInfo GetMeterInfo()
        {
            try
            {
                byte[] cmd = new byte[] { 0x51, 0x24, 0x00, 0x00, 0x00, 0x00, 0xA3 };
                // The reply is expected to be 8 bytes, including its trailing checksum byte.
                byte[] returnCmd = this.SendAndReceive(cmd, 8);

                // The project number is built from bytes 3 then 2 as hex pairs, so byte 3 = 0x12
                // and byte 2 = 0x34 give "1234".
                string projectNo = string.Format("{0:X2}", returnCmd[3]) + string.Format("{0:X2}", returnCmd[2]);
                // The sub-model is one character offset from 0x40, so a value of 1 gives "A".
                string subModel = ((char)(0x40 + returnCmd[4])).ToString();
                int userNumber = returnCmd[5];

                return new MeterInfo(projectNo, subModel, userNumber);

            }
            catch (Exception e)
            {
                // Rethrowing with "throw e" resets the exception's stack trace to this point.
                throw e;
            }
        }
		
       /// <summary>
        /// PCLink命令返回，需放一個 byte lastByteCheckSum下去，讓Library做CheckSum
        /// Default retryTimes = 3.
        /// </summary>
        public byte[] SendAndReceive(byte[] txCmdWithoutLastByteCheckSum, int rxCmdLength)
        {
            // Uses the RetryTimes property value, 3 unless changed.
            return this.SendAndReceive(txCmdWithoutLastByteCheckSum, rxCmdLength, retryTimes);
        }

        public abstract void Send(byte[] txCmd);
        public abstract byte[] Receive(Int32 rxCmdLength, Int32 rxTimeoutInMS);
    }
}
