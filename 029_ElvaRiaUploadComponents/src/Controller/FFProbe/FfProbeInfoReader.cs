/*
 * Media reader contract: CanRead checks a Uri, Read returns an FfProbeResult, optionally given
 * Format or Streams.
 */
using System;

namespace ElvaRia.Upload.Components.Controller.FFProbe {
    public enum FfProbeResultContents {

        Format,
        Streams
    }

    public interface IFfProbeMediaReader {

        bool CanRead ( Uri mediaUri );
        FfProbeResult Read ( Uri mediaUri );
        FfProbeResult Read ( Uri mediaUri, FfProbeResultContents content );
    }
}
