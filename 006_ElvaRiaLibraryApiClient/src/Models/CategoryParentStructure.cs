/*
 * A category linked upward through its parent chain and downward to navigation child items.
 */
using System.Collections.Generic;

namespace ElvaRia.Library.Api.Client.Models
{
    public class CategoryParentStructure : MasterCategory {

        public CategoryParentStructure ParentCategory { get; set; }

        public List<MasterCategoryNavItem> Children { get; set; }
    }
}
