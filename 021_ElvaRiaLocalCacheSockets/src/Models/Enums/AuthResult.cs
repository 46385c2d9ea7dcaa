/*
 * Only Ok is set explicitly, and the other members follow as 1, 2 and 3.
 */
namespace ElvaRia.LocalCache.Sockets.Models.Enums
{
    public enum AuthResult
    {
        Ok = 0,
        TokenNotFound,
        DeviceNotFound,
        DeviceDoesNotBelongToCustomer
    }
}
