/*
 * Pipe message from the upload child: a serializable ProcessMessage that adds a Progress value.
 */
using ElvaRia.Upload.Components.IPC;
using System;

namespace ElvaRia.Upload.Components.Net
{
    [Serializable]
    public class CvUploadMessage : ProcessMessage
    {
        #region Properties
        /// <summary>
        /// Upload progress percentage value.
        /// </summary>
        public double Progress { get; set; }
        #endregion

        public CvUploadMessage()
        {
        }

        /// <summary>
        /// An exception in Tag is turned into an abort by the receiver when it is a
        /// CvUploadException.
        /// </summary>
        public CvUploadMessage(Exception lpHdlEx)
            : this()
        {
            this.Progress = 0;
            this.Tag = lpHdlEx;
        }
    }
}
