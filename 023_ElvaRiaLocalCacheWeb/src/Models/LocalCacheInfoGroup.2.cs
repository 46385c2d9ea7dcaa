/*
 * Named group of label and content rows for the info page; the constructor does not set Content,
 * so it stays null until assigned.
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
