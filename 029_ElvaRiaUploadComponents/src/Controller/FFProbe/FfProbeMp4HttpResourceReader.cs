/*
 * Probes remote MP4 files over http or https without downloading the media payload. It creates a
 * uniquely named temporary file the size of the remote resource and walks the top-level atoms with
 * ranged requests. Each atom's header and content is copied except for excluded atoms, and skipped
 * regions stay zero-filled so offsets match the original. Copying stops after moov. The probe
 * program then runs on the temporary file, which is deleted afterwards whether probing succeeded
 * or not. The proxy comes from the service chain, which falls back to the master reader and its
 * parent provider.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel.Design;
using System.IO;
using System.Net;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Components.Net;

namespace ElvaRia.Upload.Components.Controller.FFProbe {
    // Try to get media info from Mp4 Http resource site
    // Use client cache solution
    internal class FfProbeMp4HttpResourceReader : IDisposable, IServiceProvider, IFfProbeMediaReader {
        #region Private fields
        private bool disposed = false;
        private ServiceContainer services;
        /// <summary>
        /// Top-level atom after which copying stops. In MP4 files, moov holds the metadata the
        /// probe reports.
        /// </summary>
        private const string MOOV_ATOM_NAME = "moov";
        private string ffprobeFilePath;
        /// <summary>
        /// Atom names whose content is skipped instead of downloaded. Only their header bytes are
        /// copied.
        /// </summary>
        private List<string> excludedAtomContentNames;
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
                    // The flag is set in finally so a disposal that threw is not retried by the
                    // finalizer.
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

        #region IMediaInfoReader Members
        bool IFfProbeMediaReader.CanRead(Uri mediaUri) {
            return this.CanReadMedia(mediaUri);
        }

        FfProbeResult IFfProbeMediaReader.Read(Uri mediaUri) {
            FfProbeResultContents content = FfProbeConstants.DefaultReadContent;
            return this.GetFfProbeResultFromWeb(mediaUri, content);
        }

        FfProbeResult IFfProbeMediaReader.Read(Uri mediaUri, FfProbeResultContents content) {
            return this.GetFfProbeResultFromWeb(mediaUri, content);
        }
        #endregion

        #region Public properties
        public string FfProbeFilePath {
            get { return this.ffprobeFilePath; }
            set {
                if (this.ffprobeFilePath != value) {
                    this.ffprobeFilePath = System.IO.Path.GetFullPath(value);
                }
            }
        }
        #endregion
 
        #region Constructor
        public FfProbeMp4HttpResourceReader(IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
            // mdat holds the media samples, usually the bulk of the file.
            this.excludedAtomContentNames = new List<string>() { "mdat" };
            this.ffprobeFilePath = System.IO.Path.Combine(
                ElvaRia.Upload.Components.Properties.Settings.Default.FFProbeFilePath);
        }

        ~FfProbeMp4HttpResourceReader() {
            this.Dispose(false);
        }
        #endregion

        #region Private methods

        // Only check whether url side is http or https and points to an mp4 file
        private bool CanReadMedia(Uri mediaUri) {
            if (mediaUri.Scheme == Uri.UriSchemeHttp ||
                mediaUri.Scheme == Uri.UriSchemeHttps) {
                if (System.IO.Path.HasExtension(mediaUri.AbsolutePath) &&
                    string.Compare(System.IO.Path.GetExtension(mediaUri.AbsolutePath), ".mp4", true) == 0) {
                    return true;
                }
            }
            return false;
        }

        private string CreateTempFile() {
            string tempFolderPath = Path.GetTempPath();
            // Files go under the user's temp folder in ElvaRia\Temp, which is created on first
            // use.
            string subFolder = @"ElvaRia\Temp\";
            tempFolderPath = Path.Combine(tempFolderPath, subFolder);
            if (!Directory.Exists(tempFolderPath)) {
                Directory.CreateDirectory(tempFolderPath);
            }

            // A GUID name keeps concurrent probes from sharing a file.
            string fileName = Guid.NewGuid().ToString() + ".mp4";
            return Path.Combine(tempFolderPath, fileName);
        }

        private void DisposeUriData(UriData data) {
            if (data == null) {
                return;
            }

            // Returning early on a null stream makes repeated calls harmless, which the finally in
            // CopyMp4AtomData relies on after the per-step releases.
            if (data.Stream == null) {
                return;
            }

            try {
                data.Stream.Close();
            } catch {
                // ignore
            }

            try {
                data.Stream.Dispose();
            } catch {
                // ignore
            }

            // Clearing the reference marks the data as released for later calls.
            data.Stream = null;
        }

        // Copy atom headers and all atoms up to moov to local file system, skipping excluded atom contents
        private void CopyMp4AtomData(Uri mediaUri, string destinationFilePath, List<string> excludedAtomContentNames) {
            // Resolved through this reader's service container, which defers to the master reader
            // and then its parent.
            IWebProxy proxy = this.GetService<IWebProxy>();

            UriData data = null;
            try {
                // This first request reads only existence and length. Its stream is released
                // before the ranged downloads start.
                data = WebRequestUtil.GetUriData(proxy, mediaUri);
                if (data == null) {
                    throw new WebException(string.Format("Cannot get URI info. {0}", mediaUri.ToString()));
                }

                if (!data.Exists) {
                    throw new WebException(string.Format("URI data doesn't exists. {0}", mediaUri.ToString()));
                }

                if (data.Length <= 0) {
                    throw new WebException(string.Format("URI data size is 0. {0}", mediaUri.ToString()));
                }

                long contentLength = data.Length;

                this.DisposeUriData(data);

                using (FileStream fs = new FileStream(destinationFilePath, FileMode.Create, FileAccess.ReadWrite)) {
                    long position = 0;
                    
                    // Presizing the file to the full remote length means skipped atoms read as
                    // zeros and every copied atom sits at its original offset.
                    fs.SetLength(contentLength);
                    fs.Position = 0;

                    while (position < contentLength) {
                        int atomHeaderLength = 4 + 4; // 4 Byte Atom size + 4 Atom name length
                        int atomLength64 = 8; // 8 Byte for 64 bit size

                        // 16 bytes cover the largest header: a 4-byte size, a 4-byte name and an
                        // optional 8-byte extended size.
                        int earlyClipLength = atomHeaderLength + atomLength64;

                        // Step 1: fecth atom size length via http
                        data = WebRequestUtil.GetUriContent(proxy, mediaUri, position, position + (earlyClipLength - 1));

                        // read 32-bit atom size
                        long atomSize = 0;

                        // The range fetched runs from position to position+15, but only the first
                        // 8 bytes are read unless an extended size follows.
                        int size32BitLength = FfProbeMediaReader.ATOM_SIZE_32_BIT_LENGTH;
                        byte[] size32BitContent = new byte[size32BitLength];
                        data.Stream.ReadByByte(size32BitContent, 0, size32BitLength);
                        fs.Write(size32BitContent, 0, size32BitLength);
                        // The size is big-endian: bytes 00 00 00 20 give 32, which covers the
                        // 8-byte header plus 24 content bytes.
                        atomSize = FfProbeMediaReader.ConverHexToLong(size32BitContent);

                        // Proprocess atom header tag name
                        int atomNameLength = FfProbeMediaReader.ATOM_NAME_LENGTH;
                        byte[] atomNameContent = new byte[atomNameLength];
                        data.Stream.ReadByByte(atomNameContent, 0, atomNameLength);
                        fs.Write(atomNameContent, 0, atomNameLength);

                        // Trimmed names compare cleanly against the excluded list and moov.
                        string atomName = FfProbeMediaReader.ConvertToString(atomNameContent);

                        // Step 2: parse atom parameters, getting atom clip length and data skip length
                        long contentLengthToWrite = 0; //Atom clip length

                        // Size 0 means the atom runs to the end of the resource. An atom starting
                        // at position 1000 in a 5000-byte file has 3992 content bytes after its
                        // 8-byte header.
                        if (atomSize == 0) {
                            contentLengthToWrite = contentLength - position - FfProbeMediaReader.ATOM_NAME_LENGTH - FfProbeMediaReader.ATOM_SIZE_32_BIT_LENGTH;
                            position += FfProbeMediaReader.ATOM_NAME_LENGTH + FfProbeMediaReader.ATOM_SIZE_32_BIT_LENGTH;
                        } else if (atomSize == 1) {
                            // Size 1 means the real size follows in 8 more bytes. Those bytes
                            // count in the atom length, so the content is the size minus 16.
                            int atomSize64BitLength = FfProbeMediaReader.ATOM_SIZD_64_BIT_LENGTH;
                            byte[] atomSize64Content = new byte[atomSize64BitLength];
                            data.Stream.ReadByByte(atomSize64Content, 0, atomSize64BitLength);

                            fs.Write(atomSize64Content, 0, atomSize64BitLength);

                            atomSize = FfProbeMediaReader.ConverHexToLong(atomSize64Content);

                            contentLengthToWrite = atomSize - FfProbeMediaReader.ATOM_NAME_LENGTH - FfProbeMediaReader.ATOM_SIZE_32_BIT_LENGTH - FfProbeMediaReader.ATOM_SIZD_64_BIT_LENGTH;

                            position += FfProbeMediaReader.ATOM_NAME_LENGTH + FfProbeMediaReader.ATOM_SIZE_32_BIT_LENGTH + FfProbeMediaReader.ATOM_SIZD_64_BIT_LENGTH;
                        } else {
                            // For an ordinary atom of size 32 at position 0, the content is 24
                            // bytes. Position moves to 8 here, then to 32 after the copy.
                            contentLengthToWrite = atomSize - FfProbeMediaReader.ATOM_NAME_LENGTH - FfProbeMediaReader.ATOM_SIZE_32_BIT_LENGTH;

                            position += FfProbeMediaReader.ATOM_NAME_LENGTH + FfProbeMediaReader.ATOM_SIZE_32_BIT_LENGTH;
                        }

                        // The header stream is released before the content request, so only one
                        // response is open at a time.
                        this.DisposeUriData(data);

                        // Step 3: copy data into target file
                        if (contentLengthToWrite > 0) {
                            // For an excluded atom the file pointer skips past the content,
                            // leaving zeros. Position still advances, so the next header is read
                            // at its true offset.
                            if (excludedAtomContentNames.Contains(atomName)) {
                                // Seek to next pos
                                fs.Seek(contentLengthToWrite, SeekOrigin.Current);
                            } else {
                                // The range end is inclusive, so position + length - 1 fetches
                                // exactly contentLengthToWrite bytes.
                                data = WebRequestUtil.GetUriContent(proxy, mediaUri, position, position + contentLengthToWrite - 1);
                                data.Stream.WriteByByte(fs, contentLengthToWrite);
                                this.DisposeUriData(data);
                            }

                            position += contentLengthToWrite;
                        }

                        // The name match ignores case. Atoms after moov are never fetched, and the
                        // loop also ends when position reaches the resource length.
                        if (string.Compare(atomName, MOOV_ATOM_NAME, true) == 0) {
                            break;
                        }
                    }
                }

            } finally {
                // Releases whatever response was still open if any step threw.
                this.DisposeUriData(data);
            }
        }

        private FfProbeResult GetFfProbeResultFromWeb(Uri mediaUri, FfProbeResultContents content) {
            string tempFilePath = null;

            try {
                // Created inside try so the finally can remove it. If creation throws,
                // File.Exists(null) is false and nothing is deleted.
                tempFilePath = this.CreateTempFile();

                this.CopyMp4AtomData(mediaUri, tempFilePath, this.excludedAtomContentNames);

                // The probe gets the local path of the partial copy, not the network address.
                return FfProbeMediaReader.Execuate(this.ffprobeFilePath, content, tempFilePath);
            } finally {
                try {
                    // Deletion failures are swallowed so they do not replace the probe result or
                    // the exception already thrown.
                    if (File.Exists(tempFilePath)) {
                        File.Delete(tempFilePath);
                    }
                } catch {
                    /* ignore */
                }
            }
        }
        #endregion
    }
}
