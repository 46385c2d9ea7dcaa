using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Xml.Serialization;
using CaptureAndConvert.Graphs;

namespace CaptureAndConvert.Utilities
{
    /// <summary>
    /// Shared helpers of the capture programs: time stamps, capture folders, channel lists, country
    /// and tuner facts, container types and media probing (through ffprobe.exe on PATH).
    /// </summary>
    public class DirectShowUtils
    {
        public const string FFPROBE_EXE_NAME = "ffprobe.exe";
        public const string DEFAULT_CAPTURE_FOLDER_NAME = "ElvaRia Recordings";
        public const string TUNER_FOLDER_PREFIX = "Tuner";
        public const string DTT_CHANNELS_FILE_SUFFIX = "_DTTChannels.xml";
        private const int PROBE_TIMEOUT_MS = 60000;

        // Telephone country codes.
        private const int COUNTRY_CODE_AUS = 61;
        private const int COUNTRY_CODE_GBR = 44;
        private const int COUNTRY_CODE_NZL = 64;
        private const int COUNTRY_CODE_ZAF = 27;

        private static readonly DirectShowUtils _instance = new DirectShowUtils();

        /// <summary>The program using the library, set by Init.</summary>
        public static ApplicationSource appSrc = ApplicationSource.UI;

        private DirectShowUtils() { }

        public static DirectShowUtils Instance
        {
            get { return _instance; }
        }

        public void Init(ApplicationSource source)
        {
            appSrc = source;
        }

        public string GetNowTime()
        {
            return DateTime.Now.ToString("[yyyy-MM-dd HH:mm:ss.fff]", CultureInfo.InvariantCulture);
        }

        #region Folders

        /// <summary>
        /// The recording folder: the library's CaptureFolder registry value, or else
        /// "ElvaRia Recordings" in the common documents folder (the user's documents where there is none).
        /// </summary>
        public string GetFullPathToDefaultCaptureFolder(ApplicationSource source)
        {
            string folder = RegistryEditor.Instance.ReadCVLibraryRegistryValue(Constants.REG_CaptureFolder);
            if (String.IsNullOrEmpty(folder) || folder.Trim().Length == 0)
            {
                string documents = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
                if (String.IsNullOrEmpty(documents))
                    documents = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
                folder = Path.Combine(documents, DEFAULT_CAPTURE_FOLDER_NAME);
            }
            return Path.GetFullPath(folder.Trim());
        }

        /// <summary>The tuner's own folder inside the recording folder (not created here).</summary>
        public DirectoryInfo GetTunerCaptureDiretory(int tunerId)
        {
            return new DirectoryInfo(Path.Combine(GetFullPathToDefaultCaptureFolder(appSrc), TUNER_FOLDER_PREFIX + tunerId.ToString(CultureInfo.InvariantCulture)));
        }

        /// <summary>The tuner's channel list, &lt;id&gt;_DTTChannels.xml in the recording folder.</summary>
        public FileInfo GetFreeViewXMLFileInfo(ApplicationSource source, int tunerId)
        {
            return new FileInfo(Path.Combine(GetFullPathToDefaultCaptureFolder(source), tunerId.ToString(CultureInfo.InvariantCulture) + DTT_CHANNELS_FILE_SUFFIX));
        }

        #endregion

        #region Channel lists

