/*
 * Carries one CommandData value to event handlers as standard EventArgs.
 */
using System;

namespace ElvaRia.LocalCache.Sockets.Models.EventArguments
{
    public class DataReceivedEventArgs : EventArgs
    {
        /// <summary>
        /// Read-only after construction; null is stored as given.
        /// </summary>
        public CommandData Data { get; }

        public DataReceivedEventArgs(CommandData data)
        {
            Data = data;
        }
    }
}
