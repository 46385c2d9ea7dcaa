/*
 * Shared hash generator instances, one per algorithm, created when the class is first used.
 */
using ElvaRia.LocalCache.Common.Hashing.Generators;

namespace ElvaRia.LocalCache.Common.Hashing
{
    public static class HashGenerators
    {
        public static IHashGenerator MD5 = new MD5HashGenerator();
        public static IHashGenerator Sha256 = new Sha256HashGenerator();
    }
}
