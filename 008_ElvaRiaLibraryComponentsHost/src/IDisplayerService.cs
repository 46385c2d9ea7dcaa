using ElvaRia.Library.Components.Diagnostics.Debuggers;
using ElvaRia.Library.Components.Diagnostics.Debuggers.Analyzers;
using ElvaRia.Library.Components.Serialization;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Library.Components.Logging;
using ElvaRia.Library.Components.Logging.The.Contexts;
using ElvaRia.Library.Components.Logging.The.Formats;
using ElvaRia.Library.Components.Logging.The.Loggers.Dispatchers;
using ElvaRia.Library.Components.Diagnostics;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host
{
    /// <summary>
    /// A displayer that forwards to the displayers added to it.
    /// </summary>
    public interface IDisplayerService : IDisplayer
    {
        void Add(IDisplayer displayer);
        void Remove(IDisplayer displayer);
    }
}
