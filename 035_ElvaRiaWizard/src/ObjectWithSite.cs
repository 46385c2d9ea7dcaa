using System;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// An object placed in the wizard's service container; Site is the container.
    /// </summary>
    public interface IObjectWithSite
    {
        IServiceProvider Site { get; set; }
    }

    public class ObjectWithSite : IObjectWithSite
    {
        public IServiceProvider Site { get; set; }
    }
}
