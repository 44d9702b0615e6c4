/*
 * Turns a device's XML reply into a list of installed applications, one ApplicationInfo per
 * InstalledPacket element, taking PacketUid, Name and Version from each. ParseXmlDocument fills
 * the list and reports a status code, and InstalledApplications hands the list out, so the
 * property only works after a parse has run.
 */
using System;
using System.Collections.Generic;
using Connapi30;
using Aldavo.Common.DataTypes;
using System.Xml;
using devtools;

namespace Aldavo.PhoneComm.Device.catalogs
{
    /// <summary>
    /// 
    /// </summary>
    public class ApplicationList :DeviceInfo
    {
        #region Instance Variables

        /// <summary>
        /// 
        /// </summary>
        List<ApplicationInfo> m_installedApplications = null;

        #endregion
     

        /// <summary>
        /// 
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        protected override PCCSErrors ParseXmlDocument(XmlReader reader)
        {
            TRACE.START(this);

            PCCSErrors error = PCCSErrors.ECONA_UNKNOWN_ERROR;

            try
            {
                // Each parse creates a new list, so parsing again replaces the earlier results
                // rather than adding to them.
                m_installedApplications = new List<ApplicationInfo>();

                // Navigate to each 'InstalledPacket' section in the document
                while(reader.ReadToFollowing("InstalledPacket"))
                {
                    ApplicationInfo applicationInfo = new ApplicationInfo();

                    reader.ReadToDescendant("PacketUid");
                    applicationInfo.Uid = reader.ReadElementString();

                    // ReadElementString with a name throws XmlException unless the next element
                    // has that name, so the elements must come in the order PacketUid, Name,
                    // Version.
                    applicationInfo.Name = reader.ReadElementString("Name");
                    applicationInfo.Version = reader.ReadElementString("Version");

                    m_installedApplications.Add(applicationInfo);
                }
                // Reached only if nothing threw, so a reply with no InstalledPacket still gives
                // CONA_OK and an empty list.
                error = PCCSErrors.CONA_OK;
            }
            catch(Exception xp)
            {
                // On any exception the result stays ECONA_UNKNOWN_ERROR, and the list keeps the
                // packets added before the failure.
                TRACE.LINE("\n\n* * * Error in parsing document content. * *");
                TRACE.LINE(xp.ToString());
            }


            TRACE.END(this);

            return error;
        }


        /// <summary>
        /// 
        /// </summary>
        public List<ApplicationInfo> InstalledApplications
        {
            get
            {
                if (m_installedApplications == null)
                {
                    // A null list here means ParseXmlDocument has not run yet.
                    throw new NullReferenceException();
                }

                return m_installedApplications;
            }
        }
    }
}
