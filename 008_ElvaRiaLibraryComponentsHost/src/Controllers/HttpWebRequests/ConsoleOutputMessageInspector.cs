using System;
using System.ServiceModel.Dispatcher;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    /// <summary>
    /// Debugging hook that writes every request and reply header to the console without altering
    /// the message.
    /// </summary>
    public class ConsoleOutputMessageInspector : IDispatchMessageInspector
    {
        /// <summary>
        /// Returns null because no correlation state is passed on to BeforeSendReply.
        /// </summary>
        object IDispatchMessageInspector.AfterReceiveRequest(ref System.ServiceModel.Channels.Message request, IClientChannel channel, InstanceContext instanceContext)
        {
            // Int32.MaxValue lets a message of any size be buffered, so no message fails here for
            // size.
            MessageBuffer buffer = request.CreateBufferedCopy(Int32.MaxValue);
            request = buffer.CreateMessage();  // Put the message back, because un-buffered messages can only be consumed once.
            System.ServiceModel.Channels.Message writeMessage = buffer.CreateMessage();  // Get the message copy.
            foreach (MessageHeader header in writeMessage.Headers)
            {
                Console.WriteLine("\n{0}\n", header);
            }
            return null;
        }
        /// <summary>
        /// Mirrors AfterReceiveRequest for the outgoing reply.
        /// </summary>
        void IDispatchMessageInspector.BeforeSendReply(ref System.ServiceModel.Channels.Message reply, object correlationState)
        {
            MessageBuffer buffer = reply.CreateBufferedCopy(Int32.MaxValue);
            reply = buffer.CreateMessage(); // Put the message back, because un-buffered messages can only be consumed once.
            System.ServiceModel.Channels.Message writeMessage = buffer.CreateMessage(); // Get the message copy.
            foreach (MessageHeader header in writeMessage.Headers)
            {
                Console.WriteLine("\n{0}\n", header);
            }
        }
    }
}
