/*
 * Connects DotNetty channel events for one client connection to its owning NettyClient. Each
 * inbound string is read as JSON into a CommandData and passed on. Connection open, close,
 * exceptions and idle timeouts are forwarded as notifications, and each forward is skipped when
 * the parent is null.
 */
using ElvaRia.LocalCache.Sockets.Models;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using DotNetty.Handlers.Timeout;
using DotNetty.Transport.Channels;
using Newtonsoft.Json;
using System;

namespace ElvaRia.LocalCache.Sockets.Implementations.Netty
{
    public class TcpClientHandler : SimpleChannelInboundHandler<string>
    {
        private readonly NettyClient _parent;

        public TcpClientHandler(NettyClient parent)
        {
            _parent = parent;
        }

        public override void ExceptionCaught(IChannelHandlerContext contex, Exception e)
        {
            // The close is requested but not awaited, so the parent may be notified before the
            // channel has finished closing.
            contex.CloseAsync();
            _parent?.NotifyExceptionCaught(e);
        }

        protected override void ChannelRead0(IChannelHandlerContext context, string message)
        {
            // Malformed JSON throws here, and the pipeline routes that exception to
            // ExceptionCaught, which closes the connection.
            CommandData serverResponse = JsonConvert.DeserializeObject<CommandData>(message);
            _parent?.NotifyDataReceived(serverResponse); ;
        }

        public override void ChannelActive(IChannelHandlerContext context)
        {
            _parent?.NotifyChannelActive(context.Channel);
            base.ChannelActive(context);
        }

        public override void ChannelInactive(IChannelHandlerContext context)
        {
            _parent?.NotifyChannelClosed(context.Channel);
            base.ChannelInactive(context);
        }

        public override void ChannelReadComplete(IChannelHandlerContext context)
        {
            // Flushes queued writes once per read burst rather than once per message.
            context.Flush();
        }

        public override void UserEventTriggered(IChannelHandlerContext context, object evt)
        {
            // Events that are not idle events stop here and never reach later handlers.
            if (evt is IdleStateEvent e)
            {
                // Stays Unknown if the idle state matches none of the three cases.
                SocketIdleState action = SocketIdleState.Unknown;
                switch (e.State)
                {
                    case IdleState.ReaderIdle:
                        action = SocketIdleState.ReadIdle;
                        break;
                    case IdleState.WriterIdle:
                        action = SocketIdleState.WriteIdle;
                        break;
                    case IdleState.AllIdle:
                        action = SocketIdleState.AllIdle;
                        break;
                }
                _parent?.NotifyIdleTriggered(action);
            }
        }
    }
}
