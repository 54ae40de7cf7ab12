/*
 * Turns a command's parameters into text for error reports. getCommandText gives the SQL and then
 * one "name = value" line per parameter. PopulateExceptionWithCommandParameterData stores the same
 * value text in the exception's Data, keyed by parameter name.
 */
using System;
using System.Data;
using System.Text;

namespace GarvaLia
{
    /// <summary>
    /// Describes a failing command for the log: its text and the parameters it carries.
    /// </summary>
    public static class SqlExceptionHandler
    {
        public static string getCommandText(IDbCommand cmd)
        {
            var s = new StringBuilder(cmd.CommandText);
            foreach (IDataParameter p in cmd.Parameters)
            {
                s.AppendFormat("{0}{1} = {2}", Environment.NewLine, p.ParameterName, valorTexto(p.Value));
            }
            return s.ToString();
        }

        public static void PopulateExceptionWithCommandParameterData(Exception e, IDbCommand cmd)
        {
            foreach (IDataParameter p in cmd.Parameters)
            {
                e.Data[p.ParameterName] = valorTexto(p.Value);
            }
        }

        /// <summary>
        /// Null and DBNull both print as NULL, so a missing value reads as it would in SQL.
        /// </summary>
        private static string valorTexto(object valor)
        {
            return valor == null || valor == DBNull.Value ? "NULL" : valor.ToString();
        }
    }
}
