/*
 * Reads asset, share and import records from XML elements into their info objects, and the share
 * manager uses the asset and share readers when it parses cache files. Each reader looks up
 * attributes by name and keeps a default when one is absent. Numbers and times are read with
 * int.Parse and DateTime.Parse, so malformed text throws FormatException rather than falling back
 * to the default.
 */
using System;
using System.Xml.Linq;
using ElvaRia.MediaStore.Components.Controllers;

namespace ElvaRia.MediaStore.Components
{
	public class AssetImportInfo
	{
		public int Id { get; set; }

		public DateTime ImportTime { get; set; }
	}

	static internal class XElementExtension
	{
		/// <summary>
		/// A level at or below zero returns null, and any positive level gives the same result.
		/// Absent attributes leave CvcId at 0, Id null, ModificationTime at DateTime.MinValue,
		/// Title and ItemCode null, and Version "1.0".
		/// </summary>
		public static AssetInfo GetAssetInfo(this XElement assetElement, int level = 2)
		{
			if (level <= 0)
				return null;

			var cvcId = 0;
			var cvcIdAttr = assetElement.Attribute("cvcId");
			if (cvcIdAttr != null)
			{
				cvcId = int.Parse(cvcIdAttr.Value);
			}

			string id = null;
			var idAttr = assetElement.Attribute("id");
			// An empty id attribute is treated like a missing one and gives null.
			if (idAttr != null && string.IsNullOrEmpty(idAttr.Value) == false)
			{
				id = idAttr.Value;
			}

			string itemCode = null;
			var itemCodeAttr = assetElement.Attribute("itemCode");
			if (itemCodeAttr != null)
			{
				itemCode = itemCodeAttr.Value;
			}

			var modificationTime = new DateTime();
			var modificationTimeAttr = assetElement.Attribute("modificationTime");
			if (modificationTimeAttr != null)
			{
				// The share manager writes this attribute through SetAttributeValue, which stores
				// a DateTime in ISO 8601 form, and DateTime.Parse accepts that form.
				modificationTime = DateTime.Parse(modificationTimeAttr.Value);
			}

			string title = null;
			var titleAttr = assetElement.Attribute("title");
			if (titleAttr != null)
			{
				title = titleAttr.Value;
			}

			// No writer in the share manager emits a version attribute, so assets saved there read
			// back as "1.0".
			var version = "1.0";
			var versionAttr = assetElement.Attribute("version");
			if (versionAttr != null)
			{
				version = versionAttr.Value;
			}

			return new AssetInfo()
			{
				CvcId = cvcId,
				Id = id,
				ItemCode = itemCode,
				ModificationTime = modificationTime,
				Title = title,
				Version = version
			};
		}

		/// <summary>
		/// A missing id leaves null and a missing creationTime leaves DateTime.MinValue; unlike
		/// GetAssetInfo, an empty id stays an empty string.
		/// </summary>
		public static AssetSharedInfo GetAssetSharedInfo(this XElement sharedElement)
		{
			string id = null;
			var idAttr = sharedElement.Attribute("id");
			if (idAttr != null)
			{
				id = idAttr.Value;
			}

			var creationTime = new DateTime();
			var creationTimeAttr = sharedElement.Attribute("creationTime");
			if (creationTimeAttr != null)
			{
				creationTime = DateTime.Parse(creationTimeAttr.Value);
			}

			return new AssetSharedInfo()
			{
				CreationTime = creationTime,
				Id = id,
			};
		}

		/// <summary>
		/// Id defaults to 0 and ImportTime to DateTime.MinValue when their attributes are absent.
		/// </summary>
		public static AssetImportInfo GetAssetImportInfo(this XElement importElement)
		{
			var id = 0;
			var idAttr = importElement.Attribute("id");
			if (idAttr != null)
			{
				id = int.Parse(idAttr.Value);
			}

			var importTime = new DateTime();
			var importTimeAttr = importElement.Attribute("importTime");
			if (importTimeAttr != null)
			{
				importTime = DateTime.Parse(importTimeAttr.Value);
			}

			return new AssetImportInfo()
			{
				Id = id,
				ImportTime = importTime,
			};
		}

	}

}
