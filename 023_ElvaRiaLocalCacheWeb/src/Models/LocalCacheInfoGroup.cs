/*
 * A headed group of label and content items. Content stays null until set, as
 * LocalCacheInfoService does with an initializer.
 */
using System.Collections.Generic;

namespace ElvaRia.LocalCache.Web.Models
{
    public class LocalCacheInfoGroup
    {
        public LocalCacheInfoGroup(string heading)
        {
            Heading = heading;
        }
        
        public string Heading { get; set; }
        public List<LocalCacheInfoItem> Content { get; set; }
    }
}
