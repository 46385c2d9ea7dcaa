using System;

using System.ComponentModel.Design;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.UiLogic.Controllers
{
    /// <summary>
    /// Each factory returns a new inspector. The caller owns it and must dispose it, which releases
    /// its child container.
    /// </summary>
    static class InspectorFactory
    {
        /// <summary>
        /// Create OperatingSystemInspector instance
        /// </summary>
        /// <param name="parentProvider"></param>
        /// <param name="displayer"></param>
        /// <returns></returns>
        public static IInspector CreateOperatingSystemInspector(IServiceProvider parentProvider, IDisplayer displayer)
        {
            var inspector = new OperatingSystemInspector(parentProvider, displayer);
            return inspector;
        }

        /// <summary>
        /// Create ConversionInspector instance
        /// </summary>
        /// <param name="parentProvider"></param>
        /// <param name="displayer"></param>
        /// <returns></returns>
        public static IInspector CreateConversionInspector(IServiceProvider parentProvider, IDisplayer displayer)
        {
            var inspector = new ConversionInspector(parentProvider, displayer);
            return inspector;
        }

        /// <summary>
        /// Create HostCommunicationInspector instance
        /// </summary>
        /// <param name="parentProvider"></param>
        /// <param name="displayer"></param>
        /// <param name="hostUri"></param>
        /// <returns></returns>
        public static IInspector CreateHostCommunicationInspector(IServiceProvider parentProvider, IDisplayer displayer, Uri hostUri)
        {
            // Throws ArgumentNullException when hostUri is null, as well as for a null provider or
            // displayer.
            var inspector = new HostCommunicationInspector(parentProvider, displayer, hostUri);
            return inspector;
        }

        /// <summary>
        /// Create ProxyInspector instance
        /// </summary>
        /// <param name="parentProvider"></param>
        /// <param name="displayer"></param>
        /// <returns></returns>
        public static IInspector CreateProxyInspector(IServiceProvider parentProvider, IDisplayer displayer)
        {
            var inspector = new ProxyInspector(parentProvider, displayer);
            return inspector;
        }

    }
}
