/*
 * Kinds of client sync task; numbering starts at 1, so a default zero matches none.
 */
namespace ElvaRia.Upload.Accelerate.Services.Models
{
    internal enum ClientSyncTaskTypes
    {
        Conversion = 1,

        Upload = 2
    }
}
