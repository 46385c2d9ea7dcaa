using System.ServiceModel;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers {
    /// <summary>
    /// The proxies' Dispose asks here whether to abort rather than close their channel.
    /// </summary>
    internal static class ChannelState {
        /// <summary>
        /// True when the channel is Faulted, or when its State cannot be read: a base constructor
        /// that threw (no endpoint configuration, say) leaves a partial object that the finalizer
        /// still disposes.
        /// </summary>
        public static bool IsFaulted(ICommunicationObject channel) {
            try {
                return channel.State == CommunicationState.Faulted;
            } catch {
                return true;
            }
        }
    }
}
