// Stand-in for ElvaRiaDVRRecorder.exe, the DirectShow capture host of the DVR recording service (044).
// It takes the work thread's command line (tuner, tuner type, video source, action, start, stop, capture
// file, command pipe, service pipe, log file[, DVB-T tuning]), serves commands on the command pipe with
// 001's CVPipeManager and reports on the service pipe, as the recorder did. There is no tuner: a capture
// writes a growing file of filler bytes until it is stopped.
using System;
using System.IO;
using System.Threading;
using AppModule.NamedPipes;
using OBLETRA;

namespace ElvaRiaDVRRecorder
{
    internal static class Program
    {
        const long LowSpaceBytes = 200L * 1024 * 1024;

        static string _servicePipe;
        static StreamWriter _log;
        static Timer _capture;
        static string _captureFile;
        static readonly ManualResetEvent _exit = new ManualResetEvent(false);
        static readonly object _sync = new object();

        static int Main(string[] args)
        {
            if (args.Length < 10)
            {
                Console.Error.WriteLine("ElvaRiaDVRRecorder: expected 10 arguments (tuner, type, source, action, start, stop, file, command pipe, service pipe, log).");
                return 2;
            }
            _servicePipe = args[8];
            try { _log = new StreamWriter(args[9], true) { AutoFlush = true }; } catch (IOException) { } catch (UnauthorizedAccessException) { }
            Log("Started: " + string.Join(" | ", args));

            using (var commands = new CVPipeManager(args[7]))
            {
                commands.IPCMsgReceivedEvent += OnCommand;
                commands.Initialize();
                Send("OBLETRA::IPCCreated");
                Begin(args[3], args[6]);
                _exit.WaitOne();
                commands.Stop();
            }
            Log("Exit.");
            return 0;
        }

        /// <summary>Starts what the action on the command line asks for.</summary>
        static void Begin(string actionName, string file)
        {
            TunerActions action;
            if (!Enum.TryParse(actionName, true, out action))
            {
                Send("CVDVR::Failed");
                _exit.Set();
                return;
            }
            switch (action)
            {
                case TunerActions.START_SCAN_Channel:
                    Send("CVDVR::StartScanDVBTDone");
                    break;
                case TunerActions.START_PREVIEW:
                    Send("CVDVR::StartPreviewDone");
                    break;
                case TunerActions.START_CAPTURE_MANUAL:
                    if (StartCapture(file))
                        Send("CVDVR::StartManualCaptureDone");
                    break;
                case TunerActions.START_CAPTURE_SCHEDULE:
                    Send("CVDVR::StartScheduleCaptureInited");
                    if (StartCapture(file))
                        Send("CVDVR::StartScheduleCaptureDone");
                    break;
                default:
                    Send("CVDVR::Failed");
                    _exit.Set();
                    break;
            }
        }

        /// <summary>Commands are "CVDVR::Command#ActionName[#start#stop#file]".</summary>
        static void OnCommand(string msg)
        {
            Log("Command: " + msg);
            string[] parts = msg.Split(new[] { OBLETRA.Utility.CV247IPCMessage.OBLETRA_IPC_Delimiter_DVR }, StringSplitOptions.None);
            switch (parts[0])
            {
                case "CVDVR::StartManualCapture":
                    if (parts.Length > 4 && StartCapture(parts[4]))
                        Send("CVDVR::StartManualCaptureDone");
                    break;
                case "CVDVR::StartScheduleCapture":
                    Send("CVDVR::StartScheduleCaptureInited");
                    if (parts.Length > 4 && StartCapture(parts[4]))
                        Send("CVDVR::StartScheduleCaptureDone");
                    break;
                case "CVDVR::StopCapture":
                    StopCapture();
                    Send("CVDVR::StopCaptureDone");
                    break;
                case "CVDVR::StopAndDisposeGraph":
                    StopCapture();
                    Send("CVDVR::GraphDisposed");
                    _exit.Set();
                    break;
            }
        }

        /// <summary>Opens the capture file, or reports LowHDSpace when its drive has under 200 MB free.</summary>
        static bool StartCapture(string file)
        {
            lock (_sync)
            {
                StopCapture();
                string dir = Path.GetDirectoryName(Path.GetFullPath(file));
                Directory.CreateDirectory(dir);
                if (new DriveInfo(dir).AvailableFreeSpace < LowSpaceBytes)
                {
                    Send("CVDVR::LowHDSpace");
                    return false;
                }
                _captureFile = file;
                File.WriteAllBytes(file, new byte[0]);
                _capture = new Timer(delegate { Append(); }, null, 0, 500);
                Log("Capturing to " + file);
                return true;
            }
        }

        static void Append()
        {
            lock (_sync)
            {
                if (_captureFile == null)
                    return;
                using (var stream = new FileStream(_captureFile, FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
                    stream.Write(new byte[188 * 16], 0, 188 * 16);
            }
        }

        static void StopCapture()
        {
            lock (_sync)
            {
                if (_capture != null)
                    _capture.Dispose();
                _capture = null;
                if (_captureFile != null)
                    Log("Stopped capturing to " + _captureFile);
                _captureFile = null;
            }
        }

        static void Send(string msg)
        {
            Log("Send: " + msg);
            try
            {
                using (var pipe = new ClientPipeConnection(_servicePipe, "."))
                {
                    pipe.Connect();
                    pipe.Write(msg);
                    pipe.Read();
                }
            }
            catch (Exception ex)
            {
                Log("Could not reach the service on " + _servicePipe + ": " + ex.Message);
            }
        }

        static void Log(string msg)
        {
            if (_log != null)
                lock (_log)
                    _log.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff ") + msg);
        }
    }
}
