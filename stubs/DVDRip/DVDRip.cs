// Stand-in for ElvaRia.DVDRIP: the disc drives are the sub-folders of a drives folder (appSetting
// "DVDRipDrivesFolder", default <CommonApplicationData>/ElvaRia/DVDDrives); a drive holds a disc when it
// has a VIDEO_TS folder. The rip joins the biggest title set's VOBs into one MPEG with ffmpeg.exe.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using ElvaRia.Components.MediaEditor;

namespace ElvaRia.DVDRIP.Data
{
    public class CDRomDevice
    {
        public string Drive { get; set; }
        public string VolumeName { get; set; }
        public bool MediaLoaded { get; set; }
    }

    public static class DVDRipGlobalData
    {
        public static List<CDRomDevice> CDRomDevices = new List<CDRomDevice>();
    }
}

namespace ElvaRia.DVDRIP.BLL
{
    using ElvaRia.DVDRIP.Data;

    public static class DeviceOperation
    {
        private static string _drivesFolder;

        /// <summary>Set by a test; otherwise the appSetting or the default.</summary>
        public static string DrivesFolder
        {
            get
            {
                string folder = _drivesFolder ?? ConfigurationManager.AppSettings["DVDRipDrivesFolder"];
                return String.IsNullOrEmpty(folder) ? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElvaRia", "DVDDrives") : folder;
            }
            set { _drivesFolder = value; }
        }

        /// <summary>Fills DVDRipGlobalData.CDRomDevices with the drives found now.</summary>
        public static void GetCDRom()
        {
            DVDRipGlobalData.CDRomDevices.Clear();
            if (!Directory.Exists(DrivesFolder)) return;
            foreach (string drive in Directory.GetDirectories(DrivesFolder).OrderBy(d => d))
            {
                bool loaded = Directory.Exists(Path.Combine(drive, "VIDEO_TS"));
                DVDRipGlobalData.CDRomDevices.Add(new CDRomDevice { Drive = drive, MediaLoaded = loaded, VolumeName = loaded ? Path.GetFileName(drive) : "" });
            }
        }
    }

    public class DVDRipper
    {
        private readonly string _drive, _volume;
        private readonly IServiceProvider _services;

        public DVDRipper(string drive, string targetFolder, string volumeName, IServiceProvider services)
        {
            _drive = drive;
            _volume = volumeName;
            _services = services;
            TargetFile = Path.Combine(targetFolder, volumeName + ".mpg");
        }

        public string TargetFile { get; private set; }

        /// <summary>Rips the longest title set (VTS_nn_1.VOB onwards) to TargetFile; throws when ffmpeg fails.</summary>
        public void StartRun()
        {
            string videoTs = Path.Combine(_drive, "VIDEO_TS");
            var titleSet = Directory.GetFiles(videoTs, "VTS_*_*.VOB").Where(f => !f.EndsWith("_0.VOB", StringComparison.OrdinalIgnoreCase))
                .GroupBy(f => Path.GetFileName(f).Substring(0, 6)).OrderByDescending(g => g.Sum(f => new FileInfo(f).Length)).FirstOrDefault();
            if (titleSet == null) throw new IOException("No title set on the disc in " + _drive);
            var status = _services == null ? null : (IStatusBarService)_services.GetService(typeof(IStatusBarService));
            var monitor = _services == null ? null : (IProgressMonitor)_services.GetService(typeof(IProgressMonitor));
            if (status != null) status.SetStatus("Ripping " + _volume);
            long total = titleSet.Sum(f => new FileInfo(f).Length);
            using (Process p = new Process())
            {
                p.StartInfo.FileName = "ffmpeg.exe";
                p.StartInfo.Arguments = String.Format("-hide_banner -nostdin -y -nostats -progress pipe:1 -i \"concat:{0}\" -map 0:v? -map 0:a? -c copy -f dvd \"{1}\"",
                    String.Join("|", titleSet.OrderBy(f => f).ToArray()), TargetFile);
                p.StartInfo.UseShellExecute = false;
                p.StartInfo.RedirectStandardOutput = true;
                p.StartInfo.RedirectStandardError = true;
                p.OutputDataReceived += (s, e) =>
                {
                    long size;
                    if (monitor != null && e.Data != null && e.Data.StartsWith("total_size=") && Int64.TryParse(e.Data.Substring(11), NumberStyles.Integer, CultureInfo.InvariantCulture, out size))
                        monitor.Value = (int)Math.Min(100, size * 100 / Math.Max(1, total));
                };
                p.ErrorDataReceived += (s, e) => { };
                p.Start();
                p.BeginOutputReadLine();
                p.BeginErrorReadLine();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new IOException("ffmpeg could not rip " + _drive + " (exit code " + p.ExitCode + ")");
            }
            if (status != null) status.SetStatus("Ripped " + _volume);
        }
    }
}
