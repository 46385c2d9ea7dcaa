/*
 * Declares a counter moved up or down by one, by a long amount, or with a string item.
 */
namespace ElvaRia.LocalCache.Statistics.Abstractions.Metrics
{
    public interface ICounter
    {
        void Increment();
        void Increment(long value);
        void Increment(string item);
        void Decrement();
        void Decrement(long value);
        void Decrement(string item);
    }
}
