/*
 * Serializable message stamped with the creating process's ID, optionally carrying an
 * ISerializable payload in Tag.
 */
using System;
using System.Diagnostics;
using System.Runtime.Serialization;

namespace ElvaRia.Upload.Components.IPC
{
    [Serializable()]
    public class ProcessMessage : IMessage
    {
        #region Properties

        /// <summary>
        /// Read-only and fixed at construction; as a serialized field it travels with the message,
        /// so a deserialized copy reports the sender's process, not the reader's.
        /// </summary>
        public int ProcessID
        {
            get
            {
                return intProcId;
            }
        }

        public ISerializable Tag
        {
            get
            {
                return hdlTag;
            }

            set
            {
                // Null clears the tag; any other value already implements ISerializable and is
                // stored.
                if (value == null)
                {
                    hdlTag = null;
                }
                else
                {
                    hdlTag = typeof(ISerializable).IsAssignableFrom(value.GetType()) ? value : null;
                }
            }
        }

        #endregion

        #region Constructors

        public ProcessMessage()
        {
            intProcId = Process.GetCurrentProcess().Id;
            hdlTag = null;
        }
        #endregion


        #region Fields

        private int intProcId;
        private ISerializable hdlTag;

        #endregion
    }
}
