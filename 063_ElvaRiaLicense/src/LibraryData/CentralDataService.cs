using System.Collections.Generic;
using System.Configuration;
using MySql.Data.MySqlClient;

namespace ElvaRia.License.LibraryData
{
    /// <summary>
    /// Reads the item codes of the central content libraries from the cvc database (table
    /// cv_library_item, connection string "cvc").
    /// </summary>
    public class CentralDataService
    {
        public IEnumerable<string> GetItemCodes(int libraryKey)
        {
            var itemCodes = new List<string>();
            using (var conn = new MySqlConnection(ConfigurationManager.ConnectionStrings["cvc"].ConnectionString))
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandText = "SELECT item_code FROM cv_library_item WHERE library_key = @libraryKey AND deleted = '0' ORDER BY item_code";
                cmd.Parameters.AddWithValue("@libraryKey", libraryKey);
                conn.Open();
                using (var reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                        itemCodes.Add(reader.GetString(0));
                }
            }
            return itemCodes;
        }
    }
}
