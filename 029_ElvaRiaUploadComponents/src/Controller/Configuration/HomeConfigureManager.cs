/*
 * Stores and reads a user name and password pair as ElvaRiaHome entries in the shared
 * configuration XML that the ConfigurationManager base loads and saves. SaveCredential builds a
 * new entry through CreateCredentialElement and places it ahead of all existing entries. It then
 * drops older entries with the same user name, so the list stays newest first with one entry per
 * name. GetCredential reads only the first entry, which is therefore the latest one saved. The
 * password is written through CvCrypto encryption and read back through its matching decrypt call.
 * Errors in each method are logged and not rethrown.
 */
using System;
using System.Xml;

using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Controller.Configuration
{
    /// <summary>
    /// Handles Home configuration
    /// </summary>
    public class HomeConfigureManager : ConfigurationManager
    {
        #region Config Element
        /// <summary>
        /// Element names are resolved in XPath with the prefix from LoadXmlDocument, so they must
        /// match local names in the document's namespace.
        /// </summary>
        private const string CONFIG_ELEMENT = "ElvaRiaHome";

        private const string USER_NAME_ELEMENT = "UserName";

        private const string PASSWORD_ELEMENT = "Password";
        #endregion

        /// <summary>
        /// Gets the home user credential or Returns null if there is error.
        /// </summary>
        /// <returns></returns>
        public HomeCredential GetCredential()
        {
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;
            string prefex = null;
            HomeCredential result = null;

            try
            {
                LoadXmlDocument(out xmlDoc, out nsMgr, out prefex);

                // No loaded document means no credential, and null is returned without logging.
                if (xmlDoc == null) return null;

                // The XPath matches the first ElvaRiaHome element under the root. Because saving
                // inserts the newest entry before any older ones, this reads the most recently
                // saved user.
                string xPath = string.Format("/{0}:{1}/{0}:{2}", prefex, ROOT_ELEMENT, CONFIG_ELEMENT);
                XmlElement config = (XmlElement)xmlDoc.SelectSingleNode(xPath, nsMgr);

                if (config != null)
                {
                    // Only the first entry is examined: if it lacks a user name or password, null
                    // is returned even when older entries are complete.
                    XmlElement userNameElement = (XmlElement)config.SelectSingleNode(string.Format("{0}:{1}", prefex, USER_NAME_ELEMENT), nsMgr);

                    if (userNameElement != null && !string.IsNullOrEmpty(userNameElement.InnerText))
                    {
                        XmlElement passwordElement = (XmlElement)config.SelectSingleNode(string.Format("{0}:{1}", prefex, PASSWORD_ELEMENT), nsMgr);

                        if (passwordElement != null && !string.IsNullOrEmpty(passwordElement.InnerText))
                        {
                            result = new HomeCredential();

                            result.UserName = userNameElement.InnerText;

                            using (CvCrypto crypt = new CvCrypto())
                            {
                                // Reverses the EncryptTo64BaseString call made in
                                // CreateCredentialElement; the CvCrypto instance is disposed after
                                // this single use.
                                result.Password = crypt.Decrypt64BaseString(passwordElement.InnerText);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged here and not rethrown.
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurs while getting the credentials.", "{92549593-01EB-4C96-8C00-B424FF4C9203}"); 
            }

            return result;
        }

        /// <summary>
        /// Saves the home user credential.
        /// </summary>
        /// <param name="credential"></param>
        public void SaveCredential(HomeCredential credential)
        {
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;
            string prefex = null;

            try
            {
                LoadXmlDocument(out xmlDoc, out nsMgr, out prefex);

                // Without a loaded document, nothing is created or written.
                if (xmlDoc == null) return;

                XmlElement newConfig = CreateCredentialElement(xmlDoc, nsMgr, credential);

                string xPath = string.Format("/{0}:{1}/{0}:{2}", prefex, ROOT_ELEMENT, CONFIG_ELEMENT);

                // The list is taken before the new entry is inserted, so the loop below never
                // sees, and never removes, the entry just added.
                XmlNodeList oldConfigList = xmlDoc.SelectNodes(xPath, nsMgr);

                if (oldConfigList != null && oldConfigList.Count > 0)
                {
                    // Inserting ahead of the first existing entry keeps the newest-first order.
                    // Example: with entries [alice, bob], saving alice gives [alice(new),
                    // alice(old), bob], and the loop then leaves [alice(new), bob]; saving carol
                    // gives [carol, alice, bob].
                    xmlDoc.DocumentElement.InsertBefore(newConfig, (XmlElement)oldConfigList[0]);

                    foreach (XmlElement oldConfig in oldConfigList)
                    {
                        try
                        {
                            XmlElement user = (XmlElement)oldConfig.SelectSingleNode(string.Format("{0}:{1}", prefex, USER_NAME_ELEMENT), nsMgr);

                            // Names are compared with ordinal, case-sensitive string equality, so
                            // Alice and alice are kept as separate entries.
                            if (user != null && user.InnerText == credential.UserName)
                            {
                                xmlDoc.DocumentElement.RemoveChild(oldConfig);
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure on one old entry is logged, and the loop moves on to the
                            // next.
                            LoggerManager<CvLogger>.RecordMessage(ex, "Error occurs while looping through the CvHomeConfigure.xml", "{1714D6C9-11E6-423C-AEDA-2FB5E0205F82}"); 
                        }
                    }
                }
                else
                {
                    // With no existing entries, the new one is added at the end of the root.
                    xmlDoc.DocumentElement.AppendChild(newConfig);
                }

                // Reached only if every tree change succeeded; an exception before this point
                // skips the write.
                this.SaveConfigureDocument(xmlDoc);
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurs while saving the home user credential to CvHomeConfigure.xml file", "{EB4AD245-F428-4C73-AFD1-E06ED45D4B1B}");
            }
        }

        /// <summary>
        /// Creates the home user credential element to be saved.
        /// </summary>
        /// <param name="xmlDoc"></param>
        /// <param name="nsMgr"></param>
        /// <param name="credential"></param>
        /// <returns></returns>
        private XmlElement CreateCredentialElement(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, HomeCredential credential)
        {
            XmlElement newAcc = null;

            try
            {
                // Elements are created in the root element's namespace so the prefixed XPath
                // queries in GetCredential and SaveCredential can match them.
                newAcc = xmlDoc.CreateElement(CONFIG_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);

                XmlElement userNameElement = xmlDoc.CreateElement(USER_NAME_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
                userNameElement.InnerText = credential.UserName;
                newAcc.AppendChild(userNameElement);

                XmlElement passwordElement = xmlDoc.CreateElement(PASSWORD_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);

                using (CvCrypto crypt = new CvCrypto())
                {
                    // Only the encrypted form of the password is stored in the document.
                    passwordElement.InnerText = crypt.EncryptTo64BaseString(credential.Password);
                }

                newAcc.AppendChild(passwordElement); 
            }
            catch (Exception ex)
            {
                // On failure, the exception is logged and the element built so far is returned, or
                // null if creating the entry itself failed.
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{173CB727-D9D5-4B79-83F0-1C08174F19EC}"); 
            }

            return newAcc;
        }
    }

    /// <summary>
    /// Represents the home credential.
    /// </summary>
    public class HomeCredential
    {
        /// <summary>
        /// Gets or sets the home user name.
        /// </summary>
        public string UserName { get; set; }

        /// <summary>
        /// Gets or sets the password.
        /// </summary>
        public string Password { get; set; }
    }
}
