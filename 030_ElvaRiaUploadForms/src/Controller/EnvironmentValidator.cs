/*
 * Decides whether some MPEG-4 video decoder can be used by running four probes in a fixed order
 * and stopping at the first one that reports success. Each probe returns true for available and
 * turns any exception from a library call, file check or registry access into false, so the public
 * entry point reports absence instead of throwing. Two probes rely on SeamlessPlayer checks that
 * signal absence by throwing, and one reads the file version of a system DLL. The ffdshow probe
 * writes settings under the current user's registry hive before its check and fills in missing
 * defaults only after the check passes. A separate helper launches a process for a given string.
 */
using System;
using Microsoft.Win32;

namespace ElvaRia.Upload.Forms.Controller
{
    /// <summary>
    /// Holds only static methods and no fields, so nothing carries over between calls except what
    /// the ffdshow probe leaves in the registry.
    /// </summary>
    internal class EnvironmentValidator
    {
        /// <summary>
        /// Probe order decides which side effects happen: the ffdshow probe runs last, so the
        /// registry is touched only when the XviD, DivX and Windows 7 probes have all returned
        /// false. For example, on a machine with XviD installed the method returns true after the
        /// first probe and the other three never run.
        /// </summary>
        public static bool CheckMPEG4VideoDecoderAvailable(System.Windows.Forms.IWin32Window parentWindow)
        {
            // Every probe already catches its own exceptions; this handler also maps anything that
            // still escapes the chain to false.
            try
            {
                if (CheckXviDAvailable()) 
                    return true;
                if (CheckDivxAvailable()) 
                    return true;
                if (CheckWindows7MP4DecoderAvailable()) 
                    return true;
                if (CheckFFDshowAvailable()) 
                    return true;
                return false;
            }
            catch
            {
                return false;
            }
        }


