/*
 * Holds the record details a controller works on and its main link type. The link type property is
 * marked obsolete as a warning rather than an error, and its message points callers to
 * ProcessorContext.
 */
namespace ElvaRia.Upload.Forms.Interface
{
    using System;
    using ElvaRia.Upload;
    using ElvaRia.Upload.Forms;
    using ElvaRia.Upload.Forms.Models;

    internal interface IRecordController
    {
        RecordDetails RecordInfo { get; set; }
        [Obsolete("Should use ProcessorContext to storget the LinkType.", false)]
        ElvaRia.Upload.Components.Data.LinkType MainLinkType { get; set; }
    }
}
