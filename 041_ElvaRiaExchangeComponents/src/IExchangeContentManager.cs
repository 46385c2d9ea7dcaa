using System;
using System.Collections.Generic;

namespace ElvaRia.Exchange.Components
{
    using ElvaRiaPackageUtil;

    /// <summary>
    /// Asset cache, legacy cache and working folder are separate stores. AssetExists consults only
    /// the working folder.
    /// </summary>
    public interface IExchangeContentManager
    {
        ExchangeAsset GetAssetInfo(string assetId);

        IEnumerable<ExchangeAsset> GetAllAssetInfo();

        void SaveAssetInfo(ExchangeAsset asset);

        void SaveAssetToShare(ExchangeAsset asset, string filePath, bool fileEncrypted, IServiceProvider parentProvider, string comment);

        bool AssetExists(string assetId);

        /// <summary>
        /// This method do not have the uploading logic, it must be invoked when the 
        /// content manager is not a Push to Exchange tool.
        /// </summary>
        void SaveAssetMetadataToShare(ClkPackage clkPkg, string baseUrlName, string comment);

        /// <summary>
        /// Reads the file that MoveToLegacyAssetFolder put in place. Returns null when it is
        /// missing or empty.
        /// </summary>
        ExchangeAsset GetLegacyAssetInfo(string assetId);

        void MoveToLegacyAssetFolder(string assetId);
    }
}
