/*
 * Reads the id and context values from a record query string, using two regexes built once in the
 * static constructor and shared by every call. Missing keys give -1 for the id and null for the
 * context.
 */
namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    class DatabaseRecordQuery
    {
        public const string CONTEXT_CHAPTER = "chapters";

        private const string ID_PATTERN = @"\bid=(?<id>[\d]+)";
        private const string CONTEXT_PATTERN = @"\bcontext=(?<context>[\w]+)";

        private static System.Text.RegularExpressions.Regex idRegex;
        private static System.Text.RegularExpressions.Regex contextRegex;

        static DatabaseRecordQuery()
        {
            idRegex = new System.Text.RegularExpressions.Regex(ID_PATTERN);
            contextRegex = new System.Text.RegularExpressions.Regex(CONTEXT_PATTERN);
        }

        public static int ParseIdQuery(string query)
        {
            var idMatch = idRegex.Match(query);
            // For ?id=7&context=chapters this yields 7, and the context parser returns chapters,
            // equal to CONTEXT_CHAPTER.
            if (idMatch.Success)
            {
                string id = idMatch.Groups["id"].Value;
                int idNum = 0;
                if (int.TryParse(id, out idNum))
                    return idNum;
            }

            return -1;
        }

        public static string ParseContextQuery(string query)
        {
            var contextMatch = contextRegex.Match(query);
            // Only the first context= occurrence counts; later duplicates in the same query are
            // ignored.
            if (contextMatch.Success)
            {
                return contextMatch.Groups["context"].Value;
            }

            return null;
        }
    }
}
