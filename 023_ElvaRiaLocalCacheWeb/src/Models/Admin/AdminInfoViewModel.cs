using System.Collections.Generic;
using ElvaRia.LocalCache.Web.Utils;

namespace ElvaRia.LocalCache.Web.Models.Admin
{
    /// <summary>
    /// Information page model whose data is also handed to the page as JSON.
    /// </summary>
    public class AdminInfoViewModel : AdminViewModel
    {
        public ICollection<LocalCacheInfoGroup> Data { get; set; }

        /// <summary>
        /// Emits Data with camel-case keys, e.g. heading, content and label.
        /// Uses the shared camel-case settings.
        /// </summary>
        public string ToJson()
        {
            return JsonHelper.ToJson(Data);
        }
    }
}
