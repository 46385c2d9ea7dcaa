/*
 * Lists the units a metric can carry; the metric factories on a logger context default to None.
 */
namespace ElvaRia.LocalCache.Statistics
{
    public enum Unit
    {
        None,
        Bytes,
        KiloBytes,
        Requests,
        Items,
        Seconds,
        Count
    }
}