        /// <summary>
        /// Availability is signalled by CheckXviDVideoDecoder returning normally, and any exception
        /// it throws means the decoder is treated as missing.
        /// </summary>
        private static bool CheckXviDAvailable()
        {
            try
            {
                ElvaRia.Player.SeamlessPlayer.CheckXviDVideoDecoder();
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Accepts divx.dll from the system directory only when its file version is 5.1 or later.
        /// Version 6.0 passes the first test and 5.2 the second, while 5.0 and 4.9 fall through to
        /// false. A missing file also gives false without reading any version.
        /// </summary>
        private static bool CheckDivxAvailable()
        {
            System.Diagnostics.FileVersionInfo fv = null;
                
            try
            {
                // Environment.SystemDirectory returns a path with no trailing separator, so the
                // backslash is added before the file name.
                string sDivxPath = Environment.SystemDirectory + "\\divx.dll";
                if (System.IO.File.Exists(sDivxPath))
                {
                    // GetVersionInfo reads the file's version resource, and FileMajorPart and
                    // FileMinorPart are its first two numbers, which the next two lines compare.
                    fv = System.Diagnostics.FileVersionInfo.GetVersionInfo(sDivxPath);
                    if (fv.FileMajorPart >= 6) return true;
                    if (fv.FileMajorPart == 5 && fv.FileMinorPart >= 1) return true;
                }
                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Needs two things to report success: the reported OS version must be 6.1 or higher, and
        /// the player's Windows 7 decoder check must not throw.
        /// </summary>
        private static bool CheckWindows7MP4DecoderAvailable()
        {
            try
            {
                // Check Windows 7
                Version oVersion = Environment.OSVersion.Version;
                // The test accepts 6.1 and anything newer. 6.1 and 6.2 pass through the second
                // clause and 10.0 through the first, while 6.0 and 5.1 return false without
                // calling the player check.
                if (oVersion.Major > 6 || (oVersion.Major == 6 && oVersion.Minor >= 1))
                { // Major = 6, Minor = 1 = Windows 7
                    // New MPEG-4 decoder in Windows 7
                    ElvaRia.Player.SeamlessPlayer.CheckWindows7MP4Decoder();
                    // Reached only when the check above returns normally. An exception from it is
                    // caught below and yields false, so a new enough OS version is not enough on
                    // its own.
                    return true;
                }
                else
                    return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Makes ffdshow usable for this process in three stages, each with its own handler. First
        /// it limits ffdshow to a list of process names that includes ElvaRia.exe. Then it confirms
        /// through the player that the decoder works. Last it fills in any settings that are absent
        /// with default values. The method returns true only when all three stages complete.
        /// </summary>
        private static bool CheckFFDshowAvailable()
        {
            // Declared outside the try blocks so the finally of the last stage can close it.
            RegistryKey ffdshowKey = null;
            try
            {
                // CreateSubKey opens the key if it exists or creates it, and returns it writable
                // in both cases, so the SetValue calls below need no separate creation path.
                ffdshowKey = Registry.CurrentUser.CreateSubKey(@"Software\GNU\ffdshow");
                // The cast expects a string value. A stored value of any other type makes the cast
                // throw, and the handler below turns that into false.
                string sUseOnlyIn = (string)ffdshowKey.GetValue("useonlyin");
                // The existing list is kept. With no value, the list becomes just ElvaRia.exe.
                // With "a.exe" stored, it becomes "a.exe", a newline, then ElvaRia.exe. If the
                // name already appears anywhere in the text, nothing is appended, so repeated
                // calls do not grow the list.
                if (sUseOnlyIn == null)
                {
                    ffdshowKey.SetValue("useonlyin", "ElvaRia.exe");
                }
                else if (sUseOnlyIn.IndexOf("ElvaRia.exe")==-1)
                {
                    ffdshowKey.SetValue("useonlyin", sUseOnlyIn + Environment.NewLine + "ElvaRia.exe");
                }
                // These three flags are written on every call and overwrite any existing value,
                // unlike the defaults further down, which are written only when absent. All of
                // them are written before the decoder check below runs.
                ffdshowKey.SetValue("isUseOnlyin", 1);
                ffdshowKey.SetValue("isBlacklist", 0);
                ffdshowKey.SetValue("isCompMgr", 0);
            }
            catch
            {
                return false;
            }

            // Runs only after the registry stage has succeeded. A throw here means ffdshow is
            // treated as unavailable and none of the defaults below are written, though the
            // process list and flags written above stay in the registry.
            try
            {
                ElvaRia.Player.SeamlessPlayer.CheckFfDShowVideoDecoder();                
            }
            catch
            {
                return false;
            }

            // Each entry writes a default only when GetValue returns null, meaning the value name
            // is absent, so anything the user or ffdshow has already stored is left unchanged.
            // Integer defaults go in as DWORD values and text defaults as string values, following
            // how RegistryKey.SetValue stores int and string arguments.
            try
            {
                if (ffdshowKey.GetValue("8bps") == null)
                    ffdshowKey.SetValue("8bps", 0);
                if (ffdshowKey.GetValue("aasc") == null)
                    ffdshowKey.SetValue("aasc", 0);
                if (ffdshowKey.GetValue("asv1") == null)
                    ffdshowKey.SetValue("asv1", 0);
                // This default is one string value holding several process names separated by
                // semicolons, with a trailing semicolon.
                if (ffdshowKey.GetValue("blacklist") == null)
                    ffdshowKey.SetValue("blacklist", "explorer.exe;oblivion.exe;morrowind.exe;");
                if (ffdshowKey.GetValue("cram") == null)
                    ffdshowKey.SetValue("cram", 1);
                if (ffdshowKey.GetValue("cscd") == null)
                    ffdshowKey.SetValue("cscd", 0);
                if (ffdshowKey.GetValue("cvid") == null)
                    ffdshowKey.SetValue("cvid", 1);
                if (ffdshowKey.GetValue("cyuv") == null)
                    ffdshowKey.SetValue("cyuv", 0);
                if (ffdshowKey.GetValue("div3") == null)
                    ffdshowKey.SetValue("div3", 1);
                if (ffdshowKey.GetValue("dlgCustColor0") == null)
                    ffdshowKey.SetValue("dlgCustColor0", 0);
                if (ffdshowKey.GetValue("dlgCustColor0") == null)
                    ffdshowKey.SetValue("dlgCustColor0", 0);
                // These colour entries are stored as plain integers, each written only if its own
                // name is missing, so a partly filled set keeps its existing entries and gains
                // only the missing ones.
                if (ffdshowKey.GetValue("dlgCustColor1") == null)
                    ffdshowKey.SetValue("dlgCustColor1", 1052688);
                if (ffdshowKey.GetValue("dlgCustColor10") == null)
                    ffdshowKey.SetValue("dlgCustColor10", 10526880);
                if (ffdshowKey.GetValue("dlgCustColor11") == null)
                    ffdshowKey.SetValue("dlgCustColor11", 11579568);
                if (ffdshowKey.GetValue("dlgCustColor12") == null)
                    ffdshowKey.SetValue("dlgCustColor12", 12632256);
                if (ffdshowKey.GetValue("dlgCustColor13") == null)
                    ffdshowKey.SetValue("dlgCustColor13", 13684944);
                if (ffdshowKey.GetValue("dlgCustColor14") == null)
                    ffdshowKey.SetValue("dlgCustColor14", 14737632);
                if (ffdshowKey.GetValue("dlgCustColor15") == null)
                    ffdshowKey.SetValue("dlgCustColor15", 16777215);
                if (ffdshowKey.GetValue("dlgCustColor2") == null)
                    ffdshowKey.SetValue("dlgCustColor2", 2105376);
                if (ffdshowKey.GetValue("dlgCustColor3") == null)
                    ffdshowKey.SetValue("dlgCustColor3", 3158064);
                if (ffdshowKey.GetValue("dlgCustColor4") == null)
                    ffdshowKey.SetValue("dlgCustColor4", 4210752);
                if (ffdshowKey.GetValue("dlgCustColor5") == null)
                    ffdshowKey.SetValue("dlgCustColor5", 5263440);
                if (ffdshowKey.GetValue("dlgCustColor6") == null)
                    ffdshowKey.SetValue("dlgCustColor6", 6316128);
                if (ffdshowKey.GetValue("dlgCustColor7") == null)
                    ffdshowKey.SetValue("dlgCustColor7", 7368816);
                if (ffdshowKey.GetValue("dlgCustColor8") == null)
                    ffdshowKey.SetValue("dlgCustColor8", 8421504);
                if (ffdshowKey.GetValue("dlgCustColor9") == null)
                    ffdshowKey.SetValue("dlgCustColor9", 9474192);
                if (ffdshowKey.GetValue("dlgDecCurrentPage") == null)
                    ffdshowKey.SetValue("dlgDecCurrentPage", 0);
                if (ffdshowKey.GetValue("dlgPosX") == null)
                    ffdshowKey.SetValue("dlgPosX", 364);
                if (ffdshowKey.GetValue("dlgPosY") == null)
                    ffdshowKey.SetValue("dlgPosY", 343);
                if (ffdshowKey.GetValue("dlgRestorePos") == null)
                    ffdshowKey.SetValue("dlgRestorePos", 0);
                if (ffdshowKey.GetValue("dontaskComp") == null)
                    ffdshowKey.SetValue("dontaskComp", 0);
                if (ffdshowKey.GetValue("duck") == null)
                    ffdshowKey.SetValue("duck", 1);
                if (ffdshowKey.GetValue("dvsd") == null)
                    ffdshowKey.SetValue("dvsd", 0);
                if (ffdshowKey.GetValue("dx50") == null)
                    ffdshowKey.SetValue("dx50", 1);
                if (ffdshowKey.GetValue("fastH264") == null)
                    ffdshowKey.SetValue("fastH264", 0);
                if (ffdshowKey.GetValue("ffv1") == null)
                    ffdshowKey.SetValue("ffv1", 1);
                if (ffdshowKey.GetValue("flv1") == null)
                    ffdshowKey.SetValue("flv1", 1);
                if (ffdshowKey.GetValue("fps1") == null)
                    ffdshowKey.SetValue("fps1", 0);
                if (ffdshowKey.GetValue("fvfw") == null)
                    ffdshowKey.SetValue("fvfw", 1);
                if (ffdshowKey.GetValue("h261") == null)
                    ffdshowKey.SetValue("h261", 1);
                if (ffdshowKey.GetValue("h263") == null)
                    ffdshowKey.SetValue("h263", 1);
                if (ffdshowKey.GetValue("h264") == null)
                    ffdshowKey.SetValue("h264", 1);
                if (ffdshowKey.GetValue("hfyu") == null)
                    ffdshowKey.SetValue("hfyu", 1);
                if (ffdshowKey.GetValue("isBlacklist") == null)
                    ffdshowKey.SetValue("isBlacklist", 0);
                if (ffdshowKey.GetValue("isCompMgr") == null)
                    ffdshowKey.SetValue("isCompMgr", 0);
                if (ffdshowKey.GetValue("isUseonlyin") == null)
                    ffdshowKey.SetValue("isUseonlyin", 1);
                if (ffdshowKey.GetValue("iv32") == null)
                    ffdshowKey.SetValue("iv32", 0);
                // Unlike the numeric entries around it, this default is a short text value, so it
                // is stored as a string rather than a DWORD.
                if (ffdshowKey.GetValue("lang") == null)
                    ffdshowKey.SetValue("lang", "en");
                if (ffdshowKey.GetValue("lastPage") == null)
                    ffdshowKey.SetValue("lastPage", 116);
                if (ffdshowKey.GetValue("loco") == null)
                    ffdshowKey.SetValue("loco", 0);
                if (ffdshowKey.GetValue("lvCodecsSelected") == null)
                    ffdshowKey.SetValue("lvCodecsSelected", 0);
                if (ffdshowKey.GetValue("lvCodecsWidth0") == null)
                    ffdshowKey.SetValue("lvCodecsWidth0", 90);
                if (ffdshowKey.GetValue("lvCodecsWidth0") == null)
                    ffdshowKey.SetValue("lvCodecsWidth0", 90);
                if (ffdshowKey.GetValue("lvCodecsWidth1") == null)
                    ffdshowKey.SetValue("lvCodecsWidth1", 76);
                if (ffdshowKey.GetValue("lvCodecsWidth2") == null)
                    ffdshowKey.SetValue("lvCodecsWidth2", 202);
                if (ffdshowKey.GetValue("lvKeysWidth0") == null)
                    ffdshowKey.SetValue("lvKeysWidth0", 240);
                if (ffdshowKey.GetValue("lvKeysWidth1") == null)
                    ffdshowKey.SetValue("lvKeysWidth1", 90);
                if (ffdshowKey.GetValue("lvWidth0") == null)
                    ffdshowKey.SetValue("lvWidth0", 300);
                if (ffdshowKey.GetValue("mjpg") == null)
                    ffdshowKey.SetValue("mjpg", 1);
                if (ffdshowKey.GetValue("mp41") == null)
                    ffdshowKey.SetValue("mp41", 1);
                if (ffdshowKey.GetValue("mp42") == null)
                    ffdshowKey.SetValue("mp42", 1);
                if (ffdshowKey.GetValue("mp43") == null)
                    ffdshowKey.SetValue("mp43", 1);
                if (ffdshowKey.GetValue("mp4v") == null)
                    ffdshowKey.SetValue("mp4v", 1);
                if (ffdshowKey.GetValue("mpegAVI") == null)
                    ffdshowKey.SetValue("mpegAVI", 0);
                if (ffdshowKey.GetValue("mpg1") == null)
                    ffdshowKey.SetValue("mpg1", 0);
                if (ffdshowKey.GetValue("mpg2") == null)
                    ffdshowKey.SetValue("mpg2", 0);
                if (ffdshowKey.GetValue("mss1") == null)
                    ffdshowKey.SetValue("mss1", 0);
                if (ffdshowKey.GetValue("mss2") == null)
                    ffdshowKey.SetValue("mss2", 0);
                if (ffdshowKey.GetValue("mszh") == null)
                    ffdshowKey.SetValue("mszh", 0);
                if (ffdshowKey.GetValue("png1") == null)
                    ffdshowKey.SetValue("png1", 1);
                if (ffdshowKey.GetValue("qpeg") == null)
                    ffdshowKey.SetValue("qpeg", 0);
                if (ffdshowKey.GetValue("qtrle") == null)
                    ffdshowKey.SetValue("qtrle", 1);
                if (ffdshowKey.GetValue("qtrpza") == null)
                    ffdshowKey.SetValue("qtrpza", 1);
                if (ffdshowKey.GetValue("raw_rawv") == null)
                    ffdshowKey.SetValue("raw_rawv", 1);
                if (ffdshowKey.GetValue("rawv") == null)
                    ffdshowKey.SetValue("rawv", 0);
                if (ffdshowKey.GetValue("rle") == null)
                    ffdshowKey.SetValue("rle", 1);
                if (ffdshowKey.GetValue("rt21") == null)
                    ffdshowKey.SetValue("rt21", 0);
                if (ffdshowKey.GetValue("showHints") == null)
                    ffdshowKey.SetValue("showHints", 1);
                if (ffdshowKey.GetValue("subTextpin") == null)
                    ffdshowKey.SetValue("subTextpin", 1);
                if (ffdshowKey.GetValue("subTextpinSSA") == null)
                    ffdshowKey.SetValue("subTextpinSSA", 1);
                if (ffdshowKey.GetValue("svq1") == null)
                    ffdshowKey.SetValue("svq1", 1);
                if (ffdshowKey.GetValue("svq3") == null)
                    ffdshowKey.SetValue("svq3", 1);
                if (ffdshowKey.GetValue("theo") == null)
                    ffdshowKey.SetValue("theo", 3);
                if (ffdshowKey.GetValue("translateMode") == null)
                    ffdshowKey.SetValue("translateMode", 0);
                if (ffdshowKey.GetValue("trayIcon") == null)
                    ffdshowKey.SetValue("trayIcon", 0);
                if (ffdshowKey.GetValue("tscc") == null)
                    ffdshowKey.SetValue("tscc", 0);
                if (ffdshowKey.GetValue("ulti") == null)
                    ffdshowKey.SetValue("ulti", 0);
                if (ffdshowKey.GetValue("vcr1") == null)
                    ffdshowKey.SetValue("vcr1", 0);
                if (ffdshowKey.GetValue("vixl") == null)
                    ffdshowKey.SetValue("vixl", 0);
                if (ffdshowKey.GetValue("vp3") == null)
                    ffdshowKey.SetValue("vp3", 1);
                if (ffdshowKey.GetValue("vp5") == null)
                    ffdshowKey.SetValue("vp5", 1);
                if (ffdshowKey.GetValue("vp6") == null)
                    ffdshowKey.SetValue("vp6", 1);
                if (ffdshowKey.GetValue("vp6f") == null)
                    ffdshowKey.SetValue("vp6f", 1);
                if (ffdshowKey.GetValue("wmv1") == null)
                    ffdshowKey.SetValue("wmv1", 0);
                if (ffdshowKey.GetValue("wmv2") == null)
                    ffdshowKey.SetValue("wmv2", 0);
                if (ffdshowKey.GetValue("wmv3") == null)
                    ffdshowKey.SetValue("wmv3", 0);
                if (ffdshowKey.GetValue("wmvp") == null)
                    ffdshowKey.SetValue("wmvp", 0);
                if (ffdshowKey.GetValue("wnv1") == null)
                    ffdshowKey.SetValue("wnv1", 0);
                if (ffdshowKey.GetValue("wvc1") == null)
                    ffdshowKey.SetValue("wvc1", 0);
                if (ffdshowKey.GetValue("wvp2") == null)
                    ffdshowKey.SetValue("wvp2", 0);
                if (ffdshowKey.GetValue("xvid") == null)
                    ffdshowKey.SetValue("xvid", 1);
                if (ffdshowKey.GetValue("zlib") == null)
                    ffdshowKey.SetValue("zlib", 0);
                if (ffdshowKey.GetValue("zmbv") == null)
                    ffdshowKey.SetValue("zmbv", 0);
                // Reached only after every missing default has been written. If any single write
                // fails, the remaining ones are skipped and false is returned, while the writes
                // already made stay in place.
                return true;
            }
            catch
            {
                return false;
            }
            finally
            {
                // The key is closed on both the success and failure paths of this stage. The null
                // check covers the case where CreateSubKey never returned a key.
                if (ffdshowKey != null)
                {
                    ffdshowKey.Close();
                }
            }
        }

        /// <summary>
        /// Passes the string to Process.Start as the file to open, with no arguments. The Process
        /// object is not kept, so nothing waits for or tracks the launched program. There is no
        /// handler here, so a failure to start is thrown back to the caller.
        /// </summary>
        private static void OpenLinkInWebBrowser(string lpStrUrl)//调用浏览器打开网页
        {
            System.Diagnostics.ProcessStartInfo pInfo = null;
            System.Diagnostics.Process pro = null;
            pInfo = new System.Diagnostics.ProcessStartInfo();
            pInfo.FileName = lpStrUrl; //指定打开的网页地址
            pInfo.CreateNoWindow = false;
            pro = new System.Diagnostics.Process();
            pro.StartInfo = pInfo;
            // Start returns once the launch has been requested, so the caller continues without
            // waiting for the page to load or the process to exit.
            pro.Start();
        }

    }
}
