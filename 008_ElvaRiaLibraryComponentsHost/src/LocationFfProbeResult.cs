/*
 * Pairs an FfProbeResult with a DataLocations value in public fields.
 */
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.FFProbe;

namespace ElvaRia.Library.Components.Host
{
    internal class LocationFfProbeResult
    {
        public FfProbeResult result;
        public DataLocations location;
    }
}