        /// <summary>
        /// Reads a channel list; each service is linked to its network. Null when the file is missing
        /// or cannot be read.
        /// </summary>
        public List<DvbNetwork> GetDVBNetworkList(string xmlPath, bool showLogMsg)
        {
            if (String.IsNullOrEmpty(xmlPath) || !File.Exists(xmlPath))
            {
                if (showLogMsg) Logger.Log("Channel list not found: " + xmlPath);
                return null;
            }
            DTTChannelList list;
            try
            {
                using (FileStream fs = new FileStream(xmlPath, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    list = (DTTChannelList)new XmlSerializer(typeof(DTTChannelList)).Deserialize(fs);
                }
            }
            catch (Exception ex)
            {
                Logger.Log(String.Format("Could not read channel list {0}: {1}", xmlPath, ex.Message));
                return null;
            }
            foreach (DvbNetwork network in list.Networks)
            {
                foreach (DvbService service in network.DvbServices)
                    service.DVBNetwork = network;
                if (showLogMsg)
                    Logger.Log(String.Format("Network {0}/{1} at {2} kHz: {3} services", network.OriginalNetworkID, network.TransportStreamID, network.Frequency, network.DvbServices.Count));
            }
            return list.Networks;
        }

        #endregion

        #region Countries and tuners

        public bool IsCountryCode_AUS(int countryCode) { return countryCode == COUNTRY_CODE_AUS; }

        public bool IsCountryCode_GBR(int countryCode) { return countryCode == COUNTRY_CODE_GBR; }

        public bool IsCountryCode_NZL(int countryCode) { return countryCode == COUNTRY_CODE_NZL; }

        public bool IsCountryCode_ZAF(int countryCode) { return countryCode == COUNTRY_CODE_ZAF; }

        public string GetTunerDisplayName(CV_TUNER tuner)
        {
            switch (tuner)
            {
                case CV_TUNER.Colossus2: return "Hauppauge Colossus 2";
                case CV_TUNER.DVBT_TUNER: return "Digital TV Tuner";
                default: return tuner.ToString();
            }
        }

        /// <summary>Digital TV tuners receive DVB-T; the Colossus 2 capture card does not.</summary>
        public bool TunerSupportDVBT(CV_TUNER tuner)
        {
            return tuner == CV_TUNER.DVBT_TUNER;
        }

        /// <summary>The Colossus 2 records from its external (composite/HDMI) input.</summary>
        public bool TunerSupportExternalInput(CV_TUNER tuner)
        {
            return tuner == CV_TUNER.Colossus2;
        }

        public string GetTunerInputNameComposite()
        {
            return "External Input";
        }

        #endregion

        #region Containers and media probing

        /// <summary>The container of a file extension (with or without the dot); Single when unknown.</summary>
        public VideoContainerType GetSourceVideoContainerType(string ext)
        {
            switch ((ext ?? String.Empty).Trim().TrimStart('.').ToLowerInvariant())
            {
                case "avi": return VideoContainerType.Avi;
                case "wmv":
                case "wma":
                case "asf": return VideoContainerType.WMV;
                case "mp4":
                case "m4a":
                case "m4v":
                case "mov": return VideoContainerType.MP4;
                case "mp3": return VideoContainerType.MP3;
                case "mpg":
                case "mpeg":
                case "vob": return VideoContainerType.MPEG;
                case "ts": return VideoContainerType.MPTS;
                case "m2ts":
                case "mts": return VideoContainerType.m2ts;
                case "wtv":
                case "dvr-ms": return VideoContainerType.wtv;
                case "smi":
                case "sami": return VideoContainerType.SAMI;
                default: return VideoContainerType.Single;
            }
        }

        /// <summary>Whether the container holds sound only (MP3).</summary>
        public bool IsAudioContainerType(ApplicationSource source, VideoContainerType type)
        {
            return type == VideoContainerType.MP3;
        }

        /// <summary>Whether the file has audio streams and no video stream; audioType is left as given.</summary>
        public bool ContainerHasAudioDataOnly(ApplicationSource source, string path, ref AudioEncodingType audioType)
        {
            string output = RunProbe(String.Format("-v error -show_entries stream=codec_type -of csv=p=0 \"{0}\"", path));
            bool hasAudio = false, hasVideo = false;
            foreach (string line in output.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string kind = line.Trim().TrimEnd(',');
                if (kind == "audio") hasAudio = true;
                else if (kind == "video") hasVideo = true;
            }
            return hasAudio && !hasVideo;
        }

        /// <summary>The duration in seconds; 0 when it cannot be read.</summary>
        public double GetVideoFileDuration(ApplicationSource source, string path)
        {
            return ProbeDuration(path);
        }

        /// <summary>The duration in seconds; 0 when it cannot be read.</summary>
        public double GetAudioFileDuration(ApplicationSource source, string path)
        {
            return ProbeDuration(path);
        }

        /// <summary>The media file's duration in seconds through ffprobe; 0 when it cannot be read.</summary>
        public static double ProbeDuration(string path)
        {
            string output = RunProbe(String.Format("-v error -show_entries format=duration -of default=noprint_wrappers=1:nokey=1 \"{0}\"", path));
            double seconds;
            if (Double.TryParse(output.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out seconds) && seconds > 0)
                return seconds;
            return 0;
        }

        /// <summary>Runs ffprobe and returns what it printed (nothing for a file it cannot read).</summary>
        private static string RunProbe(string arguments)
        {
            using (Process probe = new Process())
            {
                probe.StartInfo.FileName = FFPROBE_EXE_NAME;
                probe.StartInfo.Arguments = arguments;
                probe.StartInfo.UseShellExecute = false;
                probe.StartInfo.CreateNoWindow = true;
                probe.StartInfo.RedirectStandardOutput = true;
                probe.StartInfo.RedirectStandardError = true;
                probe.Start();
                probe.ErrorDataReceived += delegate { };
                probe.BeginErrorReadLine();
                string output = probe.StandardOutput.ReadToEnd();
                if (!probe.WaitForExit(PROBE_TIMEOUT_MS))
                {
                    try { probe.Kill(); } catch (Exception) { }
                }
                return output;
            }
        }

        #endregion
    }
}
