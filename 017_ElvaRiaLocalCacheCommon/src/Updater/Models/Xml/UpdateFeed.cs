/*
 * Root of the XML update feed, with dataUpdateTask and configUpdateTask sections that
 * UpdaterTaskFactory turns into tasks.
 */
using System.Xml.Serialization;

namespace ElvaRia.LocalCache.Common.Updater.Models.Xml
{
    [XmlType(TypeName = "updateFeed")]
    public class UpdateFeed
    {
        [XmlElement(ElementName = "dataUpdateTask")]
        public DataUpdate DataUpdateTask { get; set; }

        [XmlElement(ElementName = "configUpdateTask")]
        public ConfigUpdate ConfigUpdateTask { get; set; }
    }
}
