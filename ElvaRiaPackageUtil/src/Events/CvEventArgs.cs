using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// Event data carrying a message and/or an exception; serializable so it can cross a named pipe.
    /// </summary>
    [Serializable]
    public class CvEventArgs : EventArgs, ISerializable
    {
        public CvEventArgs()
        {
        }

        public CvEventArgs(string message, Exception exception)
        {
            this.Message = message;
            this.Exception = exception;
        }

        protected CvEventArgs(SerializationInfo info, StreamingContext context)
        {
            this.Message = info.GetString("Message");
            this.Exception = (Exception)info.GetValue("Exception", typeof(Exception));
        }

        public string Message { get; set; }

        public Exception Exception { get; set; }

        [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("Message", this.Message);
            info.AddValue("Exception", this.Exception, typeof(Exception));
        }
    }
}
