using System;

namespace Aldavo.PhoneComm.Device.catalogs
{
    public class SetAs : BaseCatalogComm
    {
        string m_strActionType = null;
        string m_strAccess = null;

        /// <summary>
        /// 
        /// </summary>
        /// <param name="strActionType"></param>
        /// <param name="strAccess"></param>
        public SetAs(string strActionType,string strAccess)
        {
            m_strActionType = strActionType;
            m_strAccess = strAccess;
        }


        /// <summary>
        /// Compose a REQUEST xml document
        /// </summary>
        protected override void ComposeRequest()
        {
            // <SetAs>
            m_xmlWriter.WriteStartElement("SetAs");
            string strAccess = m_strAccess;

            if(strAccess.StartsWith(@"\\"))
            {
                // Phonemanager files command 
                // use different format for path
                // name. It's own flavor. Sigh.
                strAccess = strAccess.Substring(2);
            }


            WriteElement("Type", m_strActionType);
            WriteElement("Parameter", strAccess);
            m_xmlWriter.WriteEndElement();


        }

        /// <summary>
        /// This method gets the name of the element used to trigger a 'delayed response'
        ///   to the command
        /// </summary>
        /// <returns></returns>
        public override string GetDelayedResponseResultElementName()
        {
            return "SetAsResponse";
        }

        /// <summary>
        /// Name of the element that is the root of the response RESULT
        /// </summary>
        /// <returns></returns>
        public override string GetResponseElementName()
        {
            return "SetAsResponse";
        }

        /// <summary>
        /// Name of element that contains the result of the response RESULT
        /// </summary>
        /// <returns></returns>
        public override string GetResultElementName()
        {
            return "SetAsResult";
        }
    }
}
