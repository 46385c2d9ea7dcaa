/*
 * Turns Asset and Import XML elements back into ExchangeAsset and ExchangeInstalledAsset objects,
 * the reverse of what ExchangeLocalContentManager writes. The two methods call each other and pass
 * level minus one on each hop. A call at level zero returns null, so parsing stops instead of
 * following nested Asset elements without end. Missing attributes fall back to defaults, while
 * malformed numbers or dates make Parse throw to the caller.
 */
using System;
using System.Linq;
using System.Xml.Linq;

namespace ElvaRia.Exchange.Components
{
    internal static class XElementExtension
    {
        /// <summary>
        /// From the default level 2 the chain is Asset (2), then Import (1), then nested Asset (0,
        /// which returns null), so an Import's own nested Asset is never read from here.
        /// </summary>
        public static ExchangeAsset GetAssetInfo(this XElement assetElement, int level = 2)
        {
            // We only propgate 2 level deep.
            if (level <= 0)
            {
                return null;
            }

            // Every attribute is optional; without it the field keeps 0, null or DateTime's
            // default value.
            ulong assetId = 0;
            XAttribute assetAttr = assetElement.Attribute(XName.Get("id"));
            if (assetAttr != null)
            {
                // ulong.Parse throws on non-numeric or negative text such as "-1" rather than
                // falling back to 0.
                assetId = ulong.Parse(assetAttr.Value);
            }

            string title = null;
            XAttribute titleAttr = assetElement.Attribute(XName.Get("title"));
            if (titleAttr != null)
            {
                title = titleAttr.Value;
            }

            DateTime broadcastTime = new DateTime();
            XAttribute broadcastTimeAttr = assetElement.Attribute(XName.Get("broadcastTime"));
            if (broadcastTimeAttr != null)
            {
                // DateTime.Parse uses the current culture, so the stored text must be readable
                // under the culture doing the reading.
                broadcastTime = DateTime.Parse(broadcastTimeAttr.Value);
            }

            string description = null;
            XAttribute descAttr = assetElement.Attribute(XName.Get("description"));
            if (descAttr != null)
            {
                description = descAttr.Value;
            }

            string channel = null;
            XAttribute channelAttr = assetElement.Attribute(XName.Get("channel"));
            if (channelAttr != null)
            {
                channel = channelAttr.Value;
            }

            string category = null;
            XAttribute cateAttr = assetElement.Attribute(XName.Get("category"));
            if (cateAttr != null)
            {
                category = cateAttr.Value;
            }

            string region = null;
            XAttribute regionAttr = assetElement.Attribute(XName.Get("region"));
            if (regionAttr != null)
            {
                region = regionAttr.Value;
            }

            // default version is 1.0, which means to the ImportDataSet.xml without version properity.
            string version = "1.0";
            XAttribute versionAttr = assetElement.Attribute(XName.Get("version"));
            if (versionAttr != null)
            {
                version = versionAttr.Value;
            }

            ExchangeAsset assetInfo = new ExchangeAsset()
            {
                Id = assetId,
                Title = title,
                BroadcastTime = broadcastTime,
                Description = description,
                ChannelName = channel,
                CategoryName = category,
                RegionName = region,
                Version = version,
            };

            // Only the last direct Imports child is read, and only its direct Import children.
            XElement importsElement = assetElement.Elements(XName.Get("Imports")).LastOrDefault();
            // With no direct Imports child, the asset comes back with an empty InstalledAssets
            // list.
            if (importsElement != null)
            {
                foreach (var importElement in importsElement.Elements(XName.Get("Import")))
                {
                    ExchangeInstalledAsset importInfo = GetInstalledAssetInfo(importElement, level - 1);
                    if (importInfo != null)
                    {
                        // Any nested asset that was parsed is replaced by a reference back to the
                        // asset being built, so each kept import points at its parent.
                        importInfo.Asset = assetInfo;
                    }

                    // Imports with an id of 0 or below, including those missing the attribute, are
                    // dropped, and a repeated id keeps only its first entry; ids 3, 0, 3, 5 give 3
                    // and 5.
                    if ((importInfo != null) && (importInfo.Id > 0))
                    {
                        ExchangeInstalledAsset otherImportInfo = assetInfo.InstalledAssets.FirstOrDefault(
                            (a) => { return a.Id == importInfo.Id; });
                        if (otherImportInfo == null)
                        {
                            assetInfo.InstalledAssets.Add(importInfo);
                        }
                    }
                }
            }

            return assetInfo;
        }

        public static ExchangeInstalledAsset GetInstalledAssetInfo(this XElement installedAssetElement, int level = 2)
        {
            // We only propgate 2 level deep.
            if (level <= 0)
            {
                return null;
            }

            int importId = 0;
            XAttribute idAttr = installedAssetElement.Attribute(XName.Get("id"));
            if (idAttr != null)
            {
                importId = int.Parse(idAttr.Value);
            }

            DateTime importTime = new DateTime();
            XAttribute timeAttr = installedAssetElement.Attribute(XName.Get("importTime"));
            if (timeAttr != null)
            {
                importTime = DateTime.Parse(timeAttr.Value);
            }

            ExchangeAsset asset = null;
            // This takes the last Asset in document order at any depth below the Import, not only
            // a direct child.
            XElement assetElement = installedAssetElement.Descendants(XName.Get("Asset")).LastOrDefault();
            if (assetElement != null)
            {
                // From a direct call with the default level 2, the nested asset is parsed at level
                // 1. Its own imports then reach level 0 and come back null, so it ends up with no
                // imports.
                asset = GetAssetInfo(assetElement, level - 1);
            }

            return new ExchangeInstalledAsset()
            {
                Id = importId,
                CreationTime = importTime,
                Asset = asset,
            };
        }
    }
}
