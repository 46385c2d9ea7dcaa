/*
 * Host options. Lazy defers building the deletion processor provider until its Value is first
 * read.
 */
using System;

namespace ElvaRia.Library.Components.Host
{
    public class HostServiceContext
    {
        public Boolean EnableBinaryFileBackupVerification { get; set; }
        public Boolean EnableDeletionProcessorSharing { get; set; }
        public Lazy<IServiceProvider> DeletionProcessorServiceProvider { get; set; }
    }
}
