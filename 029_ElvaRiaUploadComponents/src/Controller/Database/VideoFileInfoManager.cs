/*
 * Keeps a cache of video details (size, length, extension) in XML files keyed by checksum, using
 * the base class's LoadXmlDocument and SaveXmlDocument. Records sit under BinaryDirPath +
 * "Cache\Video File Info\", one file per first two checksum characters, so checksum "ab12" lands
 * in VideoFile_AB.xml. GetVideoFileInfo reads the current folder first, then the older
 * "Cache\Common\Video File Info\" folder, and copies a valid record found there into the current
 * folder. SetVideoFileInfo validates a record, then inserts or updates its VideoFile element. Bad
 * input to either public method throws a plain Exception; a record not found yields null.
 */
using System;
using System.IO;
using System.Xml;

namespace ElvaRia.Upload.Components.Controller.Database {
    public class VideoFileInfoManager : SyncManager {

        #region Constants
        /// <summary>
        /// Older folder, searched only as a fallback and never written by this class.
        /// </summary>
        private const string VIDEO_INFO_DIR_NAME_V1 = @"Common\Video File Info\";
        private const string VIDEO_INFO_DIR_NAME_V2 = @"Video File Info\";
        private const string VIDEO_INFO_XML_PREFIX = @"VideoFile_";
        private const string VIDEO_INFO_ELEMENT = @"VideoFile";
        private const string CHECKSUM_ATTRIBUTE = @"checksum";
        private const string LENGTH_ATTRIBUTE = @"length";
        private const string WIDTH_ATTRIBUTE = @"width";
        private const string HEIGHT_ATTRIBUTE = @"height";
        private const string EXTENSION_ATTRIBUTE = @"extension";
        #endregion

        #region Public properties
        /// <summary>
        /// Setting the path at once creates the hidden current-version folder below the new value.
        /// </summary>
        public override string BinaryDirPath {
            get { return base.BinaryDirPath; }
            set {
                base.BinaryDirPath = value;
                string videoInfoDirPath = GetVideoInfoDirPath ( value, VIDEO_INFO_DIR_NAME_V2 );
                CreateHiddenFolder ( videoInfoDirPath );
            }
        }
        #endregion

        #region Constructor
        public VideoFileInfoManager ( IServiceProvider parentProvider )
            : base ( parentProvider ) {
        }
        #endregion

        #region Public methods
        /// <summary>
        /// Throws for a null identifier or one under two characters. A hit in the current folder is
        /// returned as read, unvalidated; a hit in the old folder is returned only if valid and is
        /// first written to the current folder, so the next call finds it there. Nothing found
        /// gives null.
        /// </summary>
        public VideoFileInfo GetVideoFileInfo ( string identifier ) {
            if ( !IsIdentifierValid ( identifier, true ) ) {
                return null;
            }

            /// Get from current or target file location
            VideoFileInfo videoInfo = GetVideoFileInfoFromCurrentLocation ( identifier );
            ///If failed, get from old file locations
            if ( videoInfo == null ) {
                videoInfo = GetVideoFileInfoFromPreviousLocations ( identifier );
                ///Copy it to the current file locations
                if ( videoInfo != null ) {
                    SetVideoFileInfoToCurrentLocation ( videoInfo );
                }
            }
            return videoInfo;
        }

        /// <summary>
        /// Throws if the record is null, its checksum is under two characters, width or height is
        /// not positive, or the extension is empty; a zero Length passes.
        /// </summary>
        public void SetVideoFileInfo ( VideoFileInfo videoInfo ) {
            if ( !IsVideoInfoValid ( videoInfo, true ) ) {
                return;
            }
            string identifier = GetIdentifier ( videoInfo );
            if ( !IsIdentifierValid ( identifier, true ) ) {
                return;
            }

            SetVideoFileInfoToCurrentLocation ( videoInfo );
        }
        #endregion


        #region Private method

