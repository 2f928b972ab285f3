/*
 * Exception type visible only inside its assembly, with a parameterless and a message constructor
 * passing to Exception.
 */
using System;

namespace TeldaLor.BLE_PcLink.Exceptions
{
    class ReceiveDataLengthException : Exception
    {
        public ReceiveDataLengthException() : base() { }

        public ReceiveDataLengthException(string message) : base(message) { }
    }
}
