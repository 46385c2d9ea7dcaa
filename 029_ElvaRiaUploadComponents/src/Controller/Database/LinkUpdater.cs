/*
 * Rewrites stored video links from a V1 to a V2 format and turns script embed snippets into iframe
 * snippets. The three static methods are pure string rewrites that report whether anything changed
 * and leave the rewritten text in an out parameter. UpdateLinksFromVersion1ToVersion2 loads
 * matching CV_Videos rows through the inherited Fill, runs the rewrites on each row and writes
 * every change back with one Update call. UpdateLinkFromScriptToIframe stores a caller-supplied
 * embedded link for one record by ID. Both database methods log and swallow exceptions, so callers
 * get no failure signal.
 */
using System;
using System.Data;

using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Controller.Database
{
    public class LinkUpdater : ElvaRiaPackageUtil.Database
    {
        /// <summary>
        /// Host prefixes. A V1 host is swapped for the V2 host only when the V2 host is not already
        /// in the link.
        /// </summary>
        private const string PATTERN_V1 = "http://home.elvaria.";
        private const string PATTERN_V2 = "http://webplayer.elvaria.";

        /// <summary>
        /// Query fragments for direct links, for example "/v.aspx?id=5" becomes "/?p=id=5".
        /// </summary>
        private const string DIRECT_LINK_PARAMETER_PATTERN_V1 = "/v.aspx?";
        private const string DIRECT_LINK_PARAMETER_PATTERN_V2 = "/?p=";

        /// <summary>
        /// The V2 embedded fragment begins with the V1 fragment, so the V2 check must run first to
        /// stop "p=" being inserted twice.
        /// </summary>
        private const string EMBEDDED_LINK_PARAMETER_PATTERN_V1 = "e.aspx?";
        private const string EMBEDDED_LINK_PARAMETER_PATTERN_V2 = "e.aspx?p=";

        /// <summary>
        /// Three script fragments, each replaced by the iframe fragment at the same position. All
        /// three script fragments must be present and all three iframe fragments absent for a
        /// rewrite.
        /// </summary>
        private const string EMBEDDED_LINK_SCRIPT_PATTERN_PARAMETER_1 = "<script src=";
        private const string EMBEDDED_LINK_IFRAME_PATTERN_PARAMETER_1 = "<iframe src=";

        private const string EMBEDDED_LINK_SCRIPT_PATTERN_PARAMETER_2 = "embed";
        private const string EMBEDDED_LINK_IFRAME_PATTERN_PARAMETER_2 = "ev/";

        private const string EMBEDDED_LINK_SCRIPT_PATTERN_PARAMETER_3 = "&w=100%&h=100%\"></script>";
        /// <summary>
        /// The closing iframe fragment fixes the player at 640 by 385.
        /// </summary>
        private const string EMBEDDED_LINK_IFRAME_PATTERN_PARAMETER_3 = "\" frameborder=\"0\" width=\"640\" height=\"385\" allowfullscreen webkitallowfullscreen mozallowfullscreen></iframe>";

        #region Public Member Methods

        /// <summary>
        /// Both constructors pass straight to the base class; the path form chooses the database
        /// file.
        /// </summary>
        public LinkUpdater() : base() { }
        public LinkUpdater(string databaseFilePath) : base(databaseFilePath) { }
        /// <summary>
        /// Applies the host swap, then the parameter swap, each guarded so already converted links
        /// are left as they are. Returns true if either step changed the text. On null or empty
        /// input, updatedLink stays null; otherwise it holds the input even when nothing changed.
        /// </summary>
        public static bool UpdateDirectLinkFromV1ToV2(string originalLink, out string updatedLink)
        {
            updatedLink = null;

            if(string.IsNullOrEmpty(originalLink))
            {
                return false;
            }

            updatedLink = originalLink;
            bool bUpdated = false;

            if(false == updatedLink.Contains(PATTERN_V2))
            {
                if(updatedLink.Contains(PATTERN_V1))
                {
                    updatedLink = updatedLink.Replace(PATTERN_V1, PATTERN_V2);
                    bUpdated = true;
                }
            }

            if(false == updatedLink.Contains(DIRECT_LINK_PARAMETER_PATTERN_V2))
            {
                if(updatedLink.Contains(DIRECT_LINK_PARAMETER_PATTERN_V1))
                {
                    updatedLink = updatedLink.Replace(DIRECT_LINK_PARAMETER_PATTERN_V1, DIRECT_LINK_PARAMETER_PATTERN_V2);
                    bUpdated = true;
                }
            }

            return bUpdated;
        }

        /// <summary>
        /// Same two guarded steps as the direct-link method, with embedded fragments: "e.aspx?x=1"
        /// becomes "e.aspx?p=x=1", while a link already holding "e.aspx?p=" keeps its parameter
        /// part.
        /// </summary>
        public static bool UpdateEmbeddedLinkFromV1ToV2(string originalLink, out string updatedLink)
        {
            updatedLink = null;

            if (string.IsNullOrEmpty(originalLink))
            {
                return false;
            }

            updatedLink = originalLink;
            bool bUpdated = false;

            if (false == updatedLink.Contains(PATTERN_V2))
            {
                if (updatedLink.Contains(PATTERN_V1))
                {
                    updatedLink = updatedLink.Replace(PATTERN_V1, PATTERN_V2);
                    bUpdated = true;
                }
            }

            if (false == updatedLink.Contains(EMBEDDED_LINK_PARAMETER_PATTERN_V2))
            {
                if (updatedLink.Contains(EMBEDDED_LINK_PARAMETER_PATTERN_V1))
                {
                    updatedLink = updatedLink.Replace(EMBEDDED_LINK_PARAMETER_PATTERN_V1, EMBEDDED_LINK_PARAMETER_PATTERN_V2);
                    bUpdated = true;
                }
            }

            return bUpdated;
        }
        
        /// <summary>
        /// On null or empty input, iframeLink stays null and false is returned. If the conditions
        /// fail, it holds the unchanged input.
        /// </summary>
        public static bool UpdateEmbeddedLinkFromScriptToIframe(string originalLink, out string iframeLink)
        {
            bool bUpdated = false;
            iframeLink = null;

            try
            {
                if (string.IsNullOrEmpty(originalLink))
                {
                    return false;
                }

                iframeLink = originalLink;

                if (
                    !iframeLink.Contains(EMBEDDED_LINK_IFRAME_PATTERN_PARAMETER_1) && iframeLink.Contains(EMBEDDED_LINK_SCRIPT_PATTERN_PARAMETER_1)
                    && 
                    !iframeLink.Contains(EMBEDDED_LINK_IFRAME_PATTERN_PARAMETER_2) && iframeLink.Contains(EMBEDDED_LINK_SCRIPT_PATTERN_PARAMETER_2)
                    &&
                    !iframeLink.Contains(EMBEDDED_LINK_IFRAME_PATTERN_PARAMETER_3) && iframeLink.Contains(EMBEDDED_LINK_SCRIPT_PATTERN_PARAMETER_3)
                    )
                {
                    // Each Replace acts on every occurrence, not just the first.
                    iframeLink = iframeLink.Replace(EMBEDDED_LINK_SCRIPT_PATTERN_PARAMETER_1, EMBEDDED_LINK_IFRAME_PATTERN_PARAMETER_1);
                    iframeLink = iframeLink.Replace(EMBEDDED_LINK_SCRIPT_PATTERN_PARAMETER_2, EMBEDDED_LINK_IFRAME_PATTERN_PARAMETER_2);
                    iframeLink = iframeLink.Replace(EMBEDDED_LINK_SCRIPT_PATTERN_PARAMETER_3, EMBEDDED_LINK_IFRAME_PATTERN_PARAMETER_3);

                    bUpdated = true;
                }
            }
            catch (Exception ex)
            {
                // The failure is logged and the method falls through to return false.
                LoggerManager<CvLogger>.RecordMessage(ex, "Fail to update embedded link from <script> to <iframe>", "{8419F72D-4E8D-4E42-A5A8-F06E1ABA83F4}");
            }

            return bUpdated;
        }

        public void UpdateLinksFromVersion1ToVersion2()
        {
            try
            {
                using (ElvaRiaVideo elvaRiaVideo = new ElvaRiaVideo())
                {
                    elvaRiaVideo.EnforceConstraints = false;

                    // A ref argument must match the parameter type exactly, so the typed data set
                    // is held in a DataSet variable for Fill and Update.
                    DataSet _dataSet = elvaRiaVideo;

                    string videoTabelName = elvaRiaVideo.CV_Videos.TableName;

                    // Only rows of object type 1 with both links set are loaded, so the rewrites
                    // never see null columns.
                    string commandString = "SELECT * FROM CV_Videos WHERE ObjectTypeID=1 AND HomeURL IS NOT NULL AND HomeEmbeddedLink IS NOT NULL;";
                    Fill(ref _dataSet, videoTabelName, commandString);

                    foreach (ElvaRiaVideo.CV_VideosRow row in elvaRiaVideo.CV_Videos.Rows)
                    {
                        string updatedLink = null;

                        if (UpdateDirectLinkFromV1ToV2(row.HomeURL, out updatedLink))
                        {
                            row.HomeURL = updatedLink;
                        }

                        // The V1-to-V2 embedded rewrite runs before the iframe rewrite, so the
                        // iframe step works on the already updated link and a row can receive both
                        // changes.
                        if (UpdateEmbeddedLinkFromV1ToV2(row.HomeEmbeddedLink, out updatedLink))
                        {
                            row.HomeEmbeddedLink = updatedLink;
                        }

                        if (UpdateEmbeddedLinkFromScriptToIframe(row.HomeEmbeddedLink, out updatedLink))
                        {
                            row.HomeEmbeddedLink = updatedLink;
                        }
                    }

                    // Changes are written once after the loop. If the loop throws, nothing is
                    // written.
                    Update(ref _dataSet, videoTabelName);
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "Fail to update links into database from version 1 to version 2", "{185D811F-F59B-44AC-9E03-56CA324AD155}");
            }
        }

        /// <summary>
        /// No result is returned: if no row matches the ID, or the row fails the type or HomeURL
        /// filters, nothing changes and the caller is not told.
        /// </summary>
        public void UpdateLinkFromScriptToIframe(int recordId, string iFrameLink) 
        {
            try
            {
                using (ElvaRiaVideo elvaRiaVideo = new ElvaRiaVideo())
                {
                    elvaRiaVideo.EnforceConstraints = false;

                    DataSet _dataSet = elvaRiaVideo;

                    string videoTabelName = elvaRiaVideo.CV_Videos.TableName;

                    string commandString = string.Format("SELECT * FROM CV_Videos WHERE ObjectTypeID=1 AND HomeURL IS NOT NULL AND ID={0};", recordId.ToString());
                    Fill(ref _dataSet, videoTabelName, commandString);

                    foreach (ElvaRiaVideo.CV_VideosRow row in elvaRiaVideo.CV_Videos.Rows)
                    {
                        // The link is stored exactly as given, with no rewrite or check.
                        row.HomeEmbeddedLink = iFrameLink;
                    }

                    Update(ref _dataSet, videoTabelName);
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "Fail to update new <iframe> embedded link into database", "{3F691C78-8F16-4A21-935F-619BBF251496}");
            }
        }
        #endregion
    }
}
