/*
 * Progress states and outcomes of a network path query, from searching and validating to the
 * different kinds of failure.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.Models
{
    internal enum NetworkPathQueryingStatus
    {
        Unknown,
        Searching,
        Found,
        Available,
        NotAccessible,
        NotFoundDirectory,
        NotFoundFile,
        NotAllowed,
        Disabled,
        ErrorOccurred,
        ServerAddressNotFound,
        Validating,
    }
}
