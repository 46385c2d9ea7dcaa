// Stand-in for ElvaRia.Player.SeamlessPlayer, the product's DirectShow player that plays a row of clips
// into a window handle. There is no DirectShow here: it draws nothing; it keeps the loaded clips (their
// lengths read with ffprobe.exe), the player state, the volume and a position clock that runs while
// playing. At the end of a clip it pauses there and sends EC_COMPLETE to DShowEventCallback; a clip
// file that goes away while playing fails the player (state Failed, OnFailureEvent). The decoder checks
// throw: no DirectShow decoder is installed here.
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using CaptureAndConvert.Utilities;

namespace ElvaRia.Player
{
    /// <summary>The program that uses the player.</summary>
    public enum AppSource
    {
        CvWebPlayer
    }

    public enum CVPlayerState
    {
        Stopped,
        Paused,
        Playing,
        Buffering,
        Seeking,
        Failed
    }

    /// <summary>A DirectShow graph event: its code (EC_COMPLETE = 1 ...) and two parameters.</summary>
    public delegate void DShowEvent(int eventCode, int param1, int param2);

    public delegate void DebugMsgEventHandler(String msg);

    public delegate void FailureEventHandler(SeamlessPlayerException spe);

    public class SeamlessPlayerException : Exception
    {
        public SeamlessPlayerException(string message) : base(message) { }
    }

    /// <summary>One clip slot of the player.</summary>
    public class SeamlessClip
    {
        public string FileName { get; internal set; }

        /// <summary>Length in 100-nanosecond units.</summary>
        public double Duration { get; internal set; }
    }

    public class SeamlessPlayer : IDisposable
    {
        public const int EC_COMPLETE = 1;
        private const long TICKS_PER_SECOND = 10000000L;
        private const int CLOCK_CHECK_INTERVAL_MS = 100;
        private const int MIN_VOLUME = -10000;

        private readonly object _sync = new object();
        private readonly Stopwatch _clock = new Stopwatch();
        private readonly SeamlessClip[] _clips;
        private int _currentClip = -1;
        private long _basePosition;
        private CVPlayerState _state = CVPlayerState.Stopped;
        private int _volume;
        private Timer _clockTimer;
        private bool _disposed;

        public SeamlessPlayer(int hwnd, int clipCount, AppSource appSource)
        {
            if (clipCount <= 0)
                throw new SeamlessPlayerException("The player needs at least one clip.");
            WindowHandle = hwnd;
            AppSource = appSource;
            _clips = new SeamlessClip[clipCount];
        }

        /// <summary>The window the video would be drawn in.</summary>
        public int WindowHandle { get; private set; }
        public AppSource AppSource { get; private set; }
        public int WindowWidth { get; private set; }
        public int WindowHeight { get; private set; }

        public DShowEvent DShowEventCallback { get; set; }
        public event DebugMsgEventHandler OnDebugMsgEvent;
        public event FailureEventHandler OnFailureEvent;

        public int NumberOfTotalClips
        {
            get { return _clips.Length; }
        }

        /// <summary>The position within the current clip, in 100-nanosecond units.</summary>
        public long SegmentPosition
        {
            get { lock (_sync) return Position(); }
        }

        public static void CheckXviDVideoDecoder()
        {
            throw new SeamlessPlayerException("No XviD DirectShow decoder is installed.");
        }

        public static void CheckWindows7MP4Decoder()
        {
            throw new SeamlessPlayerException("No Windows 7 MPEG-4 DirectShow decoder is installed.");
        }

        public static void CheckFfDShowVideoDecoder()
        {
            throw new SeamlessPlayerException("No ffdshow DirectShow decoder is installed.");
        }

        public CVPlayerState GetState()
        {
            lock (_sync) return _state;
        }

        public bool IsClipLoaded(int clipIndex)
        {
            lock (_sync) return clipIndex >= 0 && clipIndex < _clips.Length && _clips[clipIndex] != null;
        }

        /// <summary>Puts a media file into a clip slot; false when the slot does not exist or the file cannot be played.</summary>
        public bool Load(int clipIndex, string fileName)
        {
            if (clipIndex < 0 || clipIndex >= _clips.Length || String.IsNullOrEmpty(fileName) || !File.Exists(fileName))
                return false;
            double seconds = DirectShowUtils.ProbeDuration(fileName);
            if (seconds <= 0)
            {
                Fail(String.Format("The clip cannot be rendered: {0}", fileName));
                return false;
            }
            lock (_sync)
            {
                _clips[clipIndex] = new SeamlessClip() { FileName = fileName, Duration = Math.Round(seconds * TICKS_PER_SECOND) };
                if (_currentClip < 0)
                    _currentClip = clipIndex;
            }
            DebugMessage(String.Format("Clip {0} loaded: {1}", clipIndex, fileName));
            return true;
        }

