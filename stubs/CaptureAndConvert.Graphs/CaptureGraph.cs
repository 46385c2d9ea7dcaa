// Stand-in for CaptureAndConvert's DirectShow capture and preview graphs and device finder: there
// are no capture devices here, so a graph starts, reports that it found none, and ends cleanly.
using System;
using System.Collections.Generic;
using System.Threading;
using CaptureAndConvert.Graphs;
using CaptureAndConvert.Utilities;

namespace CaptureAndConvert
{
    /// <summary>A capture device (tuner, capture card or sound card); Name is its CV_TUNER model name.</summary>
    public class CaptureDevice
    {
        public CaptureDevice(string name, int friendlyId)
        {
            Name = name;
            FriendlyID = friendlyId;
        }

        public string Name { get; private set; }

        /// <summary>The tuner's number, from 1.</summary>
        public int FriendlyID { get; private set; }

        public override string ToString()
        {
            return Name;
        }
    }

    /// <summary>Finds capture devices; DirectShow's device enumeration is not to be had, so none are found.</summary>
    public static class CaptureDeviceFinder
    {
        /// <summary>Checks the sound card: the stand-in has no device list to check and lets the caller go on.</summary>
        public static void CheckSoundCardInstall()
        {
            Logger.Log("CheckSoundCardInstall: no DirectShow audio device enumeration here; not checked.");
        }

        /// <summary>The TV tuners of the machine: those the DVR registry lists (TunerDevices).</summary>
        public static IList<CaptureDevice> FindTVTuners(ApplicationSource application, int countryCode)
        {
            IList<CaptureDevice> tuners = TunerDevices.Find();
            Logger.Log("FindTVTuners: " + tuners.Count + " tuner(s) found.");
            return tuners;
        }
    }
}

namespace CaptureAndConvert.Graphs
{
    /// <summary>
    /// A tuner's capture or time-shift preview graph. Build finds no device; Start runs and then ends
    /// with EC_COMPLETE through EventCallback, as a graph whose source has ended.
    /// </summary>
    public class CaptureGraph : IDisposable
    {
        private volatile GraphState _state = GraphState.Stopped;

        public CaptureGraph(ApplicationSource application, IntPtr window, int tunerId, TunerInput input)
        {
            Application = application;
            Window = window;
            TunerId = tunerId;
            Input = input;
        }

        public ApplicationSource Application { get; private set; }
        public IntPtr Window { get; private set; }
        public int TunerId { get; private set; }
        public TunerInput Input { get; private set; }
        public string CaptureFilename { get; set; }
        public bool PreviewMuted { get; private set; }
        public OnEvent EventCallback { get; set; }
        public OnFailure FailureCallback { get; set; }

        public GraphState State
        {
            get { return _state; }
        }

        public void Build()
        {
            Logger.Log(String.Format("CaptureGraph: tuner {0} ({1}): no capture device found; nothing is captured to {2}.", TunerId, Input, CaptureFilename));
        }

        public void Start()
        {
            _state = GraphState.Running;
            ThreadFactory.QueueUserWorkItem(delegate
            {
                OnEvent ev = EventCallback;
                if (_state == GraphState.Running && ev != null)
                    ev(ConvertGraph.EC_COMPLETE, 0, 0);
            });
        }

        public void Stop()
        {
            if (_state == GraphState.Running)
                _state = GraphState.Stopped;
        }

        public void SetPreviewMute(bool mute)
        {
            PreviewMuted = mute;
        }

        /// <summary>Nothing is drawn, so there is nothing to repaint.</summary>
        public void RepaintRenderer() { }

        public void Dispose()
        {
            _state = GraphState.Disposed;
        }
    }
}
