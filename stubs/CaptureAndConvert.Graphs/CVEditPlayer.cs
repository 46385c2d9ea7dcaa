// Stand-in for CaptureAndConvert.ElvaRiaEditPlayer, the DirectShow player of the video and subtitle
// editors: it renders nothing; Open reads the duration with ffprobe and playback only advances a
// position clock at the playback rate.
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using CaptureAndConvert.Graphs;
using CaptureAndConvert.Utilities;

namespace CaptureAndConvert.ElvaRiaEditPlayer
{
    public enum PlayerState
    {
        Stop = 0,
        Pause,
        Play,
        /// <summary>The same state as Play.</summary>
        Playing = Play
    }

    public class CVEditPlayer : IDisposable
    {
        private const long TICKS_PER_SECOND = 10000000L;
        private const int END_CHECK_INTERVAL_MS = 200;

        private readonly object _sync = new object();
        private readonly Stopwatch _clock = new Stopwatch();
        private long _basePosition;
        private double _playbackRate = 1.0;
        private PlayerState _state = PlayerState.Stop;
        private Timer _endTimer;
        private bool _disposed;

        public CVEditPlayer(string sourceMovie, bool autoPlay, ApplicationSource application)
        {
            SourceMovie = sourceMovie;
            AutoPlay = autoPlay;
            Application = application;
            AudioPitch = 1.0;
        }

        public string SourceMovie { get; private set; }
        public bool AutoPlay { get; private set; }
        public ApplicationSource Application { get; private set; }
        /// <summary>Handle of the window the video would be drawn in.</summary>
        public int Owner { get; set; }
        /// <summary>Folder of the MPEG seek indexes.</summary>
        public string IndexPath { get; set; }
        public bool UsePitchShift { get; set; }
        public double AudioPitch { get; set; }
        public bool VideoLoaded { get; private set; }
        /// <summary>Length in seconds.</summary>
        public double Duration { get; private set; }

        public OnEvent CVEditPlayerEventCallback { get; set; }
        public OnFailure CVEditPlayerFailureCallback { get; set; }

        public long DurationInRefTime
        {
            get { return (long)(Duration * TICKS_PER_SECOND); }
        }

        public PlayerState State
        {
            get { lock (_sync) return _state; }
        }

        public double PlaybackRate
        {
            get { lock (_sync) return _playbackRate; }
            set
            {
                lock (_sync)
                {
                    _basePosition = Position();
                    _clock.Reset();
                    if (_state == PlayerState.Play) _clock.Start();
                    _playbackRate = value > 0 ? value : 1.0;
                }
            }
        }

        public long CurrentPositionIn100NanoSec
        {
            get { lock (_sync) return Position(); }
            set
            {
                lock (_sync)
                {
                    _basePosition = Math.Max(0, Math.Min(value, DurationInRefTime));
                    _clock.Reset();
                    if (_state == PlayerState.Play) _clock.Start();
                }
            }
        }

        /// <summary>Position in seconds.</summary>
        public double CurrentPosition
        {
            get { return CurrentPositionIn100NanoSec / (double)TICKS_PER_SECOND; }
            set { CurrentPositionIn100NanoSec = (long)(value * TICKS_PER_SECOND); }
        }

        /// <summary>Loads a media file (an empty name unloads); throws when the file cannot be played.</summary>
        public void Open(string filename)
        {
            Stop();
            lock (_sync)
            {
                VideoLoaded = false;
                Duration = 0;
                _basePosition = 0;
            }
            if (String.IsNullOrEmpty(filename))
                return;
            string path = Path.DirectorySeparatorChar == '/' ? filename.Replace('\\', '/') : filename;
            if (!File.Exists(path))
                throw new FileNotFoundException("Cannot find the media file.", filename);
            double duration = DirectShowUtils.ProbeDuration(path);
            if (duration <= 0)
                throw new RecorderException("The media file cannot be rendered: " + filename, unchecked((int)0x80040265));
            lock (_sync)
            {
                SourceMovie = filename;
                Duration = duration;
                VideoLoaded = true;
            }
            if (AutoPlay)
                Play();
        }

        public void Play()
        {
            lock (_sync)
            {
                if (!VideoLoaded || _state == PlayerState.Play) return;
                if (Position() >= DurationInRefTime) _basePosition = 0;
                _state = PlayerState.Play;
                _clock.Reset();
                _clock.Start();
                if (_endTimer == null)
                    _endTimer = new Timer(CheckEnd, null, END_CHECK_INTERVAL_MS, END_CHECK_INTERVAL_MS);
            }
        }

        public void Pause()
        {
            lock (_sync)
            {
                if (!VideoLoaded) return;
                _basePosition = Position();
                _clock.Reset();
                _state = PlayerState.Pause;
            }
        }

        public void Stop()
        {
            lock (_sync)
            {
                _basePosition = 0;
                _clock.Reset();
                _state = PlayerState.Stop;
                StopTimer();
            }
        }

        /// <summary>Nothing is drawn, so there is nothing to repaint.</summary>
        public void RepaintRenderer() { }

        public void Dispose()
        {
            lock (_sync)
            {
                if (_disposed) return;
                _disposed = true;
                StopTimer();
                _clock.Reset();
                _state = PlayerState.Stop;
                VideoLoaded = false;
            }
        }

        private long Position()
        {
            long position = _basePosition + (long)(_clock.Elapsed.Ticks * _playbackRate);
            return Math.Min(position, DurationInRefTime);
        }

        private void StopTimer()
        {
            if (_endTimer != null)
            {
                _endTimer.Dispose();
                _endTimer = null;
            }
        }

        /// <summary>At the end of the media playback pauses there and EC_COMPLETE goes to the event callback.</summary>
        private void CheckEnd(object state)
        {
            OnEvent callback = null;
            lock (_sync)
            {
                if (_state != PlayerState.Play || Position() < DurationInRefTime) return;
                _basePosition = DurationInRefTime;
                _clock.Reset();
                _state = PlayerState.Pause;
                StopTimer();
                callback = CVEditPlayerEventCallback;
            }
            if (callback != null)
                callback(ConvertGraph.EC_COMPLETE, 0, 0);
        }
    }
}
