/*
 * Connects if needed, then builds the meter class that matches a MeterType on the same connection.
 * The connection must be a BLEConnection or the cast throws InvalidCastException, and a failed
 * connect throws ConnectToMeterException.
 */
using log4net;
using System;
using TeldaLor.BLE_PcLink.Connection;
using TeldaLor.BLE_PcLink.Exceptions;
using Windows.Storage.Streams;

namespace TeldaLor.BLE_PcLink.Meter
{
    public static class MeterManager
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(MeterManager));
        private static string meterTypeName = string.Empty;

        public static AbstractMeter GetConnectedMeter(AbstractConnection connection, MeterType meterType, string mac)
        {
            if (((BLEConnection)connection).isConnect == false)
            {
                if (connection.ConnectMeter(mac) == false)
                {
                    throw new ConnectToMeterException();
                }
            }

            AbstractMeter meter = null;

            // Every meter gets a command delay of 50 and 3 retries; the timeout is 500, or 5000
            // for BG. An unlisted type returns null.
            switch (meterType)
            {
                case MeterType.SPO2:
                    meter = new GenSPO2Meter(connection, 50, 500, 3);
                    // Command 0x47 is sent once for SPO2 meters and any failure is ignored, so the
                    // meter is still returned.
                    try
                    {
                        connection.SendAndReceive(new byte[] { 0x51, 0x47, 0x00, 0x00, 0x00, 0x00, 0xa3 }, 8);
                    }
                    catch (Exception)
                    {
                    }
                    break;
                case MeterType.IRT:
                    meter = new GenIrtMeter(connection, 50, 500, 3);
                    break;
                case MeterType.BP:
                    meter = new GenBpmMeter(connection, 50, 500, 3);
                    break;
                case MeterType.BG:
                    meter = new GenBgmMeter(connection, 50, 5000, 3);
                    break;
                case MeterType.BGandBP:
                    meter = new GenBgmAndBpmMeter(connection, 50, 500, 3);
                    break;
                default:
                    break;
            }

            return meter;
        }

    }
}
