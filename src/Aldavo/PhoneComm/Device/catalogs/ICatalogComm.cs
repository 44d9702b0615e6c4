using System.IO;
using Connapi30;

namespace Aldavo.PhoneComm.Device.catalogs
{
    /// <summary>
    /// 
    /// </summary>
    internal interface ICatalogComm
    {
        /// <summary>
        /// Get access to the current Request memory stream
        /// </summary>
        /// <returns></returns>
        MemoryStream GetRequest();

        /// <summary>
        /// Interpret the response
        /// </summary>
        /// <param name="memStream"></param>
        /// <returns></returns>
        PCCSErrors ParseResponse(byte[] memStream);
    }
}
