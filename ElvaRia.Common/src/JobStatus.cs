namespace ElvaRia.Common.Extensions
{
    /// <summary>
    /// Outcome of a background job: None until it has run, then Completed or Error.
    /// </summary>
    public enum JobStatus
    {
        None = 0,
        Completed,
        Error
    }
}
