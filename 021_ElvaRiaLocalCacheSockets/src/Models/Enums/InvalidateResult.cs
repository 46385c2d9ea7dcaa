/*
 * Ok is 0, and Failed, FileNotFound and FileInUse follow implicitly as 1, 2 and 3.
 */
namespace ElvaRia.LocalCache.Sockets.Models.Enums
{
    public enum InvalidateResult
    {
        Ok = 0,
        Failed,
        FileNotFound,
        FileInUse
    }
}
