using System;

namespace ElvaRia.LocalCache.Statistics.Abstractions.Metrics
{
    //
    // Summary:
    //     A gauge is an instantaneous measurement of a value.
    public interface IGauge
    {
        //
        // Summary:
        //     Set a double value of the gauge.
        void Set(double value);

        //
        // Summary:
        //     Set a custom value delegate of the gauge.
        void Set(Func<double> valueFunc);
    }
}
