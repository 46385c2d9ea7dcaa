/*
 * Abort event arguments that also carry the run's OnlineDataArchivePara.
 */
namespace ElvaRia.Upload.Components
{
    public class OnlineDataArchivingAbortedEventArgs : ProcessAbortedEventArgs
    {
        public OnlineDataArchivePara Para { get; set; }
    }
}
