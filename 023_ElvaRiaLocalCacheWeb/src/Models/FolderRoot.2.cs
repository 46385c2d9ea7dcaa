/*
 * Folder listing for one directory, with its parent, its subfolders and whether it holds files;
 * SystemHelper.GetFolder fills it.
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
