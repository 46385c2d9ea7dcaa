/*
 * Pipe states as distinct bits from Created to Disconnected, with Normal as zero.
 */
namespace ElvaRia.Upload.Components.IPC {
    public enum PipeStatus {
        Created = 1,
        Connecting = 2,
        Writing = 4,
        CancelWriting = 8,
        Reading = 16,
        CancelReading = 32,
        Disconnected = 64,

        // Further names of the callers for the same states.
        Normal = 0,
        Inactive = Normal,
        ReadyForConnection = Created,
        DataReceiveInProgress = Reading,
        DataTransmitInProgress = Writing,
        InProgress = Writing,
        Cancelling = CancelReading,
        Canceling = CancelWriting,
        /// <summary>
        /// Canceled and Canceling share CancelWriting's value while Cancelling is CancelReading, so
        /// the spelling alone picks the direction.
        /// </summary>
        Canceled = CancelWriting
    }
}
