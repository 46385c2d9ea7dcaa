/*
 * Builds cache-busting asset URLs by appending an MD5 hash of the embedded file's contents as a v
 * query value. Each path is hashed once, and the result is kept for the helper's lifetime.
 */
using System.Collections.Concurrent;
using System.IO;
using ElvaRia.LocalCache.Common.Hashing;
using Microsoft.Extensions.FileProviders;

namespace ElvaRia.LocalCache.Web.Utils
{
    public class AssetHelper
    {
        private readonly IFileProvider _fileProvider;
        private readonly ConcurrentDictionary<string, string> _cache = new ConcurrentDictionary<string, string>();
        
        public AssetHelper(IFileProvider fileProvider)
        {
            _fileProvider = fileProvider;
        }

        public string GetFileHash(string filePath)
        {
            IFileInfo fileInfo = _fileProvider.GetFileInfo(filePath);

            if (!fileInfo.Exists)
            {
                throw new FileNotFoundException("Could not find asset", filePath);
            }
            
            using (var stream = fileInfo.CreateReadStream())
            {   
                return HashGenerators.MD5.Hash(stream);
            }
        }

        public string Url(string file)
        {
            // For example, css/site.css becomes css/site.css?v= followed by its hash. A missing
            // file throws on every call, because nothing is cached for it.
            return $"{file}?v={_cache.GetOrAdd(file, GetFileHash)}";
        }
    }
}
