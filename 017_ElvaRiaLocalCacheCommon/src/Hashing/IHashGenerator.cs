/*
 * Contract for producing a string hash from either a string or a stream.
 */
using System.IO;

namespace ElvaRia.LocalCache.Common.Hashing
{
    public interface IHashGenerator
    {
        string Hash(string input);
        string Hash(Stream inputStream);
    }
}
