using System;
using System.IO;
using Connapi30;

namespace Aldavo.PhoneComm.Device.catalogs
{
    /// <summary>
    /// 
    /// </summary>
    /// <param name="strRequest"></param>
    public delegate void RequestResponseMonitor(String strRequest);

    /// <summary>
    /// 
    /// </summary>
    public interface IRequestExecutor
    {
        /// <summary>
        /// Perform the command sent to the device
        /// </summary>
        /// <param name="responseBuffer"></param>
        /// <param name="device"></param>
        /// <param name="memStream"></param>
        /// <returns></returns>
        PCCSErrors ExecuteRequest( out Byte[] responseBuffer, Device device, 
            MemoryStream memStream);
    }
}
