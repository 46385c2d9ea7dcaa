/*
 * Declares what a workspace content manager offers: looking up, listing and checking asset
 * records, saving them, publishing an asset file or package metadata to a share, and updating a
 * working-folder item.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.Workspace.Components
{
    public interface IWorkspaceContentManager
    {
        WorkspaceAsset GetAssetInfo(string assetId);
        IEnumerable<WorkspaceAsset> GetAllAssetInfo();
        void SaveAssetInfo(WorkspaceAsset asset);
        void SaveAssetToShare(WorkspaceAsset asset, string filePath, bool fileEncrypted, IServiceProvider parentProvider, string comment);
        bool AssetExists(string assetId);
        void UpdateWorkingFolderItem(string assetId);

        void SaveAssetMetadataToShare(ElvaRiaPackageUtil.ClkPackage clkPkg, string baseUrlName, string comment);
    }
}
