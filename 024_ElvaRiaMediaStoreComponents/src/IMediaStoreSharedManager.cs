using System.Collections.Generic;

namespace ElvaRia.MediaStore.Components
{
	/// <summary>
	/// Shared copies of MediaStore assets and the metadata handed to the MediaStore share.
	/// </summary>
	public interface IMediaStoreSharedManager
	{
		IEnumerable<AssetInfo> GetAssetInfo(AssetSharedInfo sharedInfo);

		AssetSharedInfo GetSharedInfo(string sharedId);

		IEnumerable<AssetSharedInfo> GetSharedInfo();

		IEnumerable<AssetSharedInfo> GetSharedInfos(string assetId);

		void SaveSharedInfo(AssetSharedInfo sharedInfo, AssetInfo assetInfo);

		void SaveAssetMetadataToShare(ElvaRiaPackageUtil.ClkPackage clkPkg, string baseUrlName, string comment);
	}
}
