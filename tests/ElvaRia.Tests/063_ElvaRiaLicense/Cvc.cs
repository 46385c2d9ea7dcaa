using System;
using System.Configuration;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Transactions;
using ElvaRia.License;
using MySql.Data.MySqlClient;
using Xunit;

namespace ElvaRia.Tests.License
{
    /// <summary>
    /// Tests that use the cvc MariaDB database (connection string "cvc" of App.config) run one at a time; the name
    /// puts them among the collections that run before any System.Web call (SystemWebLastOrderer).
    /// </summary>
    [CollectionDefinition(Name, DisableParallelization = true)]
    public class CvcCollection
    {
        public const string Name = "Licence cvc database";
    }

    /// <summary>
    /// The cvc database of the tests: the shipped schema (063 Schema/cvc.sql), emptied before each test, with
    /// countries, states and an institution; rows are added through parameters.
    /// </summary>
    internal static class Cvc
    {
        public static readonly DateTime NextYear = DateTime.Today.AddYears(1);
        public static readonly DateTime LastYear = DateTime.Today.AddYears(-1);

        static string SchemaPath([CallerFilePath] string here = "")
        {
            return Path.Combine(Path.GetDirectoryName(here), "..", "..", "..", "063_ElvaRiaLicense", "src", "Schema", "cvc.sql");
        }

        public static void Reset()
        {
            ClearLeftOverAmbientTransaction();
            Exec(File.ReadAllText(SchemaPath()));
            Exec(@"DELETE FROM cv_customer; DELETE FROM cv_state; DELETE FROM cv_country; DELETE FROM cv_institution;
                   DELETE FROM cv_license; DELETE FROM cv_inv; DELETE FROM cv_inv_item; DELETE FROM cv_inv_product; DELETE FROM cv_library_item;
                   INSERT INTO cv_country VALUES (1, 'Australia'), (2, 'United Kingdom');
                   INSERT INTO cv_state VALUES (1, 'New South Wales', 1), (2, 'England', 2);
                   INSERT INTO cv_institution VALUES (1, 'Primary School');");
        }

        /// <summary>
        /// Mono's ServiceHost.Open leaves an ambient transaction on the thread that opened it (a test's WCF
        /// host); once closed, Transaction.Current throws on that thread, and so does MySqlConnection.Open.
        /// When a test thread comes here in that state, its ambient transaction is cleared.
        /// </summary>
        static void ClearLeftOverAmbientTransaction()
        {
            try
            {
                var unused = Transaction.Current;
            }
            catch (InvalidOperationException)
            {
                typeof(Transaction).GetField("ambient", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, null);
            }
        }

        public static void Customer(int id, int officeId, bool deleted = false, int stateId = 1, string name = null, int? institutionId = null)
        {
            Exec("INSERT INTO cv_customer (customer_id, name, state_id, office_id, institution_id, suburb, deleted) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                id, name ?? "School " + id, stateId, officeId, institutionId, "Suburb " + id, deleted ? "1" : "0");
        }

        /// <summary>A licence row; parentId 0 is a legacy top-level licence, any other a child licence.</summary>
        public static void Licence(int customerId, int typeId, int subtypeId, int parentId, string key, string type, DateTime? expires, bool deleted = false)
        {
            Exec("INSERT INTO cv_license (customer_id, lic_type_id, subtype_id, parent_id, name, lic_key, type, expire_date, deleted) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                customerId, typeId, subtypeId, parentId, "Licence " + key, key, type, expires, deleted ? "1" : "0");
        }

        public static void Exec(string sql, params object[] values)
        {
            using (var conn = new MySqlConnection(ConfigurationManager.ConnectionStrings["cvc"].ConnectionString))
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandText = sql;
                for (int i = 0; i < values.Length; i++)
                    cmd.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>Creates one of ElvaRia.License's builders, internal ones included.</summary>
        public static T Builder<T>(string typeName, params object[] args)
        {
            Type type = typeof(ProductRepository).Assembly.GetType("ElvaRia.License." + typeName, true);
            return (T)Activator.CreateInstance(type, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, args, null);
        }
    }
}