        /// <summary>The clip being played, or null when no clip is loaded.</summary>
        public SeamlessClip GetCurrentClip()
        {
            lock (_sync) return _currentClip < 0 ? null : _clips[_currentClip];
        }

        /// <summary>Makes a loaded clip the current one and moves to a position (100-nanosecond units) within it.</summary>
        public void GoToCurrentPositionWithinClip(int clipIndex, long position)
        {
            lock (_sync)
            {
                if (clipIndex < 0 || clipIndex >= _clips.Length || _clips[clipIndex] == null)
                    throw new SeamlessPlayerException(String.Format("Clip {0} is not loaded.", clipIndex));
                _currentClip = clipIndex;
                _basePosition = Math.Max(0, Math.Min(position, CurrentDuration()));
                _clock.Reset();
                if (_state == CVPlayerState.Playing)
                    _clock.Start();
            }
        }

        /// <summary>Volume from -10000 (silent) to 0 (full).</summary>
        public void SetAudioVolume(int volume)
        {
            lock (_sync) _volume = Math.Max(MIN_VOLUME, Math.Min(0, volume));
        }

        public int GetAudioVolume()
        {
            lock (_sync) return _volume;
        }

        /// <summary>Starts playing the current clip and returns at once.</summary>
        public void ASyncPlay()
        {
            bool failed = false;
            lock (_sync)
            {
                if (_state == CVPlayerState.Playing)
                    return;
                if (_currentClip < 0)
                    failed = true;
                else
                {
                    if (Position() >= CurrentDuration())
                        _basePosition = 0;
                    _state = CVPlayerState.Playing;
                    _clock.Reset();
                    _clock.Start();
                    if (_clockTimer == null)
                        _clockTimer = new Timer(CheckClock, null, CLOCK_CHECK_INTERVAL_MS, CLOCK_CHECK_INTERVAL_MS);
                }
            }
            if (failed)
                Fail("No clip is loaded.");
        }

        public void Pause()
        {
            lock (_sync)
            {
                _basePosition = Position();
                _clock.Reset();
                _state = CVPlayerState.Paused;
                StopTimer();
            }
        }

        public void Stop()
        {
            lock (_sync)
            {
                _basePosition = 0;
                _clock.Reset();
                _state = CVPlayerState.Stopped;
                StopTimer();
            }
        }

        /// <summary>Nothing is drawn, so there is nothing to repaint.</summary>
        public void Repaint() { }

        public void ResizePreviewWindow() { }

        public void SetPlaybackWindowSize(int width, int height)
        {
            WindowWidth = width;
            WindowHeight = height;
        }

        public void Dispose()
        {
            lock (_sync)
            {
                if (_disposed) return;
                _disposed = true;
                StopTimer();
                _clock.Reset();
                _state = CVPlayerState.Stopped;
                for (int i = 0; i < _clips.Length; i++)
                    _clips[i] = null;
                _currentClip = -1;
            }
        }

        private long CurrentDuration()
        {
            return _currentClip < 0 ? 0 : (long)_clips[_currentClip].Duration;
        }

        private long Position()
        {
            return Math.Min(_basePosition + _clock.Elapsed.Ticks, CurrentDuration());
        }

        private void StopTimer()
        {
            if (_clockTimer != null)
            {
                _clockTimer.Dispose();
                _clockTimer = null;
            }
        }

        /// <summary>While playing: a clip file that has gone fails the player; the end of the clip pauses there and sends EC_COMPLETE.</summary>
        private void CheckClock(object state)
        {
            bool ended = false;
            string missing = null;
            lock (_sync)
            {
                if (_state != CVPlayerState.Playing || _currentClip < 0)
                    return;
                if (!File.Exists(_clips[_currentClip].FileName))
                    missing = _clips[_currentClip].FileName;
                else if (Position() >= CurrentDuration())
                {
                    _basePosition = CurrentDuration();
                    _clock.Reset();
                    _state = CVPlayerState.Paused;
                    StopTimer();
                    ended = true;
                }
            }
            if (missing != null)
                Fail(String.Format("The clip cannot be read: {0}", missing));
            else if (ended)
            {
                DShowEvent callback = DShowEventCallback;
                if (callback != null)
                    callback(EC_COMPLETE, 0, 0);
            }
        }

        private void Fail(string message)
        {
            lock (_sync)
            {
                _state = CVPlayerState.Failed;
                _clock.Reset();
                StopTimer();
            }
            FailureEventHandler handler = OnFailureEvent;
            if (handler != null)
                handler(new SeamlessPlayerException(message));
        }

        private void DebugMessage(string message)
        {
            DebugMsgEventHandler handler = OnDebugMsgEvent;
            if (handler != null)
                handler(message);
        }
    }
}
