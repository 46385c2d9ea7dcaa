/*
 * Holds bindable state for an uploaded file, a pair of settings flags and a splash message; each
 * setter raises PropertyChanged only when the new value differs from the stored one.
 * RepositoryFileInfo can encode its path, repository type, location and checksum into a file URI
 * and decode them back. The FileUri getter builds that URI lazily and caches it, and setters of
 * the encoded fields clear the cache. Assigning FileUri parses the query with three shared regexes
 * and pushes the values through the normal setters. SimpleSetting and SplashContent are plain
 * notifying holders.
 */
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Text.RegularExpressions;
using Microsoft.Win32;

namespace ElvaRia.Upload.Accelerate {
    public class RepositoryFileInfo : INotifyPropertyChanged {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// PropertyChanged is null while nothing has subscribed, so the check keeps a setter from
        /// throwing on an unbound instance.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName) {
            if (PropertyChanged != null) {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Supplies a stream on demand; unlike the other properties it raises no change
        /// notification.
        /// </summary>
        public Func<Stream> StreamCreator { get; set; }

        private static Regex repositoryReg;
        private static Regex locationReg;
        private static Regex checksumReg;
        /// <summary>
        /// The patterns are built once per type and shared by every instance. Each name must start
        /// at a word boundary, so a key such as xrepository= does not match. Repository and
        /// location take word characters only, while checksum also allows hyphens, which a Guid in
        /// its usual hyphenated form needs.
        /// </summary>
        static RepositoryFileInfo() {
            const string repositoryRegPattern = @"\brepository=(?<repository>[\w]+)";
            repositoryReg = new Regex(repositoryRegPattern);

            const string locationRegPattern = @"\blocation=(?<location>[\w]+)";
            locationReg = new Regex(locationRegPattern);

            const string checksumRegPattern = @"\bchecksum=(?<checksum>[\w\-]+)";
            checksumReg = new Regex(checksumRegPattern);
        }

        public RepositoryFileInfo() {
        }
        
        public int Id {
            get { return id; }
            set {
                if (id != value) {
                    id = value;
                    OnPropertyChanged("Id");
                }
            }
        }
        public long Size {
            get { return size; }
            set {
                if (size != value) {
                    size = value;
                    OnPropertyChanged("Size");
                }
            }
        }
        /// <summary>
        /// Changing the path, Location or RepositoryType clears the cached URI, so the next FileUri
        /// read rebuilds it with the new value.
        /// </summary>
        public string FilePath {
            get { return filePath; }
            set {
                if (filePath != value) {
                    filePath = value;
                    fileUri = null;
                    OnPropertyChanged("FilePath");
                }
            }
        }
        public ElvaRia.Upload.Components.Controller.Database.DataLocations Location {
            get { return location; }
            set {
                if (location != value) {
                    location = value;
                    fileUri = null;
                    OnPropertyChanged("Location");
                }
            }
        }

        private Upload.Components.Controller.Database.DataLocations _localCacheLocation;
        /// <summary>
        /// Not encoded in the generated URI, so changing it leaves the cached URI alone; the same
        /// holds for Duration.
        /// </summary>
        public Upload.Components.Controller.Database.DataLocations LocalCacheLocation {
            get { return _localCacheLocation; }
            set {
                if (_localCacheLocation != value) {
                    _localCacheLocation = value;
                    OnPropertyChanged("LocalCacheLocation");
                }
            }
        }

        public RepositoryTypes RepositoryType {
            get { return repositoryType; }
            set {
                if (repositoryType != value) {
                    repositoryType = value;
                    fileUri = null;
                    OnPropertyChanged("RepositoryType");
                }
            }
        }
        public Guid Checksum {
            get { return checksum; }
            set {
                if (checksum != value) {
                    checksum = value;
                    OnPropertyChanged("Checksum");
                }
            }
        }
        /// <summary>
        /// The getter builds the URI from the current fields and caches it. The setter compares
        /// against the cache field rather than the getter, so an assignment made before any read
        /// always triggers a parse.
        /// </summary>
        public Uri FileUri {
            get {
                if (fileUri == null) {
                    fileUri = GenerateFileUri();
                }
                return fileUri;
            }
            set {
                if (fileUri != value) {
                    UpdateFileInfo(value);
                    OnPropertyChanged("FileUri");
                }
            }
        }

        private int _duration;
        public int Duration {
            get { return _duration; }
            set {
                if (_duration != value) {
                    _duration = value;
                    OnPropertyChanged("Duration");
                }
            }
        }

        private Uri GenerateFileUri() {
            Uri uri = new Uri(filePath);
            // Percent, hash and question mark are escaped so the URI parser keeps them in the path
            // instead of reading an escape, a fragment or a query. Percent is replaced first so
            // the escapes added for the other two are not escaped again. For example, a path
            // ending in a#b.txt becomes a%23b.txt, followed by
            // ?repository=...&location=...&checksum=...
            string query = string.Format(@"{0}://{1}?repository={2}&location={3}&checksum={4}", Uri.UriSchemeFile, filePath.Replace("%", "%25").Replace("#", "%23").Replace("?", "%3F"), repositoryType, location, checksum);
            Uri fileUri = new Uri(query);
            return fileUri;
        }
        private void UpdateFileInfo(Uri fileUri) {
            if (fileUri.Scheme != Uri.UriSchemeFile) {
                throw new FormatException("uri only supports file scheme");
            }
            // Goes through the FilePath setter, which also clears the cache field; the scheme
            // check above rejects any non-file URI with a FormatException.
            FilePath = fileUri.LocalPath;
            string querystring = fileUri.Query;

            // Missing or unparsable values fall back to Unknown here, Primary for location and
            // Guid.Empty for checksum, so a URI with no query resets all three. Enum.Parse is
            // case-insensitive and also accepts a number, since \w matches digits.
            RepositoryTypes repositoryType = RepositoryTypes.Unknown;
            Match match = repositoryReg.Match(querystring);
            if (match.Success) {
                string repositoryStr = match.Groups["repository"].Value;
                try {
                    repositoryType = (RepositoryTypes)Enum.Parse(typeof(RepositoryTypes), repositoryStr, true);
                } catch {
                }
            }
            RepositoryType = repositoryType;


            Upload.Components.Controller.Database.DataLocations location = Upload.Components.Controller.Database.DataLocations.Primary;
            match = locationReg.Match(querystring);
            if (match.Success) {
                string locationStr = match.Groups["location"].Value;
                try {
                    location = (ElvaRia.Upload.Components.Controller.Database.DataLocations)Enum.Parse(typeof(ElvaRia.Upload.Components.Controller.Database.DataLocations), locationStr, true);
                } catch {
                }
            }
            Location = location;

            Guid checksum = Guid.Empty;
            match = checksumReg.Match(querystring);
            if (match.Success) {
                string checksumStr = match.Groups["checksum"].Value;
                try {
                    // A malformed string makes the Guid constructor throw; the exception is
                    // swallowed and the checksum stays Guid.Empty.
                    checksum = new Guid(checksumStr);
                } catch {
                }
            }
            Checksum = checksum;

            // Must stay last: the RepositoryType and Location setters above null the cache when
            // they change. This line restores the cache to the exact URI given, rather than
            // leaving it to be regenerated.
            this.fileUri = fileUri;
        }

        // private info
        private Uri fileUri;
        private int id;
        private long size;
        private string filePath;
        private ElvaRia.Upload.Components.Controller.Database.DataLocations location;
        private RepositoryTypes repositoryType;
        private Guid checksum;
    }

