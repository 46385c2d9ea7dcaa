/*
 * Shared XML shape for update sections, where each repeated updateCondition child element becomes
 * one list entry.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ElvaRia.LocalCache.Common.Updater.Models.Xml.Primitives
{
    public class BaseUpdateModel
    {
        [XmlElement(ElementName = "updateCondition")]
        public List<UpdateCondition> UpdateConditions { get; set; }
    }
}
