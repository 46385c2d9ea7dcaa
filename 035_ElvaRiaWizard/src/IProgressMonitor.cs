using ElvaRia.ServiceModel;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// Shows the progress of a running page or action: Value runs from Minimum to Maximum, drawn
    /// in Style.
    /// </summary>
    public interface IProgressMonitor
    {
        ProgressMonitorStyle Style { get; set; }
        int Minimum { get; set; }
        int Maximum { get; set; }
        int Value { get; set; }
    }
}
