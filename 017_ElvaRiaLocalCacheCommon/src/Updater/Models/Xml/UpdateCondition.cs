/*
 * XML updateCondition element whose attributes give a target path plus base and update versions
 * and build numbers; UpdaterTaskFactory filters on BaseBuildNumber and builds tasks from Target
 * and UpdateBuildNumber.
 */
using System.Xml.Serialization;

namespace ElvaRia.LocalCache.Common.Updater.Models.Xml
{
    [XmlType(TypeName = "updateCondition")]
    public class UpdateCondition
    {
        [XmlAttribute(AttributeName = "target")]
        public string Target { get; set; }
        
        [XmlAttribute(AttributeName = "baseVersion")]
        public string BaseVersion { get; set; }
        
        [XmlAttribute(AttributeName = "baseBuildNumber")]
        public uint BaseBuildNumber { get; set; }
        
        [XmlAttribute(AttributeName = "updateVersion")]
        public string UpdateVersion { get; set; }
        
        [XmlAttribute(AttributeName = "updateBuildNumber")]
        public uint UpdateBuildNumber { get; set; }
    }
}
