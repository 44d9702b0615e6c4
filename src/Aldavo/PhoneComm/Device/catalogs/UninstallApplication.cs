namespace Aldavo.PhoneComm.Device.catalogs
{
    /// <summary>
    /// 
    /// </summary>
    public class UninstallApplication : BaseCatalogComm
    {
        #region Instance Variables

        /// <summary>
        /// 
        /// </summary>
        string m_applicationId;

        #endregion

        /// <summary>
        /// 
        /// </summary>
        /// <param name="applicationId"></param>
        public UninstallApplication(string applicationId)
        {
            m_applicationId = applicationId;
        }


        /// <summary>
        /// Compose a REQUEST xml document
        /// </summary>
        protected override void ComposeRequest()
        {
            // <UninstallApplication>
            m_xmlWriter.WriteStartElement("UninstallApplication");
            WriteElement("ApplicationUId", m_applicationId);
            m_xmlWriter.WriteEndElement();
        }

        /// <summary>
        /// This method gets the name of the element used to trigger a 'delayed response'
        ///   to the command
        /// </summary>
        /// <returns></returns>
        public override string GetDelayedResponseResultElementName()
        {
            return "UninstallApplicationResponse";
        }

        /// <summary>
        /// Name of the element that is the root of the response RESULT
        /// </summary>
        /// <returns></returns>
        public override string GetResponseElementName()
        {
            return "UninstallApplicationResponse";
        }

        /// <summary>
        /// Name of element that contains the result of the response RESULT
        /// </summary>
        /// <returns></returns>
        public override string GetResultElementName()
        {
            return "UninstallApplicationResult";
        }
    }
}
