using System.Runtime.Serialization;
using System.Diagnostics.CodeAnalysis;

namespace ElvaRia.Upload.Accelerate.DataContracts
{
	/// <summary>
	/// A message (metadata) accompanying exchange of library media data, such as videos, caption etc.
	/// </summary>
    [DataContract]
    public class LibraryDataMessageContract
    {
        /// <summary>
        /// Whether the file was found; Size is read together with it.
        /// </summary>
        [DataMember]
        public bool Exists { get; set; }
        /// <summary>
        /// Size of the file in bytes, as in the other contracts.
        /// </summary>
        [DataMember]
        public long Size { get; set; }
    }
}
