using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using ElvaRia.Upload.Components.Net;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    /// <summary>
    /// Contains information on the query being sent to library content deletion service.
    /// </summary>
    internal class LibraryContentDeletionQuery
    {
        #region Public Constant Data

        //
        // Http query keys
        //
        public const string COMMAND_KEY = "cmd";
        public const string RECORD_ID_KEY = "id";
        public const string RECORD_IDS_KEY = "ids";
        public const string COUNT_KEY = "count";

        //
        // Http query values
        //
        public const string COMMAND_START = "start"; // to start deleting binary contents
        public const string COMMAND_STOP = "stop"; // to stop deleting binary contents
        public const string COMMAND_STATUS = "status"; // to request status of content deletion process
        public const string COMMAND_IS_ENABLED = "isBinaryDeletionEnabled"; // to check if the binary deletion is enabled
        public const string COMMAND_IS_READY_TO_DELETE = "isBinaryReadyToDelete"; // to check if specific binary is ready to be deleted
        public const string COMMAND_IS_DELETED = "isBinaryDeleted"; // to check if specific binary is already deleted

        public const string COMMAND_REPORT = "report"; // to tell content deleter result of approving a record to delete
        public const string COMMAND_PROCESSED_RECORDS = "processedRecords"; // to tell content deleter number of records that are already processed

        public const string COMMAND_RESET_FAILED_STATUS = "resetFailedStatus"; // to command deleter to reset failed status

        #endregion

        #region Private Constant Data

        /// <summary>
        /// \b stops a match inside longer keys, e.g. "xcmd=" is not read as "cmd=". Only the first
        /// occurrence in the query is used.
        /// </summary>
        private const string COMMAND_PATTERN = @"\bcmd=(?<cmd>[\w]+)";
        private const string RECORD_ID_PATTERN = @"\bid=(?<id>[\d]+)";
        /// <summary>
        /// Only digits and commas are captured, so "ids=1,2x" yields just "1,2".
        /// </summary>
        private const string RECORD_IDS_PATTERN = @"\bids=(?<ids>[\d\,]+)";
        private const string COUNT_PATTERN = @"\bcount=(?<count>[\d]+)";

        private static Regex commandRegex;
        private static Regex recordIdRegex;
        private static Regex recordIdsRegex;
        /// <summary>
        /// Split takes a string array, so the separator is also kept in that form.
        /// </summary>
        private static char recordIdSepChar;
        private static string[] recordIdSepChars;
        private static Regex countRegex;

        #endregion

        #region Static Constructor

        static LibraryContentDeletionQuery()
        {
            commandRegex = new Regex(COMMAND_PATTERN);
            recordIdRegex = new Regex(RECORD_ID_PATTERN);
            recordIdsRegex = new Regex(RECORD_IDS_PATTERN);
            recordIdSepChar = ',';
            recordIdSepChars = new string[] { recordIdSepChar.ToString() };
            countRegex = new Regex(COUNT_PATTERN);
        }

        #endregion

        #region Public Static Methods

        /// <summary>
        /// Builds the query value for command query (for requesting deleter service to start deleting).
        /// </summary>
        public static string BuildCommandQueryValue(string cmd)
        {
            return cmd;
        }

        #region Parse Methods

        /// <summary>
        /// Returns null when no cmd key is present; callers must check before comparing against the
        /// command constants.
        /// </summary>
        public static string ParseCommandQuery(string query)
        {
            Regex regex = commandRegex;
            Match match = regex.Match(query);

            if (match.Success)
            {
                // The group names equal the key constants, so a renamed key must be renamed in its
                // pattern too.
                return match.Groups[COMMAND_KEY].Value;
            }

            return null;
        }

        /// <summary>
        /// Returns -1 both when id is absent and when its digits overflow int, e.g.
        /// "id=99999999999".
        /// </summary>
        public static int ParseRecordIdQuery(string query)
        {
            Regex regex = recordIdRegex;
            Match match = regex.Match(query);

            if (match.Success)
            {
                string value = match.Groups[RECORD_ID_KEY].Value;

                int recordId = 0;
                if (int.TryParse(value, out recordId))
                {
                    return recordId;
                }
            }

            return -1;
        }

        /// <summary>
        /// Returns null when ids is absent and an empty list when it has no usable entries, e.g.
        /// "ids=,,". Entries that overflow int are skipped, and duplicates are kept.
        /// </summary>
        public static List<int> ParseRecordIdsQuery(string query)
        {
            Regex regex = recordIdsRegex;
            Match match = regex.Match(query);

            if (match.Success)
            {
                string value = match.Groups[RECORD_IDS_KEY].Value;

                string[] recordIdValues = value.Split(recordIdSepChars, StringSplitOptions.RemoveEmptyEntries);
                List<int> recordIds = new List<int>();

                int recordId = 0;

                foreach (string recordIdValue in recordIdValues)
                {
                    recordId = 0;
                    if (int.TryParse(recordIdValue, out recordId))
                    {
                        recordIds.Add(recordId);
                    }
                }

                return recordIds;
            }

            return null;
        }

        /// <summary>
        /// Returns 0 when count is absent or overflows, so those cases cannot be told apart from an
        /// explicit "count=0".
        /// </summary>
        public static int ParseCountQuery(string query)
        {
            Regex regex = countRegex;
            Match match = regex.Match(query);

            if (match.Success)
            {
                string value = match.Groups[COUNT_KEY].Value;

                int count = 0;
                if (int.TryParse(value, out count))
                {
                    return count;
                }
            }

            return 0;
        }

        #endregion

        #endregion
    }
}
