/*
 * Supplies grouped label and value info of the kind AdminInfoViewModel carries.
 * LocalCacheInfoService implements it as a singleton.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Networking;
using ElvaRia.LocalCache.Web.Models;

namespace ElvaRia.LocalCache.Web.Services
{
    public interface ILocalCacheInfoService
    {
        Task<ICollection<LocalCacheInfoGroup>> GetInfoAsync();
    }
}
