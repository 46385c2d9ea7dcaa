/*
 * Exposes the Workspace folder as one shared IFolder reached through Instance. Its name comes from
 * resources, its relative path is "Workspace", and IsEnabled is always true without consulting any
 * setting.
 */
using System.Linq.Expressions;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Components.Configuration;

namespace ElvaRia.Components.CommonFolder
{
    public class WorkspaceFolder : IFolder
    {
        private WorkspaceFolder()
        {
            
        }

        public static readonly WorkspaceFolder Instance = new WorkspaceFolder();

        #region IFolder Members

        public string Name
        {
            get { return Properties.Resources.WorkspaceFolderName; }
        }

        public bool IsEnabled
        {
            get { return true; }
        }

        public string Path
        {
            get { return "Workspace"; }
        }
        #endregion
    }
}
