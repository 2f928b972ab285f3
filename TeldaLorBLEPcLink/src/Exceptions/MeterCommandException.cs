/*
 * Plain exception type whose parameterless and message constructors pass straight to Exception.
 */
using System;

namespace TeldaLor.BLE_PcLink.Exceptions
{
    public class MeterCommandException : Exception
    {

        public MeterCommandException() : base() { }

        public MeterCommandException(string message) : base(message) { }
    }
}
