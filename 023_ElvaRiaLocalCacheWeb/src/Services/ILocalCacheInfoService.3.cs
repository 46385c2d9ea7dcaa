/*
 * Contract for asynchronously loading the grouped cache details that the admin Information page
 * shows.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Web.Models;

namespace ElvaRia.LocalCache.Web.Services;

public interface ILocalCacheInfoService
{
    Task<ICollection<LocalCacheInfoGroup>> GetInfoAsync();
}
