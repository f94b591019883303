using System;

namespace FileHandling
{
    /// <summary>
    /// Carries the device error code from an error answer alongside the message.
    /// </summary>
    public class UABusException : Exception
    {
        public UABusException(string msg, UABusErrCode errCode) : base(msg)
        {
            ErrCode = errCode;
        }

        public UABusErrCode ErrCode { get; }
    }
}
