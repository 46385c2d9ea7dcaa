using System.Collections.Generic;

namespace ElvaRia.MediaStore.Components
{
	/// <summary>
	/// Local records of MediaStore assets pushed into the library, one XML file per asset id.
	/// </summary>
	public interface IMediaStoreAssetManager
	{
		void SaveAssetInfo(AssetInfo assetInfo);

		AssetInfo GetAssetInfo(string assetId);

		IEnumerable<AssetInfo> GetAllAssetInfo(string assetId);

		IEnumerable<string> GetAllAssetId();

		IEnumerable<AssetInfo> GetAllAssets();

		bool HasAssetExisted(string assetId);
	}
}
