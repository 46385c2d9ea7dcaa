/*
 * Builds cache-busting asset URLs. It appends an MD5 hash of the file's contents, read through the
 * injected file provider and computed once per path.
 */
using System.Collections.Concurrent;
using System.IO;
using ElvaRia.LocalCache.Common.Hashing;
using Microsoft.Extensions.FileProviders;
using HashGenerators_MD5 = ElvaRia.LocalCache.Common.Hashing.HashGenerators.MD5;

namespace ElvaRia.LocalCache.Web.Utils
{
    public class AssetHelper
    {
        private readonly IFileProvider _fileProvider;
        /// <summary>
        /// Hashes are kept for the lifetime of this instance, which is registered as a singleton,
        /// so a file changed after its first lookup keeps its old hash.
        /// </summary>
        private readonly ConcurrentDictionary<string, string> _cache = new ConcurrentDictionary<string, string>();

        public AssetHelper(IFileProvider fileProvider)
        {
            _fileProvider = fileProvider;
        }

        public string GetFileHash(string filePath)
        {
            var fileInfo = _fileProvider.GetFileInfo(filePath);
            // A missing file throws before anything is cached, so a later call for the same path
            // tries again.
            if (!fileInfo.Exists)
                throw new FileNotFoundException("Could not find asset", filePath);

            using (var stream = fileInfo.CreateReadStream())
            {
                return HashGenerators_MD5.Hash(stream);
            }
        }

        public string Url(string file)
        {
            // For example, "css/site.css" becomes "css/site.css?v=" followed by that file's hash.
            return file + "?v=" + _cache.GetOrAdd(file, GetFileHash);
        }
    }
}