        #region Directory & File
        /// <summary>
        /// An existing folder is left as it is, so its attributes are not reset; only a newly
        /// created folder gets Hidden.
        /// </summary>
        private void CreateHiddenFolder ( string dirPath ) {
            if ( !Directory.Exists ( dirPath ) ) {
                Directory.CreateDirectory ( dirPath ).Attributes = FileAttributes.Hidden | FileAttributes.Directory;
            }
        }
        #endregion

        #region Object validation
        /// <summary>
        /// Two characters is the minimum because GetVideoInfoXmlFilePath takes the first two for
        /// the file name, and Substring would throw on a shorter string. With throwException true
        /// the false return is never reached.
        /// </summary>
        private bool IsIdentifierValid ( string identifier, bool throwException ) {
            if ( identifier == null || identifier.Length < 2 ) {
                if ( throwException ) {
                    throw new Exception ( String.Format ( "Identifier cannot be empty or too short: {0}", identifier ) );
                }
                return false;
            }
            return true;
        }

        /// <summary>
        /// Checks run in the order null, checksum, width and height, extension, so the first
        /// failure decides the message.
        /// </summary>
        private bool IsVideoInfoValid ( VideoFileInfo videoInfo, bool throwException ) {
            if ( videoInfo == null ) {
                if ( throwException ) {
                    throw new Exception ( "Video info cannot be null." );
                }
                return false;
            }
            if ( String.IsNullOrEmpty ( videoInfo.Checksum ) || videoInfo.Checksum.Length < 2 ) {
                if ( throwException ) {
                    throw new Exception ( String.Format ( "Video checksum cannot be null or too short: {0}", videoInfo.Checksum ) );
                }
                return false;
            }
            if ( videoInfo.Height <= 0 || videoInfo.Width <= 0 ) {
                if ( throwException ) {
                    throw new Exception ( String.Format ( "Video width or height info cannot be empty. With: {0}; Height: {1}", videoInfo.Width, videoInfo.Height ) );
                }
                return false;
            }
            if ( String.IsNullOrEmpty ( videoInfo.Extension ) ) {
                if ( throwException ) {
                    throw new Exception ( "Video file extension cannot be null or empty." );
                }
                return false;
            }

            return true;
        }
        #endregion

        #region Path / Identifier helpers
        /// <summary>
        /// The checksum is the record key everywhere: file name, XPath match and checksum
        /// attribute.
        /// </summary>
        private string GetIdentifier ( VideoFileInfo videoInfo ) {
            return videoInfo.Checksum;
        }

