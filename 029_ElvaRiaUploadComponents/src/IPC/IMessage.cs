/*
 * Message with a read-only process ID and a settable serializable tag.
 */
using System.Runtime.Serialization;

namespace ElvaRia.Upload.Components.IPC {
    public interface IMessage {

        int ProcessID { get; }

        ISerializable Tag { get; set; }
    }
}
