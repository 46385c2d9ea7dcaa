/*
 * Declares a meter marked once or with a given long value.
 */
namespace ElvaRia.LocalCache.Statistics.Abstractions.Metrics
{
    public interface IMeter
    {
        void Mark();
        void Mark(long value);
    }
}