    public class SimpleSetting : INotifyPropertyChanged {
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName) {
            if (PropertyChanged != null) {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        public SimpleSetting() {
            // Both flags start enabled. Being nullable, they also allow a third, unset state, and
            // a change from true to null counts as a change and raises the event.
            simepleSettingsEnabled = true;
            videoUploadEnabled = true;
        }
        private bool? simepleSettingsEnabled;
        public bool? IsSimpleSettingsEnabled {
            get { return simepleSettingsEnabled; }
            set {
                if (simepleSettingsEnabled != value) {
                    simepleSettingsEnabled = value;
                    OnPropertyChanged("IsSimpleSettingsEnabled");
                }
            }
        }
        private bool? videoUploadEnabled;
        public bool? IsVideoUploadEnabled {
            get { return videoUploadEnabled; }
            set {
                if (videoUploadEnabled != value) {
                    videoUploadEnabled = value;
                    OnPropertyChanged("IsVideoUploadEnabled");
                }
            }
        }
    }

    public class SplashContent : INotifyPropertyChanged {
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName) {
            if (PropertyChanged != null) {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        private string message;
        public string Message {
            get { return message; }
            set {
                if (message != value) {
                    message = value;
                    OnPropertyChanged("Message");
                }
            }
        }
    }
}
