/*
 * Drives an SPO2 device over an AbstractConnection using seven-byte command frames that begin 0x51
 * and end 0xA3, each answered by an eight-byte reply. GetRecord and GetRealTimeRecord poll values
 * synchronously. SPO2Monitoring and SPO2displayWaveform switch device streaming on or off and
 * attach private handlers to the BLEConnection's push events. Those handlers parse valid frames
 * and raise the three public events. The streaming methods require the connection to be a
 * BLEConnection, and a failed enable detaches whatever they attached.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using log4net;
using TeldaLor.BLE_PcLink.Connection;
using TeldaLor.BLE_PcLink.Meter.Record;

namespace TeldaLor.BLE_PcLink.Meter
{
    /// <summary>
    /// class for generic spo2 meter
    /// </summary>
    public class GenSPO2Meter : AbstractMeter
    {
        public enum Monitor
        {
             Enable,
             Disable
        }

        public enum Waveform
        {
            Enable,
            Disable
        }
       

        /// <summary>
        /// Signature for SPO2RealtimeDataEvent listeners, which receive one Spo2Monitor per valid
        /// frame.
        /// </summary>
        public delegate void returnEvent(Spo2Monitor tmp);

        /// <summary>
        /// Backing delegate chain, read by rtEvent3 and replaced only through the accessors below.
        /// </summary>
        private event returnEvent realtimeDataHandler;
        public event returnEvent SPO2RealtimeDataEvent
        {
            // Lock-free subscribe: a new chain is combined from a snapshot and swapped in with
            // CompareExchange. If another thread changed the field meanwhile, the swap fails, the
            // returned value becomes the new snapshot, and the loop retries.
            add
            {
                returnEvent expectedHandler;
                returnEvent currentHandler = realtimeDataHandler;
                do
                {
                    expectedHandler = currentHandler;
                    returnEvent newHandler = (returnEvent)Delegate.Combine(expectedHandler, value);
                    currentHandler = System.Threading.Interlocked.CompareExchange<returnEvent>(
                        ref realtimeDataHandler, newHandler, expectedHandler);
                } while (currentHandler != expectedHandler);
            }

            // Same compare-and-swap retry loop, using Delegate.Remove; removing a handler that was
            // never added leaves the chain unchanged.
            remove
            {
                returnEvent expectedHandler;
                returnEvent currentHandler = realtimeDataHandler;
                do
                {
                    expectedHandler = currentHandler;
                    returnEvent newHandler = (returnEvent)Delegate.Remove(expectedHandler, value);
                    currentHandler = System.Threading.Interlocked.CompareExchange<returnEvent>(
                        ref realtimeDataHandler, newHandler, expectedHandler);
                } while (currentHandler != expectedHandler);
            }
        }


        /// <summary>
        /// Signature for SPO2IRWaveEvent listeners, fed by rtEvent_IRWave.
        /// </summary>
        public delegate void returnEventIRWave(Spo2Wave tmp);

        private event returnEventIRWave irWaveHandler;
        /// <summary>
        /// Same compare-and-swap add and remove loops as SPO2RealtimeDataEvent, acting on
        /// irWaveHandler.
        /// </summary>
        public event returnEventIRWave SPO2IRWaveEvent
        {
            add
            {
                returnEventIRWave expectedHandler;
                returnEventIRWave currentHandler = irWaveHandler;
                do
                {
                    expectedHandler = currentHandler;
                    returnEventIRWave newHandler = (returnEventIRWave)Delegate.Combine(expectedHandler, value);
                    currentHandler = System.Threading.Interlocked.CompareExchange<returnEventIRWave>(
                        ref irWaveHandler, newHandler, expectedHandler);
                } while (currentHandler != expectedHandler);
            }

            remove
            {
                returnEventIRWave expectedHandler;
                returnEventIRWave currentHandler = irWaveHandler;
                do
                {
                    expectedHandler = currentHandler;
                    returnEventIRWave newHandler = (returnEventIRWave)Delegate.Remove(expectedHandler, value);
                    currentHandler = System.Threading.Interlocked.CompareExchange<returnEventIRWave>(
                        ref irWaveHandler, newHandler, expectedHandler);
                } while (currentHandler != expectedHandler);
            }
        }

        /// <summary>
        /// Signature for SPO2RWaveEvent listeners, fed by rtEvent_RWave.
        /// </summary>
        public delegate void returnEventRWave(Spo2Wave tmp);

        private event returnEventRWave rWaveHandler;
        /// <summary>
        /// Same compare-and-swap accessors, acting on rWaveHandler.
        /// </summary>
        public event returnEventRWave SPO2RWaveEvent
        {
            add
            {
                returnEventRWave expectedHandler;
                returnEventRWave currentHandler = rWaveHandler;
                do
                {
                    expectedHandler = currentHandler;
                    returnEventRWave newHandler = (returnEventRWave)Delegate.Combine(expectedHandler, value);
                    currentHandler = System.Threading.Interlocked.CompareExchange<returnEventRWave>(
                        ref rWaveHandler, newHandler, expectedHandler);
                } while (currentHandler != expectedHandler);
            }

            remove
            {
                returnEventRWave expectedHandler;
                returnEventRWave currentHandler = rWaveHandler;
                do
                {
                    expectedHandler = currentHandler;
                    returnEventRWave newHandler = (returnEventRWave)Delegate.Remove(expectedHandler, value);
                    currentHandler = System.Threading.Interlocked.CompareExchange<returnEventRWave>(
                        ref rWaveHandler, newHandler, expectedHandler);
                } while (currentHandler != expectedHandler);
            }
        }

        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="connection"></param>
        public GenSPO2Meter(AbstractConnection connection)
            : base(connection)
        {

        }

        /// <summary>
        /// constructor w/ parameters
        /// </summary>
        /// <param name="connection"></param>
        /// <param name="txCommandDelayInMs"></param>
        /// <param name="rxTimeoutInMS"></param>
        /// <param name="retryTimes"></param>
        public GenSPO2Meter(AbstractConnection connection, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes)
            : base(connection, txCommandDelayInMs, rxTimeoutInMS, retryTimes)
        {

        }

        /// <summary>
        /// Get record of specified index.
        /// </summary>
        /// <param name="recIndex"></param>
        /// <param name="userNo"></param>
        /// <returns></returns>
        public override AbstractRecord GetRecord(int recIndex, MeterUserNo userNo)
        {
            // Reads one stored record with two requests, 0x25 and then 0x26, that carry the same
            // index. Bytes 2 to 5 of each reply are joined in that order into the eight bytes
            // passed to Spo2Record.
            try
            {
                int recIndexLow = 0;
                int recIndexHigh = 0;
                // The index is sent as a low byte followed by a high byte. For 300, low is 300 &
                // 255 = 44 and high is 300 >> 8 = 1; indexes up to 255 leave the high byte 0.
                if (recIndex > 255)
                {
                    recIndexLow = recIndex & 255;       //get low byte
                    recIndexHigh = recIndex >> 8;
                }
                else
                {
                    recIndexLow = recIndex;
                }



                // A reply shorter than six bytes makes the indexing on the return line throw
                // IndexOutOfRangeException.
                byte[] response1 = connection.SendAndReceive(new byte[] { 0x51, 0x25, (byte)recIndexLow, (byte)recIndexHigh, 0x00, 0x00, 0xA3 }, 8);
                byte[] response2 = connection.SendAndReceive(new byte[] { 0x51, 0x26, (byte)recIndexLow, (byte)recIndexHigh, 0x00, 0x00, 0xA3 }, 8);

                return new Spo2Record( new byte[] { response1[2], response1[3], response1[4], response1[5], response2[2], response2[3], response2[4], response2[5] });
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Polls the current reading with a single 0x49 request rather than waiting for pushed
        /// frames.
        /// </summary>
        public Spo2RealTimeRecord GetRealTimeRecord()
        {
            try
            {
                byte[] response1 = connection.SendAndReceive(new byte[] { 0x51, 0x49, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 8);


                // Reply bytes 2 and 3 form a little-endian value, so byte 2 = 98 and byte 3 = 0
                // give 98. Pulse is byte 5 alone, so it ranges from 0 to 255.
                int spo2Value = response1[3]*256+response1[2];
                int pulse = response1[5];


                return new Spo2RealTimeRecord(spo2Value,pulse);


            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Returns true only when the reply echoes byte 2 of the command: 0x02 when enabling, 0x00
        /// when disabling.
        /// </summary>
        public bool SPO2Monitoring(Monitor Monit_Status)
        {
            bool flag = false;
            try
            {
                // Send command for Generic product.
                byte[] SPO2MonitoringCmd = new byte[] { 0x51, 0x47, 0x00, 0x00, 0x00, 0x00, 0xA3 };
                // rtEvent3 is attached before the command is sent, so frames the device pushes as
                // soon as it accepts the command already reach it. Disabling detaches first, so no
                // more frames are raised even if the reply does not match.
                if (Monit_Status == Monitor.Enable)
                    ((BLEConnection)connection).rtEvent2 += rtEvent3;
                else
                    ((BLEConnection)connection).rtEvent2 -= rtEvent3;
                // The control bit of the data to be sent
                if (Monit_Status == Monitor.Enable)
                    SPO2MonitoringCmd[2] = 0x02;

                byte[] response = connection.SendAndReceive(SPO2MonitoringCmd, 8);
                // Determine the return command is the same as the send command
                if (SPO2MonitoringCmd[2]== response[2])
                {
                    flag = true;
                }


            }
            catch (Exception ex)
            {
                flag = false;
                throw ex;
            }
            finally
            {
                // On an echo mismatch or an exception during enable, the handler attached above is
                // removed again; a failed disable stays detached.
                if (flag==false)
                    if (Monit_Status == Monitor.Enable)
                        ((BLEConnection)connection).rtEvent2 -= rtEvent3;
            }
            return flag;

        }

        /// <summary>
        /// Receives raw frames from BLEConnection.rtEvent2. Null frames and frames that fail the
        /// last-byte checksum are dropped without raising anything.
        /// </summary>
        private void rtEvent3(byte[] tmp1)
        {
            #region real time data
            if (tmp1 != null)
            {
                if (MeterCmdUtil.IsDoLastByteCheckSumSuccess(tmp1))
                {
                    Spo2Monitor Signal = new Spo2Monitor(tmp1);

                    // Copying the chain to a local keeps a concurrent unsubscribe between the null
                    // check and the call from causing a NullReferenceException.
                    returnEvent handler = realtimeDataHandler;
                    if (handler != null)
                        handler(Signal);

                    return;
                }
            }


            #endregion


        }


        /// <summary>
        /// Returns true only when every command sent is echoed in byte 2 of its reply. Enabling
        /// sends 0x3A with 0x04 and then 0x47 with 0x23, and skips the second if the first fails.
        /// Disabling sends only 0x47 with 0x00, the same frame SPO2Monitoring uses to disable.
        /// </summary>
        public bool SPO2displayWaveform(Waveform waveform_Status)
        {
            // Starts true because the disable path skips the first command but must still reach
            // the second.
            bool flag = true;
            try
            {
                byte[] command;
                byte[] response = new byte[8];

                // As in SPO2Monitoring, handlers are attached before any command is sent and are
                // detached before the device is told to stop.
                if (waveform_Status == Waveform.Enable)
                {
                    ((BLEConnection)connection).rtEvent_IRWave += rtEvent_IRWave;
                    ((BLEConnection)connection).rtEvent_RWave += rtEvent_RWave;
                }
                else
                {
                   
                    ((BLEConnection)connection).rtEvent_IRWave -= rtEvent_IRWave;
                    ((BLEConnection)connection).rtEvent_RWave -= rtEvent_RWave;
                }

                if (waveform_Status == Waveform.Enable)
                {
                    command = new byte[] { 0x51, 0x3A, 0x04, 0x00, 0x00, 0x00, 0xA3 };
                    response = connection.SendAndReceive(command, 8);
                    if (command[2] != response[2])
                    {

                        flag = false;
                    }
                }
                if (flag)
                {
                    command = new byte[] { 0x51, 0x47, 0x00, 0x00, 0x00, 0x00, 0xA3 };
                    if (waveform_Status == Waveform.Enable)
                        command[2] = 0x23;
                    response = connection.SendAndReceive(command, 8);
                    if (command[2] != response[2])
                        flag = false;
                }


            }
            catch (Exception ex)
            {
                flag = false;
                throw ex;
            }
            finally
            {
                // A failed enable, whether by mismatch or exception, removes both wave handlers.
                if (flag == false)
                {
                    if (waveform_Status == Waveform.Enable)
                    {
                        ((BLEConnection)connection).rtEvent_IRWave -= rtEvent_IRWave;
                        ((BLEConnection)connection).rtEvent_RWave -= rtEvent_RWave;
                    }
                   
                }             
            }
            return flag;
        }

        /// <summary>
        /// Drops null or checksum-failing frames and raises SPO2IRWaveEvent with a Spo2Wave, using
        /// the same local-copy pattern as rtEvent3.
        /// </summary>
        private void rtEvent_IRWave(byte[] tmp1)
        {
            #region real time data
            if (tmp1 != null)
            {
                if (MeterCmdUtil.IsDoLastByteCheckSumSuccess(tmp1))
                {
                    Spo2Wave Signal = new Spo2Wave(tmp1);

                    returnEventIRWave handler = irWaveHandler;
                    if (handler != null)
                        handler(Signal);


                    return;
                }
            }


            #endregion
        }

        /// <summary>
        /// Mirrors rtEvent_IRWave for rtEvent_RWave and SPO2RWaveEvent, with the same Spo2Wave
        /// layout.
        /// </summary>
        private void rtEvent_RWave(byte[] tmp1)
        {
            #region real time data
            if (tmp1 != null)
            {
                if (MeterCmdUtil.IsDoLastByteCheckSumSuccess(tmp1))
                {
                    Spo2Wave Signal = new Spo2Wave(tmp1);

                    returnEventRWave handler = rWaveHandler;
                    if (handler != null)
                        handler(Signal);
                   
                    return;
                }
            }

            #endregion
        }

    }
}
