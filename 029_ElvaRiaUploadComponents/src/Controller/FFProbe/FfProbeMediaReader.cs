/*
 * Chooses a probing strategy for a media URI and returns the probe program's JSON output
 * deserialized into FfProbeResult. The constructor resolves the probe program against the entry
 * directory, then builds an ordered list of readers. Each reader gets that path and this object as
 * its service parent. CanRead and Read ask the readers in order and use the first one that accepts
 * the URI. The static helpers hold the process launch shared by the readers and the byte
 * conversions used when parsing MP4 atom headers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.ComponentModel.Design;

namespace ElvaRia.Upload.Components.Controller.FFProbe {
    // Master FfProbe reader
    public class FfProbeMediaReader : IDisposable, IServiceProvider, IFfProbeMediaReader {
        #region Private fields
        private bool disposed = false;
        private ServiceContainer services;

        /// <summary>
        /// Byte widths of MP4 atom header fields: the 32-bit size, the 64-bit extended size and the
        /// four-character name.
        /// </summary>
        internal const int ATOM_SIZE_32_BIT_LENGTH = 4;
        internal const int ATOM_SIZD_64_BIT_LENGTH = 8;
        internal const int ATOM_NAME_LENGTH = 4;
        /// <summary>
        /// Milliseconds passed to WaitForExit, which runs only after standard output has been read
        /// to the end.
        /// </summary>
        private const int PROCESS_EXIT_TIMEOUT = 300000; // 5 minutes

        private string ffprobeFilePath;

        private List<IFfProbeMediaReader> readers;
        #endregion

        #region Public methods
        public void Dispose() {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) {
            if (!this.disposed) {
                try {
                    this.services.Dispose();
                } catch {
                    /* ignore */
                } finally {
                    this.disposed = true;
                }
            }
        }
        #endregion

        #region IServiceProvider Members
        object IServiceProvider.GetService(Type serviceType) {
            if (this.services != null) {
                return this.services.GetService(serviceType);
            }
            return null;
        }
        #endregion

        #region IFfProbeMediaReader Members
        bool IFfProbeMediaReader.CanRead(Uri mediaUri) {
            // True when any reader in the list accepts the URI.
            return !(this.GetReader(mediaUri) == null);
        }

        FfProbeResult IFfProbeMediaReader.Read(Uri mediaUri) {
            // Format is passed on explicitly, so the child readers' own defaults for the
            // one-argument Read are not used.
            FfProbeResultContents content = FfProbeResultContents.Format;
            IFfProbeMediaReader reader = this.GetReader(mediaUri);

            if (reader != null) {
                return reader.Read(mediaUri, content);
            }

            // Reached when no reader accepts the URI, for example an ftp address or a local file
            // without an extension.
            throw new ArgumentException(string.Format("Cannot read media {0}", mediaUri.ToString()));
        }

        FfProbeResult IFfProbeMediaReader.Read(Uri mediaUri, FfProbeResultContents content) {
            IFfProbeMediaReader reader = this.GetReader(mediaUri);
            if (reader != null) {
                return reader.Read(mediaUri, content);
            }

            throw new ArgumentException(string.Format("Cannot read media {0}", mediaUri.ToString()));
        }
        #endregion

        #region Public properties
        public string FfProbeFilePath {
            get{ return this.ffprobeFilePath;}
            set{
                if (this.ffprobeFilePath != value) {
                    // Changing this later updates only the master's field. Readers built by the
                    // constructor keep the path they were given.
                    this.ffprobeFilePath = System.IO.Path.GetFullPath(value);
                }
            }
        }
        #endregion

        #region Constructor
        public FfProbeMediaReader(IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);

            string entryDirPath = ElvaRia.Upload.Components.Data.FilePathFinder.GetEntryDirPath();
            // A relative setting such as tools\ffprobe.exe becomes an absolute path under the
            // entry directory.
            this.ffprobeFilePath = System.IO.Path.Combine(entryDirPath, ElvaRia.Upload.Components.Properties.Settings.Default.FFProbeFilePath);

            // This must come after the path assignment, because each reader copies ffprobeFilePath
            // in its initializer.
            this.InitializeReaders();
        }

        ~FfProbeMediaReader() {
            this.Dispose(false);
        }
        #endregion

        #region Private methods
        private void InitializeReaders() {
            // Order matters because GetReader takes the first match. Http .mp4 addresses go to the
            // mp4 reader, and other http addresses with an extension fall through to the intranet
            // reader.
            this.readers = new List<IFfProbeMediaReader>{
                // 1, Try to get Media info from local file
                new FfProbeFileIReader(this){ FfProbeFilePath = this.ffprobeFilePath },

                // 2, Try to get media info from Mp4 Http resource site
                // It is using client cache solution
                new FfProbeMp4HttpResourceReader(this){ FfProbeFilePath = this.ffprobeFilePath},

                // 3, Try to get media info from Intranet
                // use FfProbe and HTTP streaming to get media info
                new FfProbeIntranetMediaReader(this){ FfProbeFilePath = this.ffprobeFilePath}
            };
        }

        internal static int ConvertToInt(byte[] data) {
            // Reverses the caller's array in place on little-endian machines so the big-endian
            // bytes read correctly. {0,0,0,32} gives 32 and leaves the array as {32,0,0,0}.
            if (BitConverter.IsLittleEndian) {
                Array.Reverse(data);
            }
            return BitConverter.ToInt32(data, 0);
        }

        internal static long ConvertToLong(byte[] data) {
            if (BitConverter.IsLittleEndian) {
                Array.Reverse(data);
            }
            return BitConverter.ToInt64(data, 0);
        }

        internal static long ConverHexToLong(byte[] data) {
            // Reads the bytes as a big-endian hex number without changing the array.
            // {0x00,0x00,0x01,0x00} becomes "00000100" and then 256.
            return Convert.ToInt64(BitConverter.ToString(data, 0).Replace("-", string.Empty), 16);
        }

        internal static string ConvertToString(byte[] data) {
            // Whitespace is trimmed first, then NUL padding, so four-character atom names compare
            // cleanly.
            return System.Text.Encoding.ASCII.GetString(data).Trim().Trim(new char[] { (char)0 });
        }

        internal static FfProbeResult Execuate(string programFilePath, FfProbeResultContents content, string mediaUrl) {
            // Checked first so a missing program gives a FileNotFoundException instead of a failed
            // process start.
            if (!System.IO.File.Exists(programFilePath)) {
                throw new System.IO.FileNotFoundException("Could not find FfProbe program file.", programFilePath);
            }

            string ffprobeArguments = null;
            // Any content value other than Streams gets the format arguments.
            switch (content) {
                case FfProbeResultContents.Format:
                    ffprobeArguments = "-show_format -print_format json -v quiet -i \"{0}\"";
                    break;
                case FfProbeResultContents.Streams:
                    ffprobeArguments = "-show_streams -print_format json -v quiet -i \"{0}\"";
                    break;
                default:
                    ffprobeArguments = "-show_format -print_format json -v quiet -i \"{0}\"";
                    break;
            }

            // Embedded double quotes are escaped so the address stays one quoted argument. A null
            // address becomes an empty argument.
            ffprobeArguments = string.Format(ffprobeArguments, (mediaUrl ?? string.Empty).Replace("\"", "\\\""));

            System.Diagnostics.ProcessStartInfo ffprobeStartInfo = new System.Diagnostics.ProcessStartInfo() {
                Arguments = ffprobeArguments,
                CreateNoWindow = true,
                FileName = programFilePath,
                RedirectStandardOutput = true,
                UseShellExecute = false,
            };

            string output = null;
            using (System.Diagnostics.Process process = new System.Diagnostics.Process() { StartInfo = ffprobeStartInfo }) {
                process.Start();
                // Output is read to the end before waiting, so the probe cannot stall on a full
                // output pipe.
                output = process.StandardOutput.ReadToEnd();
                process.WaitForExit(PROCESS_EXIT_TIMEOUT);
            }

            System.Web.Script.Serialization.JavaScriptSerializer javaScriptSerializer = new System.Web.Script.Serialization.JavaScriptSerializer();
            // JavaScriptSerializer maps JSON keys onto FfProbeResult properties by name. The -v
            // quiet option keeps log text out of the output it parses.
            return javaScriptSerializer.Deserialize<FfProbeResult>(output);
        }

        private IFfProbeMediaReader GetReader(Uri mediaUri) {
            foreach (IFfProbeMediaReader reader in this.readers) {
                if (reader.CanRead(mediaUri)) {
                    return reader;
                }
            }
            return null;
        }
        #endregion
    }
}
