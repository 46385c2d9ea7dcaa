using System;

namespace CaptureAndConvert.Graphs
{
    /// <summary>
    /// Life of a graph. A graph is Stopped until Start; after its run completes it stays Running
    /// (as a DirectShow graph does after EC_COMPLETE) until Stop or Dispose.
    /// </summary>
    public enum GraphState
    {
        Stopped = 0,
        Running,
        Disposing,
        Disposed
    }

    /// <summary>The graph has run to its end.</summary>
    public delegate void OnComplete();

    /// <summary>A graph event: its code and two parameters.</summary>
    public delegate void OnEvent(int code, int param1, int param2);

    /// <summary>The graph failed.</summary>
    public delegate void OnFailure(Exception ex);
}
