/*
 * Folder listing entry that adds its parent, its child folders and whether it holds files.
 */
using System.Collections.Generic;

namespace ElvaRia.LocalCache.Web.Models
{
    public class FolderRoot : Folder
    {
        public Folder Parent { get; set; }
        public IEnumerable<Folder> Children { get; set; }
        public bool ContainsFiles { get; set; }
    }
}
