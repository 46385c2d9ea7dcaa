/*
 * XML model for the config update section; it holds only the inherited update conditions.
 */
using ElvaRia.LocalCache.Common.Updater.Models.Xml.Primitives;

namespace ElvaRia.LocalCache.Common.Updater.Models.Xml
{
    public class ConfigUpdate : BaseUpdateModel
    {
    }
}
