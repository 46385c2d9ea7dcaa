/*
 * Contract for building an IProcess from a ProcessConfig plus an exit callback that takes an int.
 */
using System;

namespace ElvaRia.LocalCache.Common.ProcessManager
{
    public interface IProcessFactory
    {
        IProcess CreateProcess(ProcessConfig config, Action<int> onProcessExit);
    }
}
