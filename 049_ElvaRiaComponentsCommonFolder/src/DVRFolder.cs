/*
 * Exposes the DVR folder as one shared IFolder, reachable only through Instance. Its name comes
 * from resources and its relative path is "dvr", while IsEnabled follows the EnableRecorder
 * setting each time it is read.
 */
using System.Linq.Expressions;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Components.Configuration;

namespace ElvaRia.Components.CommonFolder
{
    public class DVRFolder : IFolder
    {
         private DVRFolder()
        {
            
        }

        public static readonly DVRFolder Instance = new DVRFolder();

        #region IFolder Members
        

        public string Name
        {
            get { return Properties.Resources.DVRFolderName; }
        }

        public bool IsEnabled
        {
            get { return Settings.Default.EnableRecorder; }
        }

        public string Path
        {
            get { return "dvr"; }
        }
        #endregion
    }
}
