using System;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using ElvaRia.Upload.Components.IPC;
using ElvaRia.Upload.Components.Net;

namespace CaptureAndConvertUtility
{
    /// <summary>
    /// Provides all of the IPC methods using in the project to connect with different process .
    /// Monitor can test the namedpipe client with it..
    /// </summary>
    class IpcUtil
    {
        #region Public properties
        /// <summary>
        /// Named pipe Path
        /// </summary>
        public string NamedPipePath { get; set; }
        #endregion


        #region Public methods
        /// <summary>
        /// This method is used to send a serialized EventArgs object to the named pipe specified by the NamedPipePath setting.
        /// 
        /// Note : Could not sent a EventArgs who has a IDisposable member as its member. Since IDisposable will set it as object disposed
        /// unexpected, so that the deserialized EventArgs could haveRaw Parameter but that parameter would has been disposed!!!
        /// 
        /// Please check Sender code for more detais.
        /// </summary>
        /// <param name="e">EventArgs to send</param>
        /// 
        public void SendEventArgsToPipe(EventArgs e)
        {
            if (null == e)
            {
                return;
            }

            ISerializable serializableEvArgs = null;
            
            // When an exception is attached, only the exception is sent and the rest of the event
            // data is dropped.
            if (e is ElvaRiaPackageUtil.CvEventArgs)
            {
                ElvaRiaPackageUtil.CvEventArgs cvEvArgs = (ElvaRiaPackageUtil.CvEventArgs)e;
                if (cvEvArgs.Exception != null && null != cvEvArgs.Exception)
                {
                    serializableEvArgs = cvEvArgs.Exception;
                }
                else
                {
                    serializableEvArgs = cvEvArgs;
                }
            }
            else if(e is ISerializable)
            {
                // EventArgs that are not ISerializable are dropped without notice.
                serializableEvArgs = (ISerializable)e; 
            }


            // Proceesing the message - ready to send..
            if (null != serializableEvArgs)
            {
                CvUploadMessage msg = new CvUploadMessage();
                msg.Tag = serializableEvArgs;
                SendMessageToPipe(msg);
            }
        }

        /// <summary>
        /// This method is used to send a IPC message to using named pipe.
        /// Since object could be sent through memory stream, we don't care about the object clone, because the object both parties have is copied
        /// from one single instance.
        /// </summary>
        /// <param name="msg">IPC Message to send.</param>
        public void SendMessageToPipe(CvUploadMessage msg)
        {
            // Without a pipe path, every message is silently skipped.
            if (string.IsNullOrEmpty(this.NamedPipePath)
                || null == msg)
            {
                return;
            }

            // Convert the ElvaRiaMessage into memory stream
            using (MemoryStream messageStream = this.SerializeDataToStream(msg))
            {
                // Send the message
                using (NamedPipeClient client = new NamedPipeClient(this.NamedPipePath))
                {
                    client.BeginWrite(messageStream, 0, SeekOrigin.Begin);
                    client.EndWrite();
                }
            }
        }
        #endregion


        #region Private methods
        /// <summary>
        /// Convert specific object into an PIM object and Serialize to a memory stream..
        /// </summary>
        /// <param name="obj">Target object</param>
        /// <returns>MemoryStream Object</returns>
        private MemoryStream SerializeDataToStream(object obj)
        {
            // BinaryFormatter needs every object in the graph to be serializable. The receiver
            // must be able to load the same types to read the message back.
            BinaryFormatter serializer = new BinaryFormatter();
            MemoryStream ms = new MemoryStream();
            serializer.Serialize(ms, obj);
            return ms;
        }
        #endregion
    }
}
