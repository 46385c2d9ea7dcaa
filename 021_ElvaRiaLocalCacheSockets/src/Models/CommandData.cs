/*
 * Holds a message, a response status and an arbitrary data payload for one command exchange.
 */
using ElvaRia.LocalCache.Sockets.Models.Enums;

namespace ElvaRia.LocalCache.Sockets.Models
{
    public class CommandData
    {
        public string Message { get; set; }
        public ResponseStatus Status { get; set; }
        public object Data { get; set; }
    }
}
