/*
 * Ordered batch of SQL statements, each with its own OleDb parameters, that the matching
 * ExecuteNonQuery extension runs in one transaction. Both constructors create empty lists, so
 * items and parameters can be added without null checks.
 */
using System.Collections.Generic;
using System.Data.OleDb;

namespace ElvaRia.Data.Local.Models
{
    public class OleDbTransactionParameter
    {
        public List<OleDbTransactionParameterItem> Items { get; set; }

        public OleDbTransactionParameter()
        {
            this.Items = new List<OleDbTransactionParameterItem>();
        }

        public class OleDbTransactionParameterItem
        {
            public string SqlStatement
            {
                get; set;
            }
            public List<OleDbParameter> Parameters
            {
                get; set;
            }

            public OleDbTransactionParameterItem()
            {
                this.Parameters = new List<OleDbParameter>();
            }
        }
    }
}
