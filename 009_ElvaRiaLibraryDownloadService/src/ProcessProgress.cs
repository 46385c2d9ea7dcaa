/*
 * Progress report for a process, serialized by data contract: a ProcessStatus flag set, a text
 * message and a numeric progress value.
 */
using System;

namespace ElvaRia.Library.DownloadService
{
    [System.Runtime.Serialization.DataContract]
    public class ProcessProgress
    {
        /// <summary>
        /// Shared default instance: Status None, Message null, Progress 0.
        /// </summary>
        public static ProcessProgress Empty = new ProcessProgress();

        [System.Runtime.Serialization.DataMember]
        public ProcessStatus Status { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Message { get; set; }

        [System.Runtime.Serialization.DataMember]
        public double Progress { get; set; }

    }
}