        /// <summary>
        /// Parts are joined without a separator, so binaryDirPath needs a trailing backslash;
        /// "C:\Data\" with the current name gives "C:\Data\Cache\Video File Info\".
        /// </summary>
        private string GetVideoInfoDirPath ( string binaryDirPath, string videoInfoDirName ) {
            return String.Format ( "{0}{1}{2}", binaryDirPath, @"Cache\", videoInfoDirName );
        }

        /// <summary>
        /// Only the first two characters, upper-cased, pick the file: "ab12" and "AB99" both map to
        /// VideoFile_AB.xml, while the XPath match on the full checksum stays case-sensitive.
        /// </summary>
        private string GetVideoInfoXmlFilePath ( string videoInfoDirPath, string identifier ) {
            return String.Format ( "{0}{1}{2}.xml", videoInfoDirPath, VIDEO_INFO_XML_PREFIX, identifier.Substring ( 0, 2 ).ToUpper () );
        }
        #endregion

        #region Get / Set regardless of path
        private VideoFileInfo GetVideoInfoFromXml ( string videoInfoDirPath, string identifier ) {
            string documentNsPrefix = null;
            XmlDocument videoInfoXmlDoc = null;
            XmlNamespaceManager nsManager = null;
            XmlElement videoInfoNode = null;

            string xmlFilePath = GetVideoInfoXmlFilePath ( videoInfoDirPath, identifier );
            LoadXmlDocument ( xmlFilePath, null, out videoInfoXmlDoc, out nsManager, out documentNsPrefix );
            // When the base loader yields no document, the lookup ends with null.
            if ( videoInfoXmlDoc == null ) {
                return null;
            }

            // Selects the VideoFile child of the root whose checksum attribute equals identifier
            // exactly, with the prefix and namespace manager the loader returned.
            videoInfoNode = ( XmlElement )videoInfoXmlDoc.SelectSingleNode ( String.Format ( "//{0}:{1}/{0}:{2}[@{3}='{4}']", documentNsPrefix, ROOT_ELEMENT, VIDEO_INFO_ELEMENT, CHECKSUM_ATTRIBUTE, identifier ), nsManager );
            if ( videoInfoNode != null ) {
                string objStr = null;
                int width = 0;
                int height = 0;
                long length = 0;
                string extension = null;
                objStr = videoInfoNode.GetAttribute ( WIDTH_ATTRIBUTE );
                if ( !String.IsNullOrEmpty ( objStr ) ) {
                    // A missing or unparsable attribute leaves the value at zero, since TryParse
                    // writes zero on failure; such a record then fails IsVideoInfoValid.
                    Int32.TryParse ( objStr, out width );
                }
                objStr = videoInfoNode.GetAttribute ( HEIGHT_ATTRIBUTE );
                if ( !String.IsNullOrEmpty ( objStr ) ) {
                    Int32.TryParse ( objStr, out height );
                }
                objStr = videoInfoNode.GetAttribute ( LENGTH_ATTRIBUTE );
                if ( !String.IsNullOrEmpty ( objStr ) ) {
                    Int64.TryParse ( objStr, out length );
                }
                objStr = videoInfoNode.GetAttribute ( EXTENSION_ATTRIBUTE );
                if ( !String.IsNullOrEmpty ( objStr ) ) {
                    extension = objStr;
                }
                // Checksum comes from identifier, not from the XML; extension stays null when the
                // attribute is absent or empty.
                return new VideoFileInfo () {
                    Checksum = identifier,
                    Height = height,
                    Length = length,
                    Width = width,
                    Extension = extension
                };
            }
            return null;
        }
        #endregion

        #region Get / Set in target folder
        private void SetVideoFileInfoToCurrentLocation ( VideoFileInfo videoInfo ) {
            string binaryDirPath = BinaryDirPath;
            string videoInfoDirPath = GetVideoInfoDirPath ( binaryDirPath, VIDEO_INFO_DIR_NAME_V2 );
            // The folder is created, hidden, before the file is saved into it.
            CreateHiddenFolder ( videoInfoDirPath );
            SaveVideoInfoToXml ( videoInfo, videoInfoDirPath );
        }

        private VideoFileInfo GetVideoFileInfoFromCurrentLocation ( string identifier ) {
            string binaryDirPath = BinaryDirPath;
            string videoInfoDirPath = GetVideoInfoDirPath ( binaryDirPath, VIDEO_INFO_DIR_NAME_V2 );
            // Even a read creates the current folder if it is missing.
            CreateHiddenFolder ( videoInfoDirPath );
            return GetVideoInfoFromXml ( videoInfoDirPath, identifier );
        }
        #endregion

        #region Get in previous locations
        /// <summary>
        /// Only the older folder is searched, and it is not created. Validation runs without
        /// throwing, so an old record lacking width, height or extension gives null and is not
        /// copied forward.
        /// </summary>
        private VideoFileInfo GetVideoFileInfoFromPreviousLocations ( string identifier ) {
            string binaryDirPath = BinaryDirPath;
            string videoInfoDirPath = null;

            VideoFileInfo videoInfo = null;

            videoInfoDirPath = GetVideoInfoDirPath ( binaryDirPath, VIDEO_INFO_DIR_NAME_V1 );
            videoInfo = GetVideoInfoFromXml ( videoInfoDirPath, identifier );
            if ( IsVideoInfoValid ( videoInfo, false ) ) {
                return videoInfo;
            }

            return null;
        }
        #endregion

        #region Save
        private void SaveVideoInfoToXml ( VideoFileInfo videoInfo, string videoInfoDirPath ) {
            string documentNsPrefix = null;
            XmlDocument videoInfoXmlDoc = null;
            XmlNamespaceManager nsManager = null;
            XmlElement videoInfoEle = null;
            XmlElement newElement = null;

            string identifier = GetIdentifier ( videoInfo );
            string xmlFilePath = GetVideoInfoXmlFilePath ( videoInfoDirPath, identifier );
            if ( String.IsNullOrEmpty ( xmlFilePath ) ) {
                return;
            }
            LoadXmlDocument ( xmlFilePath, null, out videoInfoXmlDoc, out nsManager, out documentNsPrefix );
            // No document from the loader means nothing is written.
            if ( videoInfoXmlDoc == null ) {
                return;
            }

            string xpath = null;

            XmlElement root = videoInfoXmlDoc.DocumentElement;
            xpath = String.Format ( "//{0}:{1}/{0}:{2}[@{3}='{4}']", documentNsPrefix, ROOT_ELEMENT, VIDEO_INFO_ELEMENT, CHECKSUM_ATTRIBUTE, videoInfo.Checksum );
            // An element with this checksum is updated in place; otherwise a new one is built.
            newElement = ( XmlElement )videoInfoXmlDoc.SelectSingleNode ( xpath, nsManager );
            if ( newElement == null ) {
                // The new element takes the root's namespace so later prefixed XPath lookups match
                // it.
                newElement = videoInfoXmlDoc.CreateElement ( VIDEO_INFO_ELEMENT, root.NamespaceURI );
                newElement.SetAttribute ( CHECKSUM_ATTRIBUTE, videoInfo.Checksum );
                // Length is written only when positive; width and height always; extension
                // lower-cased and only when non-empty.
                if ( videoInfo.Length > 0 ) {
                    newElement.SetAttribute ( LENGTH_ATTRIBUTE, videoInfo.Length.ToString () );
                }
                newElement.SetAttribute ( WIDTH_ATTRIBUTE, videoInfo.Width.ToString () );
                newElement.SetAttribute ( HEIGHT_ATTRIBUTE, videoInfo.Height.ToString () );
                if ( !String.IsNullOrEmpty ( videoInfo.Extension ) ) {
                    newElement.SetAttribute ( EXTENSION_ATTRIBUTE, videoInfo.Extension.ToLower () );
                }

                ///sort by checksum
                xpath = String.Format ( "/{0}:{1}/{0}:{2}[@{3}>'{4}']", documentNsPrefix, ROOT_ELEMENT, VIDEO_INFO_ELEMENT, CHECKSUM_ATTRIBUTE, videoInfo.Checksum );
                XmlElement nextCheckSum = ( XmlElement )videoInfoXmlDoc.SelectSingleNode ( xpath, nsManager );
                // When no element is selected, nextCheckSum is null and InsertBefore appends the
                // new element as the root's last child.
                root.InsertBefore ( newElement, nextCheckSum );

            } else {
                // On update, a zero Length or empty Extension keeps the stored attribute, width
                // and height are always overwritten, and the checksum attribute is not rewritten.
                if ( videoInfo.Length > 0 ) {
                    newElement.SetAttribute ( LENGTH_ATTRIBUTE, videoInfo.Length.ToString () );
                }
                newElement.SetAttribute ( WIDTH_ATTRIBUTE, videoInfo.Width.ToString () );
                newElement.SetAttribute ( HEIGHT_ATTRIBUTE, videoInfo.Height.ToString () );
                if ( !String.IsNullOrEmpty ( videoInfo.Extension ) ) {
                    newElement.SetAttribute ( EXTENSION_ATTRIBUTE, videoInfo.Extension.ToLower () );
                }
            }

            // The whole document is saved back to the same file after either branch.
            SaveXmlDocument ( xmlFilePath, null, videoInfoXmlDoc );
        }
        #endregion

        #endregion
    }
}
