/*
 * Exception that the base AbstractMeter.Unlock always throws; it has a plain constructor and a
 * message constructor.
 */
using System;

namespace TeldaLor.BLE_PcLink.Exceptions
{
    public class NotSupportToEndUserException : Exception
    {

        public NotSupportToEndUserException() : base() { }

        public NotSupportToEndUserException(string message) : base(message) { }
    }
}
