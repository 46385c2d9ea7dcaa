/*
 * Provides one shared constant: a URN string named Namespace.
 */
namespace ElvaRia.Components.CommonFolder
{
    internal static class Consts
    {
        public const string Namespace = @"urn:schema-elvaria-com-au:common-folder";
    }
}
