using System.Threading.Tasks;

namespace ElvaRia.Library.Components
{
    /// <summary>
    /// No [Flags] attribute; names travel as text through ProcessStatusName, so renaming a member
    /// changes serialized data.
    /// </summary>
    public enum ProcessStatus
    {
        Unstarted = 0x0000,
        /// <summary>
        /// Starting the task
        /// </summary>
        Starting = 0x0001,
        /// <summary>
        /// Task is running
        /// </summary>
        Running = 0x0010,
        /// <summary>
        /// Task has been completed
        /// </summary>
        Completed = 0x0100,

        /// <summary>
        /// Task has been aborted with errors
        /// </summary>
        Aborted = 0x1000,
        /// <summary>
        /// Cancel the task
        /// </summary>
        Canceling = 0x10000,
        /// <summary>
        /// Task has been canceled
        /// </summary>
        Canceled = 0x100000
    }

}
