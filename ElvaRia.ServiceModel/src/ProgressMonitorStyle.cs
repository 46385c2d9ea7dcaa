namespace ElvaRia.ServiceModel
{
    /// <summary>How a progress monitor shows progress.</summary>
    public enum ProgressMonitorStyle
    {
        Normal,
        Block,
        Blocks,
        Marquee
    }
}
