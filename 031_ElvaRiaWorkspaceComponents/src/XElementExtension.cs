/*
 * Turns asset XML into WorkspaceAsset objects. GetAssetInfo reads an asset element's attributes
 * and its Import children, and GetInstalledAssetInfo reads an Import element and the last Asset
 * element nested inside it. The two methods call each other, each passing level minus one, and a
 * call with level 0 or less returns null.
 */
using System;
using System.Linq;
using System.Xml.Linq;

namespace ElvaRia.Workspace.Components
{
    static class XElementExtension
    {
        /// <summary>
        /// With the default level 2, the imports are read at level 1 and their nested assets at
        /// level 0, which come back null, so recursion stops after one hop.
        /// </summary>
        public static WorkspaceAsset GetAssetInfo(this XElement assetElement, int level = 2)
        {
            if (level <= 0)
                return null;

            string assetId = null;
            var idAttribute = assetElement.Attribute("id");
            // An empty id attribute is treated like a missing one, so Id stays null.
            if (idAttribute != null && !string.IsNullOrEmpty(idAttribute.Value))
                assetId = idAttribute.Value;

            string assetTitle = null;
            var titleAttribute = assetElement.Attribute("title");
            if (titleAttribute != null)
                assetTitle = titleAttribute.Value;
            string desc = null;
            var descriptionAttribute = assetElement.Attribute("description");
            if (descriptionAttribute != null)
                desc = descriptionAttribute.Value;
            string category = null;
            var categoryNameAttribute = assetElement.Attribute("category");
            if (categoryNameAttribute != null)
                category = categoryNameAttribute.Value;
            // Version falls back to "1.0" when the attribute is absent, while title, description
            // and category stay null.
            string version = "1.0";
            var versionAttribute = assetElement.Attribute("version");
            if (versionAttribute != null)
                version = versionAttribute.Value;

            var assetInfo = new WorkspaceAsset
                                {
                                    CategoryName = category,
                                    Description = desc,
                                    Id = assetId,
                                    Title = assetTitle,
                                    Version = version
                                };

            // Only the last direct Imports child is read, and only its direct Import children.
            var importsElement = assetElement.Elements("Imports").LastOrDefault();
            if (importsElement != null)
            {
                var installedAssetElements = importsElement.Elements("Import");
                foreach (var installedAssetElement in installedAssetElements)
                {
                    var installedAssetInfo = GetInstalledAssetInfo(installedAssetElement, level - 1);
                    if (installedAssetInfo != null)
                    {
                        // Replaces whatever Asset the import parsed with the parent, so each kept
                        // import points back to the asset that lists it.
                        installedAssetInfo.Asset = assetInfo;
                        // Imports with an id of 0 or less, including those with no id attribute,
                        // are dropped. A later import whose id is already in the list is skipped,
                        // so the first one wins.
                        if (installedAssetInfo != null && installedAssetInfo.Id > 0)
                        {
                            var existed = assetInfo.InstalledAssets.FirstOrDefault(a => a.Id == installedAssetInfo.Id);
                            if (existed == null)
                                assetInfo.InstalledAssets.Add(installedAssetInfo);
                        }
                    }
                }
            }
            return assetInfo;
        }

        public static WorkspaceInstalledAsset GetInstalledAssetInfo(this XElement installedAssetElement, int level = 2)
        {
            if (level <= 0)
                return null;

            int assetId = 0;
            var idAttribute = installedAssetElement.Attribute("id");
            if (idAttribute != null)
                assetId = int.Parse(idAttribute.Value);
            DateTime importTime = new DateTime();
            var creationTimeAttribute = installedAssetElement.Attribute("importTime");
            // Without importTime, CreationTime keeps the default DateTime value. DateTime.Parse
            // uses the current culture and throws on text it cannot read.
            if (creationTimeAttribute != null)
                importTime = DateTime.Parse(creationTimeAttribute.Value);

            WorkspaceAsset relatedAssetInfo = null;
            // Descendants searches the whole subtree, unlike the direct-child lookup in
            // GetAssetInfo, and the last Asset in document order is used.
            var assetElement = installedAssetElement.Descendants("Asset").LastOrDefault();
            if (assetElement != null)
            {
                relatedAssetInfo = assetElement.GetAssetInfo(level - 1);
            }
            return new WorkspaceInstalledAsset
                        {
                            Id = assetId,
                            CreationTime = importTime,
                            Asset = relatedAssetInfo,
                        };
        }
    }
}
