/*
 * Provides one shared IFolder that is always enabled and uses the fixed name "SubjectName" instead
 * of a resource string. It reports the same "MediaStore" path as MediaStoreFolder, so code keyed
 * by Path cannot tell the two apart.
 */
using System.Linq.Expressions;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Components.Configuration;

namespace ElvaRia.Components.CommonFolder
{
    public class MediaStoreSubFolder : IFolder
    {
        private MediaStoreSubFolder()
        {
            
        }

        public static readonly MediaStoreSubFolder Instance = new MediaStoreSubFolder();

        #region IFolder Members
        

        public string Name
        {
            get { return "SubjectName"; }
        }

        public bool IsEnabled
        {
            get { return true; }
        }

        public string Path
        {
            get { return "MediaStore"; }
        }
        #endregion
    }
}
