/*
 * A tree node for category navigation, holding a media count and children of the same type.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.Library.Api.Client.Models
{
    public class MasterCategoryNavItem
    {
        public MasterCategoryNavItem()
        {
            // New nodes start with Status 1 and an empty Children list, so a leaf needs no null
            // check.
            Status = 1;
            Children = new List<MasterCategoryNavItem>();
        }
        public UInt64 Id { get; set; }
        public string Name { get; set; }
        public int MediaCount { get; set; }
        public DateTime DateCreated { get; set; }
        public Boolean Deleted { get; set; }
        public int TypeId { get; set; }
        public byte Status { get; set; }
        public List<MasterCategoryNavItem> Children { get; set; }
    }
}
