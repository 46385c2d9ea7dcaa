/*
 * Provides the MySQL access layer used by the licence builders. A static factory slot holds the
 * IDbAccessFactory, and callers set it and then Create a WSDbAccess. That object opens a
 * connection from the "cvc" connection string as soon as it is constructed. It runs one SELECT
 * built from Sql plus an optional Condition.
 */
using System;
using System.Data;
using System.Data.Common;
using MySql.Data;
using MySql.Data.MySqlClient;
using System.Configuration;

namespace ElvaRia.License
{
    public interface IDbAccessFactory
    {
        IDbAccess Create();
    }

    public interface IDbAccess : IDisposable
    {
        IDataReader Query();
    }

    public static class DbAccess
    {
        /// <summary>
        /// Shared static state: every builder assigns it before use, and the last assignment wins
        /// for all callers.
        /// </summary>
        public static IDbAccessFactory Factory { get; set; }
    }

    public class WSDbAccess : IDbAccess
    {
        MySqlConnection conn;
        MySqlCommand cmd;

        public string Sql { get; set; }
        public string Condition { get; set; }

        public WSDbAccess()
        {
            conn = new MySqlConnection();
            // Throws at construction if the "cvc" entry is absent from configuration.
            conn.ConnectionString = ConfigurationManager.ConnectionStrings["cvc"].ConnectionString;
            cmd = conn.CreateCommand();

            conn.Open();
        }

        public IDataReader Query()
        {
            // The condition is added with its own "where C.deleted = 0 and", so Sql must not
            // already contain a WHERE when Condition is set, and the condition assumes the
            // customer table is aliased C.
            if (!string.IsNullOrEmpty(Condition))
                Sql = Sql + " where C.deleted = 0 and " + Condition;

            cmd.CommandText = Sql;

            return cmd.ExecuteReader();
        }

        /// <summary>
        /// The command is disposed before the connection that created it.
        /// </summary>
        public void Dispose()
        {
            cmd.Dispose();
            conn.Dispose();
        }
    }

    public class WSDbAcessFactory : IDbAccessFactory
    {
        public IDbAccess Create()
        {
            return new WSDbAccess();
        }
    }
}
