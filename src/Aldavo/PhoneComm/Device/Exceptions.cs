/*
 * Defines the exceptions that the queue message handler catches, each mapped there to its own
 * error code on the command item. PCCSErrorException carries a PCCSErrors value, and the other
 * four carry no data.
 */
using System;
using Connapi30;

namespace Aldavo.PhoneComm.Device
{
    /// <summary>
    /// PCCS error as exception.
    /// </summary>
    public class PCCSErrorException : Exception
    {
        PCCSErrors m_error;
        public PCCSErrors PCCSError { get { return m_error; } }

        /// <summary>
        /// The message is the enum value's name, so a traced exception shows which error occurred.
        /// The raw value stays readable through PCCSError.
        /// </summary>
        public PCCSErrorException(PCCSErrors errorCode)
            : base(errorCode.ToString())
        {
            m_error = errorCode;
        }
    }

    public class ConnectionLost : Exception
    {
        public ConnectionLost()
            : base()
        { }
    }

    public class DeviceNotFoundException : Exception
    {
        public DeviceNotFoundException()
            : base()
        { }
    }

    public class DeviceNotCatalogsCompatibleException : Exception
    {
        public DeviceNotCatalogsCompatibleException()
            : base()
        { }
    }

    public class OperationInvalidInOfflineException : Exception
    {
        public OperationInvalidInOfflineException()
            : base()
        { }
    }
}
