/*
 * Exception type with a parameterless constructor and a message constructor, both handed straight
 * to Exception.
 */
using System;

namespace TeldaLor.BLE_PcLink.Exceptions
{
    public class CheckSumException : Exception
    {
        public CheckSumException() : base() { }

        public CheckSumException(string message) : base(message) { }
    }
}
