/*
 * Minimal contract for a process object, started through Run, which returns nothing.
 */
namespace ElvaRia.LocalCache.Common.ProcessManager
{
    public interface IProcess
    {
        void Run();
    }
}
