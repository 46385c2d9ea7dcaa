/*
 * Serializable state for one record: RecordStateSerializer names its file [ID].xml, and DirectLink
 * starts as an empty string.
 */
using System.Runtime;
using System.Xml.Serialization;


namespace ElvaRia.Upload.Components.IPC.ServiceIPC
{
    [System.Serializable()]
    public class RecordState : ServiceState
    {
        public int ID { set; get; }
        public string DirectLink { set; get; }

        public RecordState()
        {
            DirectLink = string.Empty;
        }
    }
}
