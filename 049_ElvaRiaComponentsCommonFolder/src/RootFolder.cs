/*
 * Supplies the root folder's display name from resources. Unlike the folder classes, it is not an
 * IFolder.
 */
using System.Linq.Expressions;
using ElvaRia.Components.CommonFolder;

namespace ElvaRia.Components.CommonFolder
{
    public class RootFolder
    {
        public static readonly RootFolder Instance = new RootFolder();
        public RootFolder()
        {
        }

        public string Name
        {
            get { return ElvaRia.Components.CommonFolder.Properties.Resources.RootFolderName; }
        }
    }
}
