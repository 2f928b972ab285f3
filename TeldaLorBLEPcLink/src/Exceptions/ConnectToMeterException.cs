/*
 * Exception that MeterManager.GetConnectedMeter throws when ConnectMeter returns false; it has a
 * plain constructor and a message constructor.
 */
using System;

namespace TeldaLor.BLE_PcLink.Exceptions
{
    public class ConnectToMeterException : Exception
    {
        public ConnectToMeterException() : base() { }

        public ConnectToMeterException(string message) : base(message) { }
    }
}
