/*
 * Event data holding a single stream; NamedPipeReader passes the destination stream in it.
 */
using System;
using System.IO;

namespace ElvaRia.Upload.Components.IPC
{
    public class OperationEventArgs : EventArgs
    {
        #region Properties

        public Stream DataStream
        {
            get
            {
                return hdlDataStream;
            }

            set
            {
                hdlDataStream = value;
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// The internal constructor leaves the stream null; the public one chains here and then
        /// stores the given stream, which may be null.
        /// </summary>
        internal OperationEventArgs()
        {
            hdlDataStream = null;
        }

        public OperationEventArgs(Stream lpHdlDataStream)
            : this()
        {
            hdlDataStream = lpHdlDataStream;
        }

        #endregion

        #region Fields

        private Stream hdlDataStream;

        #endregion
    }
}
