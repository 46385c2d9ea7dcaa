/*
 * Ok is 0, and the three error results follow implicitly as 1, 2 and 3.
 */
namespace ElvaRia.LocalCache.Sockets.Models.Enums
{
    public enum SetIpResult
    {
        Ok = 0,
        SessionDataNotFound,
        ErrorWhileStoringIp,
        ErrorWhileCreatingSubdomain
    }
}
