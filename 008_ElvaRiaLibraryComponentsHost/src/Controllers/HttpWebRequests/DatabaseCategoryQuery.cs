/*
 * Extracts id, context and type values from a query string, using one regex per key built once in
 * the static constructor and shared by all calls. Each parser reads only the first match and
 * returns -1 or null when its key is absent.
 */
namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    class DatabaseCategoryQuery
    {
        public const string CONTEXT_CHILD_CATEGORY = "childCategory";
        public const string CONTEXT_CHILD_RECORD = "childRecord";
        public const string TYPE_VIDEO = "video";

        /// <summary>
        /// The word boundary rejects userid= but accepts &amp;id=; only digits are captured, so
        /// id=12a yields 12.
        /// </summary>
        private const string ID_PATTERN = @"\bid=(?<id>[\d]+)";
        private const string CONTEXT_PATTERN = @"\bcontext=(?<context>[\w]+)";
        private const string TYPE_PATTERN = @"\btype=(?<type>[\w]+)";

        private static System.Text.RegularExpressions.Regex idRegex;
        private static System.Text.RegularExpressions.Regex contextRegex;
        private static System.Text.RegularExpressions.Regex typeRegex;

        static DatabaseCategoryQuery()
        {
            idRegex = new System.Text.RegularExpressions.Regex(ID_PATTERN);
            contextRegex = new System.Text.RegularExpressions.Regex(CONTEXT_PATTERN);
            typeRegex = new System.Text.RegularExpressions.Regex(TYPE_PATTERN);
        }

        public static int ParseIdQuery(string query)
        {
            var idMatch = idRegex.Match(query);
            if (idMatch.Success)
            {
                string id = idMatch.Groups["id"].Value;
                int idNum = 0;
                // A digit run too large for int, such as id=99999999999, matches the pattern but
                // fails here and ends at -1.
                if (int.TryParse(id, out idNum))
                    return idNum;
            }

            return -1;
        }

        public static string ParseContextQuery(string query)
        {
            var contextMatch = contextRegex.Match(query);
            if (contextMatch.Success)
            {
                // Capture stops at the first non-word character, so context=childRecord&x=1 gives
                // childRecord, while a bare context= does not match and gives null.
                return contextMatch.Groups["context"].Value;
            }

            return null;
        }

        public static string ParseTypeQuery(string query)
        {
            var typeMatch = typeRegex.Match(query);
            if (typeMatch.Success)
            {
                return typeMatch.Groups["type"].Value;
            }

            return null;
        }
    }
}
