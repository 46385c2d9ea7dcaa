using System;
using System.Collections.Generic;

namespace ElvaRia.Workspace.Components
{
    /// <summary>
    /// A ElvaRia asset or content. e.g. Picture, Document, Film, Simulator, Acitivity, Student.
    /// </summary>
    public class WorkspaceAsset
    {
        /// <summary>
        /// The unique identifier of the asset in elvaRia (universal). e.g. Film-123, Activity-456.
        /// </summary>
        public string Id { get; set; }
        /// <summary>
        /// The title of the asset
        /// </summary>
        public string Title { get; set; }
        /// <summary>
        /// The description of the asset
        /// </summary>
        public string Description { get; set; }
        /// <summary>
        /// The category name of the asset
        /// </summary>
        public string CategoryName { get; set; }
        /// <summary>
        /// The information of installed assets related to this asset.
        /// </summary>
        public List<WorkspaceInstalledAsset> InstalledAssets { get; set; }
        /// <summary>
        /// The version of the asset
        /// </summary>
        public string Version { get; set; }

        /// <summary>
        /// The list starts empty so the parser can add imports without a null check.
        /// </summary>
        public WorkspaceAsset()
        {
            InstalledAssets = new List<WorkspaceInstalledAsset>();
        }

    }

    /// <summary>
    /// An installed asset
    /// </summary>
    public class WorkspaceInstalledAsset
    {
        /// <summary>
        /// The unique identifier of the asset in local catalog
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// The creation time of the installed asset
        /// </summary>
        public DateTime CreationTime { get; set; }
        /// <summary>
        /// The information of asset which this installed asset refers to.
        /// </summary>
        public WorkspaceAsset Asset { get; set; }
    }
}
