using System;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace GarvaLia
{
    /// <summary>
    /// A query with its parameters, named without "@" as in the other SqlBase overloads.
    /// </summary>
    public class SQLQuery
    {
        public string query { get; set; }
        public string[] parametros { get; set; }
        public object[] valores { get; set; }

        /// <summary>
        /// One SqlCommand per query, its parameters added, ready for a connection and transaction.
        /// </summary>
        public static List<SqlCommand> commandList(List<SQLQuery> queries)
        {
            var commands = new List<SqlCommand>();
            foreach (var q in queries)
            {
                var cmd = new SqlCommand(q.query);
                for (int i = 0; q.parametros != null && i < q.parametros.Length; i++)
                {
                    cmd.Parameters.AddWithValue(String.Format("@{0}", q.parametros[i]), q.valores[i] ?? DBNull.Value);
                }
                commands.Add(cmd);
            }
            return commands;
        }
    }
}
