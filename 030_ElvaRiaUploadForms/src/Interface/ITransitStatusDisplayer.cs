/*
 * A progress-capable displayer that also exposes the current transit status.
 */
namespace ElvaRia.Upload.Forms.Interface
{
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Forms.Models;

    internal interface ITransitStatusDisplayer : IProgressDisplayer, IDisplayer
    {
        TransitStatus Status { get; set; }
    }
}
