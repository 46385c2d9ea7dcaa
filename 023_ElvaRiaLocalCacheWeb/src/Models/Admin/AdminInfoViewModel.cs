using System.Collections.Generic;
using ElvaRia.LocalCache.Web.Utils;

namespace ElvaRia.LocalCache.Web.Models.Admin
{
    public class AdminInfoViewModel : AdminViewModel
    {
        public ICollection<LocalCacheInfoGroup> Data { get; set; }

        /// <summary>
        /// Emits Data with camel-case keys, e.g. heading, content and label.
        /// </summary>
        public string ToJson()
        {
            return JsonHelper.ToJson(Data);
        }
    }
}
