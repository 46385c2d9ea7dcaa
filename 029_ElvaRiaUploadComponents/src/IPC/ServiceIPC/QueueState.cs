/*
 * Serializable state listing queued item IDs as ints, starting with an empty list.
 */
using System.Collections.Generic;

namespace ElvaRia.Upload.Components.IPC.ServiceIPC
{
    [System.Serializable()]
    public class QueueState : ServiceState
    {
        public List<int> QueuedItems { set; get; }

        public QueueState()
        {
            QueuedItems = new List<int>();
        }
    }
}
