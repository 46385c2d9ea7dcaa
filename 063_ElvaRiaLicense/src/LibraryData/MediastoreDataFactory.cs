using System;
using System.Collections.Generic;
using System.Configuration;
using System.Xml;

namespace ElvaRia.License.LibraryData
{
    /// <summary>
    /// Gives the data service of a Media Store library; the store API's address is the appSetting
    /// "mediastoreApiUrl".
    /// </summary>
    public class MediastoreDataFactory
    {
        public MediastoreDataService GetMediastoreDataService(string libraryName)
        {
            return new MediastoreDataService(ConfigurationManager.AppSettings["mediastoreApiUrl"], libraryName);
        }
    }

    /// <summary>
    /// Lists the item codes that the Media Store sells in one store library (e.g. "AU-MediaStore").
    /// </summary>
    public class MediastoreDataService
    {
        private readonly string _apiUrl;
        private readonly string _libraryName;

        public MediastoreDataService(string apiUrl, string libraryName)
        {
            _apiUrl = apiUrl;
            _libraryName = libraryName;
        }

        /// <summary>
        /// Asks the store's Library/GetItemCodes call; a reply whose IsValid is not "true" lists nothing.
        /// </summary>
        public IEnumerable<string> GetItemCodes()
        {
            if (string.IsNullOrEmpty(_apiUrl))
                throw new ConfigurationErrorsException("The appSetting mediastoreApiUrl is not set.");

            string url = string.Format("{0}/Api/1.1/Library/GetItemCodes?Library={1}&Format=xml",
                _apiUrl.TrimEnd('/'), Uri.EscapeDataString(_libraryName));

            XmlDocument result = new XmlDocument();
            using (XmlReader reader = XmlReader.Create(url, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit }))
            {
                result.Load(reader);
            }

            var itemCodes = new List<string>();
            XmlNode isValid = result.GetElementsByTagName("IsValid").Item(0);
            if (isValid != null && isValid.InnerText == "true")
            {
                foreach (XmlNode itemCode in result.GetElementsByTagName("ItemCode"))
                    itemCodes.Add(itemCode.InnerText);
            }
            return itemCodes;
        }
    }
}
