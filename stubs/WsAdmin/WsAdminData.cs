// Data of the wsAdmin stand-in (stands in for the ElvaRia Home web service's server-side accounts and
// storage settings): what the test or the README gives it.
using System.Collections.Generic;

namespace ElvaRia.Stubs.WsAdmin
{
    public class WsAdminData
    {
        /// <summary>
        /// Storage users (name -> password) whose sync and upload calls are taken. No user is ever a
        /// validated Home account: ValidateAccountForLibrary, GetCustomerInfo and every licence query
        /// answer with nothing.
        /// </summary>
        public Dictionary<string, string> Users { get; set; } = new Dictionary<string, string>();

        /// <summary>The folder whose files GET /files/NAME serves.</summary>
        public string FilesDirectory { get; set; }

        /// <summary>The chunk size limits that InitiateUpload hands out.</summary>
        public long MinChunkSize { get; set; } = 1024;

        public long MaxChunkSize { get; set; } = 4 * 1024 * 1024;

        /// <summary>How many of the next blob PUTs are stored but answered without an ETag.</summary>
        public int PutsWithoutETag { get; set; }

        /// <summary>How many of the next SOAP calls are answered 503 Service Unavailable.</summary>
        public int UnavailableCalls { get; set; }
    }
}
