/*
 * Publishes one process-wide object over .NET Remoting IPC so that other processes can report
 * newly added packages. InitializeService registers a channel on port name ElvaRiaSharedFolder and
 * exposes this instance at SharedFolderService.rem, the address SharedFolderService.AddCLK
 * connects to. Each incoming AddCLK call raises Added here.
 */
using System;
using System.Collections;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Runtime.Remoting.Messaging;

namespace ElvaRia.Components.CommonFolder
{
    public class RemoteService : MarshalByRefObject
    {
        public static readonly RemoteService Instance = new RemoteService();

        /// <summary>
        /// Marked OneWay, so the caller gets no result or exception back and does not wait for the
        /// Added handlers.
        /// </summary>
        [OneWay]
        public void AddCLK(string folder, string filename)
        {
            OnAdded(new CLKAddedEventArgs { Folder = folder, FileName = filename });
        }

        
        /// <summary>
        /// Fired when a CLK is added.
        /// </summary>
        public event EventHandler<CLKAddedEventArgs> Added;

        protected virtual void OnAdded(CLKAddedEventArgs e)
        {
            if (Added != null)
            {
                Added(this , e);
            }
        }

        /// <summary>
        /// A null lease means the remoted object does not expire, so it stays reachable until
        /// UninitalizeSerivce disconnects it.
        /// </summary>
        public override object InitializeLifetimeService()
        {
            return null;
        }

        /// <summary>
        /// Call this once per process; registering a second channel named ipc2 in the same process
        /// throws.
        /// </summary>
        public void InitializeService()
        {
            Hashtable p = new Hashtable();
            p["name"] = "ipc2";
            p["exclusiveAddressUse"] = false;
            p["portName"] = "ElvaRiaSharedFolder";
            IpcChannel channel = new IpcChannel(p, null,null);
            ChannelServices.RegisterChannel(channel,false);
            RemotingServices.Marshal(this, "SharedFolderService.rem");
        }

        public void UninitalizeSerivce()
        {
            RemotingServices.Disconnect(this);
        }
    }
}
