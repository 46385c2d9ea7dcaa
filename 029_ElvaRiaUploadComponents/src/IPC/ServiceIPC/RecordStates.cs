/*
 * Serializable collection of RecordState entries, created with an empty list so items can be added
 * straight away.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ElvaRia.Upload.Components.IPC.ServiceIPC
{
    [System.Serializable()]
    public class RecordStates : ServiceState
    {
        public List<RecordState> RecordStateList { set; get; }

        public RecordStates()
        {
            RecordStateList = new List<RecordState>();
        }
    }


}
