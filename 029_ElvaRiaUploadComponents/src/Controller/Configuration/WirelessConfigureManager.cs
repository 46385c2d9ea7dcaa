/*
 * Keeps a server address as ElvaRiaWireless entries in the shared configuration XML, using the
 * same newest-first scheme as the home credential entries. SaveServerInfo builds an entry with
 * CreateServerInfoElement, inserts it before existing ones and removes older entries with the same
 * address. GetServerInfo returns the address in the first entry. Unlike HomeConfigureManager,
 * neither method catches exceptions, so failures reach the caller. The Obsolete attribute is set
 * with error true, so any code that references this class fails to compile.
 */
using System;
using System.Xml;

using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Controller.Configuration
{
    /// <summary>
    /// Handles Wireless configuration
    /// </summary>
    [Obsolete("Wireless is phasing out from 2011/10/27. Non-host side conversion is stopped since the dynamic conversion menu is removed from context menu.", true)]
    public class WirelessConfigureManager : ConfigurationManager
    {
        #region Config Element
        private const string CONFIG_ELEMENT = "ElvaRiaWireless";

        private const string ADDRESS_ELEMENT = "ServerAddress";
        #endregion

        /// <summary>
        /// Gets the server information or Returns null if none exists or Throws an exception if there is error.
        /// </summary>
        /// <returns></returns>
        public ServerInfo GetServerInfo()
        {
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;
            string prefex = null;

            LoadXmlDocument(out xmlDoc, out nsMgr, out prefex);

            // Null covers both a missing document and, below, a missing or empty address.
            if (xmlDoc == null) return null;

            string xPath = string.Format("/{0}:{1}/{0}:{2}", prefex, ROOT_ELEMENT, CONFIG_ELEMENT);
            // This takes the first ElvaRiaWireless element, which is the most recently saved one,
            // because SaveServerInfo inserts new entries first.
            XmlElement config = (XmlElement)xmlDoc.SelectSingleNode(xPath, nsMgr);

            if (config != null)
            {
                // Only the newest entry is checked; an empty address there yields null even if
                // older entries hold one.
                XmlElement element = (XmlElement)config.SelectSingleNode(string.Format("{0}:{1}", prefex, ADDRESS_ELEMENT), nsMgr);

                if (element != null && !string.IsNullOrEmpty(element.InnerText))
                {
                    return new ServerInfo() { Address = element.InnerText };
                }
            }

            return null;
        }

        /// <summary>
        /// Saves the selected server.
        /// </summary>
        /// <param name="svrInfo"></param>
        public void SaveServerInfo(ServerInfo svrInfo)
        {
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;
            string prefex = null;

            LoadXmlDocument(out xmlDoc, out nsMgr, out prefex);

            XmlElement newConfig = CreateServerInfoElement(xmlDoc, nsMgr, svrInfo);

            string xPath = string.Format("/{0}:{1}/{0}:{2}", prefex, ROOT_ELEMENT, CONFIG_ELEMENT);

            // Captured before the insert, so the new entry is not part of the removal loop.
            XmlNodeList oldConfigList = xmlDoc.SelectNodes(xPath, nsMgr);

            if (oldConfigList != null && oldConfigList.Count > 0)
            {
                // Example: with stored addresses [A, B], saving B gives [B(new), A, B(old)], and
                // the loop then removes B(old), leaving [B, A].
                xmlDoc.DocumentElement.InsertBefore(newConfig, (XmlElement)oldConfigList[0]);

                foreach (XmlElement oldConfig in oldConfigList)
                {
                    XmlElement element = (XmlElement)oldConfig.SelectSingleNode(string.Format("{0}:{1}", prefex, ADDRESS_ELEMENT), nsMgr);

                    // Addresses match only on exact, case-sensitive text.
                    if (element != null && element.InnerText == svrInfo.Address)
                    {
                        xmlDoc.DocumentElement.RemoveChild(oldConfig);
                    }
                }
            }
            else
            {
                xmlDoc.DocumentElement.AppendChild(newConfig);
            }

            // An exception earlier in this method propagates before anything is written.
            this.SaveConfigureDocument(xmlDoc);
        }

        /// <summary>
        /// Creates the selected server element to be saved.
        /// </summary>
        /// <param name="xmlDoc"></param>
        /// <param name="nsMgr"></param>
        /// <param name="svrInfo"></param>
        /// <returns></returns>
        private XmlElement CreateServerInfoElement(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, ServerInfo svrInfo)
        {
            // Created in the root's namespace so the prefixed XPath in the get and save methods
            // finds it.
            XmlElement newConfig = xmlDoc.CreateElement(CONFIG_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);

            XmlElement element = xmlDoc.CreateElement(ADDRESS_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
            element.InnerText = svrInfo.Address;
            newConfig.AppendChild(element);

            return newConfig;
        }
    }
}
