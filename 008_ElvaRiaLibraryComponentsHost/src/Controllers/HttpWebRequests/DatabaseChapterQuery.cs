/*
 * Reads the id and context values from a chapter query string with two regexes built once in the
 * static constructor. The parsers are independent, take the first match, and return -1 or null
 * when their key is absent.
 */
namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    class DatabaseChapterQuery
    {
        private const string ID_PATTERN = @"\bid=(?<id>[\d]+)";
        private const string CONTEXT_PATTERN = @"\bcontext=(?<context>[\w]+)";

        private static System.Text.RegularExpressions.Regex idRegex;
        private static System.Text.RegularExpressions.Regex contextRegex;

        static DatabaseChapterQuery()
        {
            idRegex = new System.Text.RegularExpressions.Regex(ID_PATTERN);
            contextRegex = new System.Text.RegularExpressions.Regex(CONTEXT_PATTERN);
        }

        public static int ParseIdQuery(string query)
        {
            var idMatch = idRegex.Match(query);
            if (idMatch.Success)
            {
                string id = idMatch.Groups["id"].Value;
                int idNum = 0;
                // Digits that overflow int and a missing id= both produce -1, so callers cannot
                // tell them apart.
                if (int.TryParse(id, out idNum))
                    return idNum;
            }

            return -1;
        }

        public static string ParseContextQuery(string query)
        {
            var contextMatch = contextRegex.Match(query);
            // A key such as pagecontext= has no word boundary before context and is ignored.
            if (contextMatch.Success)
            {
                return contextMatch.Groups["context"].Value;
            }

            return null;
        }
    }
}
