/*
 * Serializable snapshot of several process states keyed by int, with the dictionary created empty
 * on construction.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ElvaRia.Upload.Components.IPC.ServiceIPC
{
    [System.Serializable()]
    public class ProcessStates : ServiceState
    {
        public Dictionary<int, ProcessState> ProcessStateList { set; get; }

        public ProcessStates()
        {
            ProcessStateList = new Dictionary<int, ProcessState>();
        }
    }


}
