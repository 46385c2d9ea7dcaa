/*
 * Extension helpers that run SQL on an OleDbConnection. The execute methods open the connection
 * themselves and close it in finally, so it must be closed when they are called and is closed
 * again afterwards, even on failure. Fill leaves opening to the data adapter. The two batch
 * overloads wrap all their statements in one transaction and roll it back before rethrowing any
 * error.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ElvaRia.Data.Local.Models;
using System.Data.OleDb;

namespace ElvaRia.Data.Local
{
    public static class OleDbConnectionExtension
    {
        #region Methods
        public static void Fill(this OleDbConnection conn, DataSet dataSet, string tableName, string sql)
        {
            // The adapter opens a closed connection for the fill and closes it again, and it
            // creates or appends to the table named tableName.
            using (OleDbDataAdapter db = new OleDbDataAdapter(sql, conn))
            {
                db.Fill(dataSet, tableName);
            }
        }

        public static int ExecuteNonQuery(this OleDbConnection conn, string sql)
        {
            int lRes = 0;

            try
            {
                conn.Open();
                using(OleDbCommand com = new OleDbCommand(sql, conn))
                {
                    // Returns the affected row count, or -1 for statements that are not inserts,
                    // updates or deletes.
                    lRes = com.ExecuteNonQuery();
                }
            }
            finally
            {
                conn.Close();
            }

            return lRes;
        }

        public static int ExecuteNonQuery(this OleDbConnection conn, List<string> sqlList)
        {
            int lRes = 0;
            OleDbTransaction trans = null;

            try
            {
                conn.Open();
                trans = conn.BeginTransaction();
                using (OleDbCommand oleDbCmd = new OleDbCommand())
                {
                    oleDbCmd.CommandType = CommandType.Text;
                    oleDbCmd.Connection = conn;
                    oleDbCmd.Transaction = trans;

                    foreach (string sql in sqlList)
                    {
                        oleDbCmd.CommandText = sql;
                        int cnt = oleDbCmd.ExecuteNonQuery();
                        // The result is the sum of the affected counts; a -1 from a non-DML
                        // statement lowers the total.
                        lRes += cnt;
                    }
                }
                // Commits only after every statement has succeeded; any failure goes to the catch,
                // which rolls back all of them.
                trans.Commit();
            }
            catch
            {
                if (trans != null)
                {
                    trans.Rollback();

                }
                throw;
            }
            finally
            {
                if (trans != null)
                {
                    trans.Dispose();

                }
                conn.Close();

            }

            return lRes;
        }

        public static int ExecuteNonQuery(this OleDbConnection conn, OleDbTransactionParameter transactionParameter)
        {
            int lRes = 0;
            OleDbTransaction trans = null;

            try
            {
                conn.Open();
                trans = conn.BeginTransaction();
                using (OleDbCommand oleDbCmd = new OleDbCommand())
                {
                    oleDbCmd.CommandType = CommandType.Text;
                    oleDbCmd.Connection = conn;
                    oleDbCmd.Transaction = trans;

                    foreach (var transactionParameterItem in transactionParameter.Items)
                    {
                        oleDbCmd.CommandText = transactionParameterItem.SqlStatement;
                        foreach(var para in transactionParameterItem.Parameters)
                        {
                            // OleDb binds parameters by position, so each list must follow the
                            // order of the ? placeholders in its statement.
                            oleDbCmd.Parameters.Add(para);
                        }
                        int cnt = oleDbCmd.ExecuteNonQuery();
                        lRes += cnt;
                        // Cleared after each statement so the next item starts with only its own
                        // parameters.
                        oleDbCmd.Parameters.Clear();
                    }
                }
                trans.Commit();
            }
            catch
            {
                if (trans != null)
                {
                    trans.Rollback();

                }
                throw;
            }
            finally
            {
                if (trans != null)
                {
                    trans.Dispose();

                }
                conn.Close();

            }

            return lRes;
        }

        public static T ExecuteScalar<T>(this OleDbConnection conn, string sql)
        {
            T lRes;
            try
            {
                conn.Open();
                using (OleDbCommand com = new OleDbCommand(sql, conn))
                {
                    object obj = com.ExecuteScalar();
                    // DBNull (a NULL value) and null (no rows) both give default(T), for example 0
                    // for int, so neither can be told apart from a real zero.
                    if(obj is DBNull)
                    {
                        lRes = default(T);
                    }
                    else if(obj == null)
                    {
                        lRes = default(T);
                    }
                    else
                    {
                        // The direct cast unboxes, so T must match the provider's type exactly;
                        // for example, an Int32 result read as long throws InvalidCastException.
                        lRes = (T)obj;
                    }
                    
                }
            }
            finally
            {
                conn.Close();
            }
            return lRes;
        }
        
        public static T ExecuteScalar<T>(this OleDbConnection conn, string sql, OleDbParameter[] paras)
        {
            T lRes;
            try
            {
                conn.Open();
                using (OleDbCommand com = new OleDbCommand())
                {
                    com.CommandType = CommandType.Text;
                    com.Connection = conn;
                    com.CommandText = sql;
                    // The array is added as given and bound by position; the same null and cast
                    // rules as in the overload above apply to the result.
                    com.Parameters.AddRange(paras);
                    object obj = com.ExecuteScalar();
                    if(obj is DBNull)
                    {
                        lRes = default(T);
                    }
                    else if(obj == null)
                    {
                        lRes = default(T);
                    }
                    else
                    {
                        lRes = (T)obj;
                    }
                }
            }
            finally
            {
                conn.Close();
            }
            return lRes;
        }

        #endregion Methods
    }
}
