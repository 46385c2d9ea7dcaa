/*
 * Exposes the folder with path "247" as one shared IFolder. Its name comes from resources, and
 * IsEnabled follows the Enable247Manager setting, read on each call.
 */
using System.Linq.Expressions;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Components.Configuration;

namespace ElvaRia.Components.CommonFolder
{
    public class _247Folder : IFolder
    {
        private _247Folder()
        {
            
        }

        public static readonly _247Folder Instance = new _247Folder();

        #region IFolder Members

        public string Name
        {
            get { return Properties.Resources._247FolderName; }
        }

        public bool IsEnabled
        {
            get { return Settings.Default.Enable247Manager; }
        }

        public string Path
        {
            get { return "247"; }
        }
        #endregion
    }
}
