/*
 * A displayer that also holds other displayers, which can be added and removed.
 */
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host
{
    public interface IDisplayerService : IDisplayer
    {
        void Add(IDisplayer displayer);
        void Remove(IDisplayer displayer);
    }
}
