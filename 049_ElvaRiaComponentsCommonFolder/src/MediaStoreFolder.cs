/*
 * Exposes the MediaStore folder as one shared IFolder, reached through Instance because the
 * constructor is private. Its name comes from resources, its path is "MediaStore", and IsEnabled
 * follows the EnableMediaStore setting.
 */
using System.Linq.Expressions;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Components.Configuration;

namespace ElvaRia.Components.CommonFolder
{
    public class MediaStoreFolder : IFolder
    {
        private MediaStoreFolder()
        {
            
        }

        public static readonly MediaStoreFolder Instance = new MediaStoreFolder();

        #region IFolder Members
        

        public string Name
        {
            get { return Properties.Resources.MediaStoreFolderName; }
        }

        public bool IsEnabled
        {
            get { return Settings.Default.EnableMediaStore; }
        }

        public string Path
        {
            get { return "MediaStore"; }
        }
        #endregion
    }
}
