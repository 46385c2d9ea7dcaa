namespace ElvaRia.Components.CommonFolder
{
    /// <summary>
    /// Receives progress, a message and a status code (listed on Status).
    /// </summary>
    public interface IDisplayer
    {
        double Progress { get; set; }
        string Message { get; set; }

        /// <summary>
        /// 0 - unknown status
        /// 1 - good
        /// 2 - error
        /// </summary>
        int Status { get; set; }
    }
}
