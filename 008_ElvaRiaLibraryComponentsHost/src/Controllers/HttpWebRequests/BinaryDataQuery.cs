/*
 * Pulls the file name and checksum out of a raw URL query string for binary downloads. Each parser
 * runs a precompiled regex and returns the named group's value, or null when the key is absent.
 * The file name is also URL-decoded and rejected when it is not a valid single file name.
 */
using System.IO;
using System.Text.RegularExpressions;
using System.Web;
using ElvaRia.Upload.Components.Net;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    //
    // Class to parse url query parameter for downloading binary data in our system.
    //
    internal static class BinaryDataQuery
    {
        #region Private Constant Data

        /// <summary>
        /// The leading \b lets a key match after '?' or '&amp;' but not inside a longer word. The
        /// name allows word characters, '-', '.', '%' and spaces, so a match stops at the next
        /// '&amp;'.
        /// </summary>
        private const string FILE_NAME_PATTERN = @"\bfileName=(?<fileName>[\w\-.\% ]+)";
        private const string CHECKSUM_PATTERN = @"\bchecksum=(?<checksum>[\w]+)";

        private static Regex fileNameRegex;
        private static Regex checksumRegex;

        #endregion

        #region Static Constructor

        static BinaryDataQuery()
        {
            fileNameRegex = new Regex(FILE_NAME_PATTERN);
            checksumRegex = new Regex(CHECKSUM_PATTERN);
        }

        #endregion

        #region Public Methods

        public static string ParseFileNameQuery(string query)
        {
            Regex regex = fileNameRegex;
            Match match = regex.Match(query);

            if (match.Success)
            {
                string value = match.Groups["fileName"].Value;
                value = HttpUtility.UrlDecode(value);

                // Decoding happens before this check, so 'a%2Fb' becomes 'a/b'. That name has an
                // invalid file name character and yields null, as do the names '.' and '..'.
                if (value == null ||
                    value.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 ||
                    value == "." || value == "..")
                {
                    return null;
                }

                return value;
            }

            return null;
        }

        public static string ParseChecksumQuery(string query)
        {
            Regex regex = checksumRegex;
            Match match = regex.Match(query);

            if (match.Success)
            {
                // The checksum is returned as matched, without URL decoding.
                return match.Groups["checksum"].Value;
            }

            return null;
        }

        #endregion
    }
}
