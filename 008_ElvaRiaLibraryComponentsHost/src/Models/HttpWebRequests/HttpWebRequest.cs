/*
 * Data contracts for a local-cache chapter and its resolutions. The DataContract and DataMember
 * names fix the serialized keys, so renaming a C# property leaves the wire form unchanged, while
 * editing a Name changes it.
 */
#region << Imports In CoreFx >>
using System.Net.Cache;
using System.Net.Sockets;
using System.Runtime.Serialization;
using ElvaRia.Upload.Components.Controller.Database;
#endregion << Imports In CoreFx >>

#region << Imports In ElvaRia.Library.Api.Client >>
using System;
using System.Web.Services.Description;
using ElvaRia.Library.Api.Client.Models;
#endregion << Imports In ElvaRia.Library.Api.Client >>

namespace ElvaRia.Library.Components.Host.Models.HttpWebRequests
{
    /// <summary>
    /// The contract is named "chapter", not after the class.
    /// </summary>
    [DataContract(Name = "chapter")]
    public class LocalCacheChapter
    {
        [DataMember(Name = "checksum")]
        public String Checksum { get; set; }

        [DataMember(Name = "resolutions")]
        public LocalCacheChapterResolution[] Resolutions { get; set; }
    }

    [DataContract(Name = "chapterResolution")]
    public class LocalCacheChapterResolution
    {
        [DataMember(Name = "resolution")]
        public String Resolution { get; set; }
        
        [DataMember(Name = "format")]
        public String Format { get; set; }

        /// <summary>
        /// Int64, so sizes above Int32.MaxValue (2,147,483,647) fit.
        /// </summary>
        [DataMember(Name = "size")]
        public Int64 Size { get; set; }
    }
}
