/*
 * Builds the environment inspectors used by the UI logic. Each factory method creates one
 * inspector type around the parent service provider, sets the given displayer on it and returns it
 * as IInspector.
 */
namespace ElvaRia.Upload.Accelerate.UiLogic.Controllers
{
    using System;
    using Accelerate.UiLogic.Controllers.Inspectors;
    using ElvaRia.Upload.Components;

    internal static class InspectorFactory
    {
        public static IInspector CreateConversionInspector(IServiceProvider parentProvider, IDisplayer displayer)
        {
            return new ConversionEnvironmentInspector(parentProvider)
            {
                Displayer = displayer
            };
        }

        public static IInspector CreateProxyInspector(IServiceProvider parentProvider, IDisplayer displayer)
        {
            return new ProxyEnvironmentInspector(parentProvider)
            {
                Displayer = displayer
            };
        }

        /// <summary>
        /// Of the four inspectors, only the host communication one also takes a target address,
        /// which is set through HostUri.
        /// </summary>
        public static IInspector CreateHostCommunicationInspector(IServiceProvider parentProvider, IDisplayer displayer, Uri hostUri)
        {
            return new HostCommunicationInspector(parentProvider)
            {
                Displayer = displayer,
                HostUri = hostUri
            };
        }

        public static IInspector CreateOperatingSystemInspector(IServiceProvider parentProvider, IDisplayer displayer)
        {
            return new OperatingSystemInspector(parentProvider)
            {
                Displayer = displayer
            };
        }
    }
}
