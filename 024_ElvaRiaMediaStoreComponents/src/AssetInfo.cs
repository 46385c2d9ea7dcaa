using System;
using System.Collections.Generic;

namespace ElvaRia.MediaStore.Components
{
	/// <summary>
	/// A MediaStore asset as kept in the local records, with its shared copies.
	/// </summary>
	public class AssetInfo
	{
		public int CvcId { get; set; }

		public string Id { get; set; }

		public string ItemCode { get; set; }

		public DateTime ModificationTime { get; set; }

		public string Title { get; set; }

		public string Version { get; set; }

		public List<AssetSharedInfo> SharedInfo { get; } = new List<AssetSharedInfo>();
	}

	/// <summary>
	/// One shared copy of an asset, with the imports made from it.
	/// </summary>
	public class AssetSharedInfo
	{
		public string Id { get; set; }

		public DateTime CreationTime { get; set; }

		public List<AssetImportInfo> ImportInfo { get; } = new List<AssetImportInfo>();
	}

	/// <summary>
	/// What the MediaStore service knows of the customer.
	/// </summary>
	public class CustomerInfo
	{
		public int CentralId { get; set; }

		public string Country { get; set; }

		public string Institution { get; set; }

		public Guid MediaStoreId { get; set; }

		public string Name { get; set; }

		public bool Valid { get; set; }
	}
}
