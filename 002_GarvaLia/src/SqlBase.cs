/*
 * Runs SQL Server statements and queries through ADO.NET and returns row counts, identity values,
 * scalars, DataSet, DataTable or DataRow results, or an open reader. Each method builds a
 * SqlCommand from text. It first swaps any "@IN " marker for a literal list made by crea_IN, then
 * binds Parametros as "@name" parameters, sending null values as DBNull. Most methods open their
 * own connection, from an O_Conexion argument or from Constantes_Entorno.Instance.o_conexion. The
 * executeNonQuery and batch methods commit after their last statement or roll back on failure;
 * overloads taking a SqlConnection and SqlTransaction leave both to the caller. Failed commands
 * are logged with their text through escribeLog and rethrown.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Net.Mail;
using System.Text;
 
namespace GarvaLia
{
    /// <summary>
    /// Has no instance fields, so calls share nothing except the database and the static
    /// LoggerHelper.logger that escribeLog writes to.
    /// </summary>
    public class SqlBase : LoggerHelper
    {
        public SqlBase()
        {
        }

        /// <summary>
        /// Runs one unparameterized statement in its own transaction and returns the count
        /// ExecuteNonQuery reports. The using block closes the connection on every exit path. The
        /// commit comes only after the statement succeeds, so on failure nothing it changed is
        /// kept.
        /// </summary>
        public int executeNonQuery(O_Conexion o_conexion, string query)
        {
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                myConnection.Open();
                // BeginTransaction must follow Open. The command is then tied to this transaction
                // because SqlClient refuses to run a command on a connection with a pending local
                // transaction unless the command's Transaction is set.
                var mTransc = myConnection.BeginTransaction();
                var cmd = new SqlCommand
                {
                    Connection = myConnection,
                    Transaction = mTransc,
                    CommandText = query
                };
                try
                {
                    cmd.Prepare();
                    // For statements that report no row count, such as DDL or a batch run with SET
                    // NOCOUNT ON, ExecuteNonQuery returns -1 rather than a count.
                    int rowsAffected = cmd.ExecuteNonQuery();
                    mTransc.Commit();

                    return rowsAffected;
                }
                catch (Exception e)
                {
                    // Rollback comes before logging, so the changes are undone even if writing the
                    // log throws. The original exception is then passed on to the caller.
                    mTransc.Rollback();
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Same flow as the O_Conexion overload, but it takes the connection string from
        /// Constantes_Entorno.Instance.o_conexion and removes the command time limit.
        /// </summary>
        public int executeNonQuery(string query)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                SqlCommand cmd = null;
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                // CommandTimeout 0 means no limit, so a long statement waits for the server
                // instead of failing after the default 30 seconds.
                cmd = new SqlCommand
                {
                    Connection = myConnection,
                    Transaction = mTransc,
                    CommandText = query,
                    CommandTimeout = 0
                };
                try
                {
                    cmd.Prepare();
                    int rowsAffected = cmd.ExecuteNonQuery();
                    mTransc.Commit();

                    return rowsAffected;
                }
                catch (Exception e)
                {
                    mTransc.Rollback();
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        public int executeNonQuery(O_Conexion o_conexion, string query, string[] Parametros, string[] Valores, List<string> list = null)
        {
            
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                SqlCommand cmd = null;
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                cmd = new SqlCommand
                {
                    Connection = myConnection,
                    Transaction = mTransc,
                    CommandText = query
                };
                try
                {
                    if (list != null)
                    {
                        // Only the exact text "@IN " with its trailing space is replaced, and
                        // every occurrence gets the same list. For example, "WHERE code @IN AND x
                        // = @x" with list {"A","B"} becomes "WHERE code IN ('A','B') AND x = @x".
                        // A marker at the very end of the text with no trailing space is left
                        // unchanged.
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }

                    cmd.Prepare();

                    // Parametros.Count() is the LINQ count, so a null Parametros throws
                    // ArgumentNullException here, inside the try, and the transaction is rolled
                    // back.
                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        // AddWithValue infers the SQL type from the value, so string values go out
                        // as NVarChar. The cast to object is what lets the ?? operator combine a
                        // string with DBNull.Value.
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }
                    int rowsAffected = cmd.ExecuteNonQuery();
                    mTransc.Commit();

                    return rowsAffected;
                }
                catch (Exception e)
                {
                    mTransc.Rollback();
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Runs on a connection and transaction that the caller owns. Nothing here opens, commits,
        /// rolls back or closes them, so after an exception the caller must still end its
        /// transaction. This lets several calls share one unit of work.
        /// </summary>
        public int executeNonQuery(string query, string[] Parametros, string[] Valores, SqlConnection conn, SqlTransaction mTranc, List<string> list = null)
        {
            var cmd = new SqlCommand
            {
                Connection = conn,
                Transaction = mTranc,
                CommandText = query
            };
            try
            {
                if (list != null)
                {
                    cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                }

                cmd.Prepare();

                for (int i = 0; i <= Parametros.Count() - 1; i++)
                {
                    cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                }
                int rowsAffected = cmd.ExecuteNonQuery();
                cmd = null;

                return rowsAffected;
            }
            catch (Exception e)
            {
                escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                throw e;
            }

        }
        /// <summary>
        /// Like the previous overload, but each parameter gets an explicit SqlDbType from
        /// TipoDatos, which must be parallel to Parametros and Valores. Values are objects, so any
        /// value the chosen SqlDbType accepts can be passed.
        /// </summary>
        public int executeNonQuery(string query, string[] Parametros, object[] Valores, SqlDbType[] TipoDatos, SqlConnection conn, SqlTransaction mTranc, List<string> list = null)
        {
            var cmd = new SqlCommand
            {
                Connection = conn,
                Transaction = mTranc,
                CommandText = query
            };
            try
            {
                if (list != null)
                {
                    cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                }

                cmd.Prepare();

                for (int i = 0; i <= Parametros.Count() - 1; i++)
                {
                    // Add creates the parameter with the given type. The value is then set by
                    // looking the parameter up again under the same "@name".
                    cmd.Parameters.Add(String.Format("@{0}", Parametros[i]), TipoDatos[i]);
                    cmd.Parameters[String.Format("@{0}", Parametros[i])].Value = Valores[i] ?? DBNull.Value;
                }
                int rowsAffected = cmd.ExecuteNonQuery();
                cmd = null;

                return rowsAffected;
            }
            catch (Exception e)
            {
                escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                throw e;
            }
        }
        /// <summary>
        /// Runs a list of Querys in one transaction on one reused command and returns the sum of
        /// their counts. For example, two updates touching 3 and 2 rows return 5. A failure in any
        /// query also rolls back the queries before it. An empty list commits an empty transaction
        /// and returns 0.
        /// </summary>
        public int executeNonQuery(O_Conexion o_conexion, List<Querys> m_listOfQuerys)
        {
            int rowsAffected = 0;
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                var cmd = new SqlCommand
                {
                    Connection = myConnection,
                    Transaction = mTransc
                };
                string sqlquery = "";
                string[] p = null;
                string[] v = null;
                try
                {
                    foreach (var i in m_listOfQuerys)
                    {
                        sqlquery = i.query;
                        p = i.parametros;
                        v = i.valores;
                        cmd.CommandText = sqlquery;
                        if (i.list != null)
                        {
                            cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(i.list));
                        }
                        // The previous query's parameters are cleared before this query's are
                        // bound; otherwise they would be sent along with this one.
                        cmd.Parameters.Clear();
                        cmd.Prepare();
                        // A null parametros means the query has no parameters. When it is set,
                        // valores must be at least as long.
                        if(p != null)
                        {
                            for (int j = 0; j <= p.Count() - 1; j++)
                            {
                                cmd.Parameters.AddWithValue(String.Format("@{0}", p[j]), v[j] ?? (object)DBNull.Value);
                            }
                        }
                        
                        // Counts accumulate across queries, and a -1 from a statement that reports
                        // no count is added as is.
                        rowsAffected = rowsAffected + cmd.ExecuteNonQuery();
                    }
                    mTransc.Commit();

                    return rowsAffected;
                }
                catch (Exception ex)
                {
                    mTransc.Rollback();
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), ex);
                    throw ex;
                }
            }
        }
        /// <summary>
        /// Same as the O_Conexion overload, using the connection string from
        /// Constantes_Entorno.Instance.o_conexion.
        /// </summary>
        public int executeNonQuery(List<Querys> m_listOfQuerys)
        {
            int rowsAffected = 0;
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                var cmd = new SqlCommand
                {
                    Connection = myConnection,
                    Transaction = mTransc
                };
                string sqlquery = "";
                string[] p = null;
                string[] v = null;
                try
                {
                    foreach (var i in m_listOfQuerys)
                    {
                        sqlquery = i.query;
                        p = i.parametros;
                        v = i.valores;
                        cmd.CommandText = sqlquery;
                        if (i.list != null)
                        {
                            cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(i.list));
                        }
                        cmd.Parameters.Clear();
                        cmd.Prepare();
                        if (p != null)
                        {
                            for (int j = 0; j <= p.Count() - 1; j++)
                            {
                                cmd.Parameters.AddWithValue(String.Format("@{0}", p[j]), v[j] ?? (object)DBNull.Value);
                            }
                        }

                        rowsAffected = rowsAffected + cmd.ExecuteNonQuery();
                    }
                    mTransc.Commit();

                    return rowsAffected;
                }
                catch (Exception ex)
                {
                    mTransc.Rollback();
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), ex);
                    throw ex;
                }
            }
        }
        public int executeNonQueryWithScalar(O_Conexion o_conexion, string query, string[] Parametros, string[] Valores, List<Querys> m_listOfQuerys = null, List<string> list = null)
        {
            int rowsAffected = 0;
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                var cmd = new SqlCommand
                {
                    Connection = myConnection,
                    Transaction = mTransc,
                    CommandText = query
                };
                try
                {
                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }

                    cmd.Prepare();
                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }

                    // The main statement's own row count is discarded; only the identity read next
                    // is kept.
                    cmd.ExecuteNonQuery();
                    cmd.Parameters.Clear();
                    cmd.Prepare();
                    // @@Identity is read on the same connection and inside the same transaction,
                    // so it is the last identity value generated in this session.
                    cmd.CommandText = "Select @@Identity";
                    // Convert.ToInt32 turns the numeric identity into an int. If the session has
                    // generated no identity, the scalar is DBNull, the conversion throws, and the
                    // main statement is rolled back.
                    rowsAffected = Convert.ToInt32(cmd.ExecuteScalar());

                    if (m_listOfQuerys != null)
                    {
                        foreach (var i in m_listOfQuerys)
                        {
                            query = i.query;
                            Parametros = i.parametros;
                            Valores = i.valores;
                            cmd.CommandText = query;
                            if (i.list != null)
                            {
                                cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(i.list));
                            }

                            // Each follow-up starts with an empty parameter list and gets @Scalar
                            // first. Its parametros must be non-null; a null array throws in the
                            // loop below and rolls back everything.
                            cmd.Parameters.Clear();
                            cmd.Prepare();
                            cmd.Parameters.AddWithValue("@Scalar", rowsAffected);
                            for (int j = 0; j <= Parametros.Count() - 1; j++)
                            {
                                cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[j]), Valores[j] ?? (object)DBNull.Value);
                            }
                            cmd.ExecuteNonQuery();
                        }
                    }
                    mTransc.Commit();

                    return rowsAffected;
                }
                catch (Exception e)
                {
                    mTransc.Rollback();
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Default-connection version of the parameterized single statement, with the same IN
        /// handling, binding and transaction as the O_Conexion overload.
        /// </summary>
        public int executeNonQuery(string query, string[] Parametros, string[] Valores, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                SqlCommand cmd = null;
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                cmd = new SqlCommand
                {
                    Connection = myConnection,
                    Transaction = mTransc,
                    CommandText = query
                };
                try
                {
                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }

                    cmd.Prepare();

                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }
                    int rowsAffected = cmd.ExecuteNonQuery();
                    mTransc.Commit();

                    return rowsAffected;
                }
                catch (Exception e)
                {
                    mTransc.Rollback();
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Object-valued variant: Valores may hold ints, dates or other types, and AddWithValue
        /// maps each to a SQL type from its runtime type. On failure it logs the parameter data as
        /// well as the command text.
        /// </summary>
        public int executeNonQuery(string query, string[] Parametros, object[] Valores, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                SqlCommand cmd = null;
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                cmd = new SqlCommand
                {
                    Connection = myConnection,
                    Transaction = mTransc,
                    CommandText = query
                };
                try
                {
                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }

                    cmd.Prepare();

                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? DBNull.Value);
                    }

                    int rowsAffected = cmd.ExecuteNonQuery();
                    mTransc.Commit();

                    return rowsAffected;
                }
                catch (Exception e)
                {
                    mTransc.Rollback();
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    // PopulateExceptionWithCommandParameterData receives the exception and the
                    // command. Whatever it puts in e.Data is written out below, one log entry per
                    // key.
                    SqlExceptionHandler.PopulateExceptionWithCommandParameterData(e, cmd);
                    // The Keys and Values of e.Data are enumerated separately and paired by
                    // position, which relies on both collections listing entries in the same
                    // order.
                    for (int i = 0; i <= e.Data.Keys.Count - 1; i++)
                    {
                        Error(String.Format(
                            "Key : {0} , Value : {1}",
                            e.Data.Keys.Cast<Object>().ElementAtOrDefault(i).ToString(),
                            e.Data.Values.Cast<Object>().ElementAtOrDefault(i).ToString()
                            ));
                    }
                    throw e;
                }
            }
        }
        public object executeScalar(O_Conexion o_conexion, string query)
        {
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                myConnection.Open();
                var cmd = new SqlCommand
                {
                    Connection = myConnection,
                    CommandText = query
                };
                try
                {
                    cmd.Prepare();
                    // The statement's row count is discarded; only the identity read afterwards is
                    // returned.
                    cmd.ExecuteNonQuery();
                    cmd.CommandText = "Select @@Identity";
                    var result = cmd.ExecuteScalar();

                    return result;
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Parameterized scalar query without a transaction. ExecuteScalar returns the first column
        /// of the first row, null when the query returns no rows, and DBNull when that value is SQL
        /// NULL, so callers must handle all three cases.
        /// </summary>
        public object executeScalar(O_Conexion o_conexion, string query, string[] Parametros, string[] Valores, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                myConnection.Open();
                var cmd = new SqlCommand
                {
                    Connection = myConnection,
                    CommandText = query
                };
                try
                {
                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }

                    cmd.Prepare();
                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }

                    var result = cmd.ExecuteScalar();
                    return result;
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Fills a DataSet from unparameterized text with no time limit. tableName becomes the
        /// DataSet's name, not a table name: the adapter names the tables it creates Table, Table1
        /// and so on, one per result set.
        /// </summary>
        public DataSet getDataSet(O_Conexion o_conexion, string query, string tableName = "Table", bool withMetaData = false)
        {
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                SqlDataAdapter mAdapter = null;
                myConnection.Open();
                try
                {
                    mAdapter = new SqlDataAdapter(query, myConnection);
                    mAdapter.SelectCommand.CommandTimeout = 0;

                    var result = new DataSet(tableName);
                    if (withMetaData)
                    {
                        // FillSchema with SchemaType.Source first adds the columns with the
                        // source's keys, nullability and lengths, so the Fill that follows loads
                        // rows into a table that enforces them. Without metadata, Fill creates
                        // only the columns it needs.
                        mAdapter.FillSchema(result, SchemaType.Source);
                        mAdapter.Fill(result);
                    }
                    else
                    {
                        mAdapter.Fill(result);
                    }
                    
                    
                    return result;
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(mAdapter.SelectCommand), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Parameterized DataSet fill. The command is built, IN-expanded and bound first, then
        /// handed to SqlDataAdapter as its SelectCommand, so the timeout set through
        /// mAdapter.SelectCommand applies to that same command.
        /// </summary>
        public DataSet getDataSet(O_Conexion o_conexion, string query, string[] Parametros, string[] Valores, string tableName = "Table", bool withMetaData = false, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                SqlCommand cmd = null;

                myConnection.Open();
                try
                {
                    cmd = new SqlCommand() { Connection = myConnection, CommandText = query };

                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }
                    cmd.Prepare();

                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }

                    SqlDataAdapter mAdapter = new SqlDataAdapter(cmd);

                    mAdapter.SelectCommand.CommandTimeout = 0;
                    var result = new DataSet(tableName);

                    if (withMetaData)
                    {
                        mAdapter.FillSchema(result, SchemaType.Source);
                        mAdapter.Fill(result);
                    }
                    else
                    {
                        mAdapter.Fill(result);
                    }
                    
                    return result;
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Same fill as getDataSet, but returns only the first table. A statement that yields no
        /// result set leaves the DataSet empty, so Tables[0] throws and the error is logged and
        /// rethrown. A result set with no rows returns an empty table that still has its columns.
        /// </summary>
        public DataTable getDataTable(O_Conexion o_conexion, string query, string tableName = "Table", bool withMetaData = false)
        {
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                SqlDataAdapter mAdapter = null;
                myConnection.Open();
                try
                {
                    mAdapter = new SqlDataAdapter(query, myConnection);
                    mAdapter.SelectCommand.CommandTimeout = 0;

                    var ds = new DataSet(tableName);

                    if (withMetaData)
                    {
                        mAdapter.FillSchema(ds, SchemaType.Source);
                        mAdapter.Fill(ds);
                    }
                    else
                    {
                        mAdapter.Fill(ds);
                    }
                    
                    // The returned DataTable stays in ds, so its DataSet property still points to
                    // that set.
                    return ds.Tables[0];
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(mAdapter.SelectCommand), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Parameterized first-table fill. Unlike the getDataSet overloads, it leaves
        /// CommandTimeout at its default.
        /// </summary>
        public DataTable getDataTable(O_Conexion o_conexion, string query, string[] Parametros, string[] Valores, string tableName = "Table", bool withMetaData = false, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                SqlCommand cmd = null;
                myConnection.Open();
                try
                {
                    cmd = new SqlCommand() { Connection = myConnection, CommandText = query };

                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }
                    cmd.Prepare();

                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }

                    SqlDataAdapter mAdapter = new SqlDataAdapter(cmd);

                    var ds = new DataSet(tableName);

                    if (withMetaData)
                    {
                        mAdapter.FillSchema(ds, SchemaType.Source);
                        mAdapter.Fill(ds);
                    }
                    else
                    {
                        mAdapter.Fill(ds);
                    }

                    return ds.Tables[0];
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Returns the first row of the first result set. With no rows, Rows[0] throws
        /// IndexOutOfRangeException, which is logged and rethrown; the parameterized overloads
        /// return null instead.
        /// </summary>
        public DataRow getDataRow(O_Conexion o_conexion, string query, string tableName = "Table", bool withMetaData = false)
        {
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                SqlDataAdapter mAdapter = null;
                myConnection.Open();
                try
                {
                    mAdapter = new SqlDataAdapter(query, myConnection);
                    mAdapter.SelectCommand.CommandTimeout = 0;

                    var ds = new DataSet(tableName);
                    if (withMetaData)
                    {
                        mAdapter.FillSchema(ds, SchemaType.Source);
                        mAdapter.Fill(ds);
                    }
                    else
                    {
                        mAdapter.Fill(ds);
                    }

                    
                    // The row keeps its Table reference, so callers can read its columns by name.
                    return ds.Tables[0].Rows[0];
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(mAdapter.SelectCommand), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Parameterized first-row lookup that returns null instead of throwing when nothing
        /// matches.
        /// </summary>
        public DataRow getDataRow(O_Conexion o_conexion, string query, string[] Parametros, string[] Valores, string tableName = "Table", bool withMetaData = false, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(o_conexion.ConnectionString))
            {
                SqlDataAdapter mAdapter = null;
                myConnection.Open();
                try
                {
                    var cmd = new SqlCommand()
                    {
                        Connection = myConnection,
                        CommandText = query
                    };

                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }
                    cmd.Prepare();

                    for (var i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }

                    mAdapter = new SqlDataAdapter(cmd);

                    var ds = new DataSet(tableName);

                    if (withMetaData)
                    {
                        mAdapter.FillSchema(ds, SchemaType.Source);
                        mAdapter.Fill(ds);
                    }
                    else
                    {
                        mAdapter.Fill(ds);
                    }

                    if (ds.Tables[0].Rows.Count > 0)
                    {

                        return ds.Tables[0].Rows[0];
                    }
                    else
                    {

                        return null;
                    }
                }
                catch (Exception e)
                {
                    // mAdapter is still null if the failure happened before the adapter was built,
                    // for example in Prepare or while binding parameters, so the raw query text is
                    // logged instead.
                    escribeLog(mAdapter == null ? query : SqlExceptionHandler.getCommandText(mAdapter.SelectCommand), e);
                    throw e;
                }
            }
        }
        public int executeNonQueryWithScalar(string query, string[] Parametros, string[] Valores, List<Querys> m_listOfQuerys = null, List<string> list = null)
        {
            int rowsAffected = 0;
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                var cmd = new SqlCommand
                {
                    Connection = myConnection,
                    Transaction = mTransc,
                    CommandText = query
                };
                try
                {
                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }

                    cmd.Prepare();
                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }

                    cmd.ExecuteNonQuery();
                    cmd.Parameters.Clear();
                    cmd.Prepare();
                    cmd.CommandText = "Select @@Identity";
                    rowsAffected = Convert.ToInt32(cmd.ExecuteScalar());

                    if (m_listOfQuerys != null)
                    {
                        foreach (var i in m_listOfQuerys)
                        {
                            query = i.query;
                            Parametros = i.parametros;
                            Valores = i.valores;
                            cmd.CommandText = query;
                            if (i.list != null)
                            {
                                cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(i.list));
                            }

                            cmd.Parameters.Clear();
                            cmd.Prepare();
                            cmd.Parameters.AddWithValue("@Scalar", rowsAffected);
                            for (int j = 0; j <= Parametros.Count() - 1; j++)
                            {
                                cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[j]), Valores[j] ?? (object)DBNull.Value);
                            }
                            cmd.ExecuteNonQuery();
                        }
                    }
                    mTransc.Commit();

                    return rowsAffected;
                }
                catch (Exception e)
                {
                    mTransc.Rollback();
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        public object executeScalarIdentity(string query)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                myConnection.Open();
                var cmd = new SqlCommand
                {
                    Connection = myConnection,
                    CommandText = query
                };
                try
                {
                    cmd.Prepare();
                    cmd.ExecuteNonQuery();
                    cmd.CommandText = "Select @@Identity";
                    var result = cmd.ExecuteScalar();

                    return result;
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        public object executeScalar(string query)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                myConnection.Open();
                var cmd = new SqlCommand
                {
                    Connection = myConnection,
                    CommandText = query
                };
                try
                {
                    cmd.Prepare();
                    var result = cmd.ExecuteScalar();
                    return result;
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Parameterized scalar on the default connection; the null, DBNull and value cases are the
        /// same as in the O_Conexion overload.
        /// </summary>
        public object executeScalar(string query, string[] Parametros, string[] Valores, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                myConnection.Open();
                var cmd = new SqlCommand
                {
                    Connection = myConnection,
                    CommandText = query
                };
                try
                {
                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }

                    cmd.Prepare();
                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }

                    var result = cmd.ExecuteScalar();
                    return result;
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Default-connection version of the unparameterized getDataSet; here too, tableName names
        /// the DataSet rather than a table.
        /// </summary>
        public DataSet getDataSet(string query, string tableName = "Table", bool withMetaData = false)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                SqlDataAdapter mAdapter = null;
                myConnection.Open();
                try
                {
                    mAdapter = new SqlDataAdapter(query, myConnection);
                    mAdapter.SelectCommand.CommandTimeout = 0;

                    var result = new DataSet(tableName);

                    if (withMetaData)
                    {
                        mAdapter.FillSchema(result, SchemaType.Source);
                        mAdapter.Fill(result);
                    }
                    else
                    {
                        mAdapter.Fill(result);
                    }

                    return result;
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(mAdapter.SelectCommand), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Default-connection version of the parameterized getDataSet, with no time limit.
        /// </summary>
        public DataSet getDataSet(string query, string[] Parametros, string[] Valores, string tableName = "Table", bool withMetaData = false, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                SqlCommand cmd = null;

                myConnection.Open();
                try
                {
                    cmd = new SqlCommand() { Connection = myConnection, CommandText = query };

                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }
                    cmd.Prepare();

                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }

                    SqlDataAdapter mAdapter = new SqlDataAdapter(cmd);

                    mAdapter.SelectCommand.CommandTimeout = 0;
                    var result = new DataSet(tableName);

                    if (withMetaData)
                    {
                        mAdapter.FillSchema(result, SchemaType.Source);
                        mAdapter.Fill(result);
                    }
                    else
                    {
                        mAdapter.Fill(result);
                    }

                    return result;
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Reads a table on a caller-owned connection and transaction, so the read sees rows that
        /// transaction has written but not yet committed. Parametros may be null here, meaning no
        /// parameters.
        /// </summary>
        public DataTable getDataTable(string query, string[] Parametros, string[] Valores, SqlConnection conn, SqlTransaction mTranc, string tableName = "Table", bool withMetaData = false, List<string> list = null)
        {
            SqlCommand cmd = null;
            try
            {
                cmd = new SqlCommand();

                cmd.Connection = conn;
                cmd.Transaction = mTranc;
                cmd.CommandText = query;

                if (list != null)
                {
                    // A one-element list is written directly: {"A"} turns "code @IN " into "code
                    // ='A' ". Empty and longer lists go through crea_IN, so an empty list still
                    // yields " IS NOT NULL ".
                    if (list.Count == 1)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", "='" + escapaComilla(list[0]) + "' ");
                    }
                    else
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }
                }
                cmd.Prepare();

                if (Parametros != null)
                {
                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }
                }

                // The adapter runs the command inside the caller's transaction because the command
                // carries it. The connection is already open, so Fill leaves it open afterwards.
                var mAdapter = new SqlDataAdapter(cmd);


                var result = new DataSet(tableName);
                if (withMetaData)
                {
                    mAdapter.FillSchema(result, SchemaType.Source);
                    mAdapter.Fill(result);
                }
                else
                {
                    mAdapter.Fill(result);
                }

                return result.Tables[0];
            }
            catch (Exception e)
            {
                escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                throw e;
            }
        }
        /// <summary>
        /// Default-connection first-table fill from plain text, with no time limit.
        /// </summary>
        public DataTable getDataTable(string query, string tableName = "Table", bool withMetaData = false)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                SqlDataAdapter mAdapter = null;
                myConnection.Open();
                try
                {
                    mAdapter = new SqlDataAdapter(query, myConnection);
                    mAdapter.SelectCommand.CommandTimeout = 0;

                    var result = new DataSet(tableName);
                    if (withMetaData)
                    {
                        mAdapter.FillSchema(result, SchemaType.Source);
                        mAdapter.Fill(result);
                    }
                    else
                    {
                        mAdapter.Fill(result);
                    }

                    return result.Tables[0];
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(mAdapter.SelectCommand), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Default-connection parameterized first-table fill. Like the caller-connection overload,
        /// it has the one-element list shortcut and accepts a null Parametros.
        /// </summary>
        public DataTable getDataTable(string query, string[] Parametros, string[] Valores, string tableName = "Table", bool withMetaData = false, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                myConnection.Open();
                SqlCommand cmd = null;
                try
                {
                    cmd = new SqlCommand() { Connection = myConnection, CommandText = query };

                    if (list != null)
                    {
                        if (list.Count == 1)
                        {
                            cmd.CommandText = cmd.CommandText.Replace("@IN ", "='" + escapaComilla(list[0]) + "' ");
                        }
                        else
                        {
                            cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                        }
                    }
                    cmd.Prepare();

                    if (Parametros != null)
                    {
                        for (int i = 0; i <= Parametros.Count() - 1; i++)
                        {
                            cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                        }
                    }

                    var mAdapter = new SqlDataAdapter(cmd);


                    var result = new DataSet(tableName);
                    if (withMetaData)
                    {
                        mAdapter.FillSchema(result, SchemaType.Source);
                        mAdapter.Fill(result);
                    }
                    else
                    {
                        mAdapter.Fill(result);
                    }

                    return result.Tables[0];
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Typed-parameter version: TipoDatos supplies each parameter's SqlDbType, so values are
        /// sent as that type instead of one inferred from the value. TipoDatos must be at least as
        /// long as Parametros.
        /// </summary>
        public DataTable getDataTable(string query, string[] Parametros, object[] Valores, SqlDbType[] TipoDatos, string tableName = "Table", bool withMetaData = false, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                myConnection.Open();
                SqlCommand cmd = null;
                try
                {
                    cmd = new SqlCommand() { Connection = myConnection, CommandText = query };

                    if (list != null)
                    {
                        if (list.Count == 1)
                        {
                            cmd.CommandText = cmd.CommandText.Replace("@IN ", "='" + escapaComilla(list[0]) + "' ");
                        }
                        else
                        {
                            cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                        }
                    }
                    cmd.Prepare();

                    if (Parametros != null)
                    {
                        for (int i = 0; i <= Parametros.Count() - 1; i++)
                        {
                            cmd.Parameters.Add(String.Format("@{0}", Parametros[i]), TipoDatos[i]);
                            cmd.Parameters[String.Format("@{0}", Parametros[i])].Value = Valores[i] ?? DBNull.Value;
                        }
                    }

                    var mAdapter = new SqlDataAdapter(cmd);


                    var result = new DataSet(tableName);
                    if (withMetaData)
                    {
                        mAdapter.FillSchema(result, SchemaType.Source);
                        mAdapter.Fill(result);
                    }
                    else
                    {
                        mAdapter.Fill(result);
                    }

                    return result.Tables[0];
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Object-valued parameters without explicit types. Parametros must not be null here, and
        /// there is no one-element list shortcut.
        /// </summary>
        public DataTable getDataTable(string query, string[] Parametros, object[] Valores, string tableName = "Table", bool withMetaData = false, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                SqlCommand cmd = null;
                myConnection.Open();
                try
                {
                    cmd = new SqlCommand() { Connection = myConnection, CommandText = query };

                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }
                    cmd.Prepare();

                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? DBNull.Value);
                    }

                    var mAdapter = new SqlDataAdapter(cmd);

                    var result = new DataSet(tableName);

                    if (withMetaData)
                    {
                        mAdapter.FillSchema(result, SchemaType.Source);
                        mAdapter.Fill(result);
                    }
                    else
                    {
                        mAdapter.Fill(result);
                    }

                    return result.Tables[0];
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Default-connection first row from plain text. Like the O_Conexion version, it throws
        /// when there are no rows.
        /// </summary>
        public DataRow getDataRow(string query, string tableName = "Table", bool withMetaData = false)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                SqlDataAdapter mAdapter = null;
                myConnection.Open();
                try
                {
                    mAdapter = new SqlDataAdapter(query, myConnection);
                    mAdapter.SelectCommand.CommandTimeout = 0;

                    var result = new DataSet(tableName);
                    if (withMetaData)
                    {
                        mAdapter.FillSchema(result, SchemaType.Source);
                        mAdapter.Fill(result);
                    }
                    else
                    {
                        mAdapter.Fill(result);
                    }

                    
                    return result.Tables[0].Rows[0];
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(mAdapter.SelectCommand), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Default-connection parameterized first row that returns null when nothing matches.
        /// </summary>
        public DataRow getDataRow(string query, string[] Parametros, string[] Valores, string tableName = "Table", bool withMetaData = false, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                SqlCommand cmd = null;
                myConnection.Open();
                try
                {
                    cmd = new SqlCommand() { Connection = myConnection, CommandText = query };

                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }
                    cmd.Prepare();

                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? (object)DBNull.Value);
                    }

                    var mAdapter = new SqlDataAdapter(cmd);

                    var result = new DataSet(tableName);

                    if (withMetaData)
                    {
                        mAdapter.FillSchema(result, SchemaType.Source);
                        mAdapter.Fill(result);
                    }
                    else
                    {
                        mAdapter.Fill(result);
                    }

                    if (result.Tables[0].Rows.Count > 0)
                    {

                        return result.Tables[0].Rows[0];
                    }
                    else
                    {

                        return null;
                    }
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Object-valued first-row lookup with a plain, unnamed DataSet and no schema option.
        /// Returns null when nothing matches.
        /// </summary>
        public DataRow getDataRow(string query, string[] Parametros, object[] Valores, List<string> list = null)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                SqlCommand cmd = null;
                myConnection.Open();
                try
                {
                    cmd = new SqlCommand() { Connection = myConnection, CommandText = query };

                    if (list != null)
                    {
                        cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                    }
                    cmd.Prepare();

                    for (int i = 0; i <= Parametros.Count() - 1; i++)
                    {
                        cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? DBNull.Value);
                    }

                    SqlDataAdapter mAdapter = new SqlDataAdapter(cmd);

                    var ds = new DataSet();

                    mAdapter.Fill(ds);

                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        return ds.Tables[0].Rows[0];
                    }
                    else
                    {

                        return null;
                    }
                }
                catch (Exception e)
                {
                    escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                    throw e;
                }
            }
        }
        /// <summary>
        /// Maps null to DBNull.Value so the result can go into a parameter's Value; any other
        /// object comes back unchanged. The argument is passed by ref but never reassigned.
        /// </summary>
        public object getParameterValue(ref object value)
        {
            if (value == null)
            {
                return DBNull.Value;
            }
            else
            {
                return value;
            }
        }
        /// <summary>
        /// Collects command parameter data as key/value string pairs. A fresh Exception serves only
        /// as a container: PopulateExceptionWithCommandParameterData writes into its Data
        /// dictionary, and the entries are copied out, paired by position.
        /// </summary>
        private List<Tuple<String, String>> getCommandValuesAsExceptionData(IDbCommand cmd)
        {
            var tmpException = new Exception();
            var result = new List<Tuple<String, String>>();
            try
            {
                SqlExceptionHandler.PopulateExceptionWithCommandParameterData(tmpException, cmd);
                for (var i = 0; i <= tmpException.Data.Keys.Count - 1; i++)
                {
                    result.Add(new Tuple<string, string>(
                        tmpException.Data.Keys.Cast<Object>().ElementAtOrDefault(i).ToString(),
                        tmpException.Data.Values.Cast<Object>().ElementAtOrDefault(i).ToString())
                        );
                }
            }
            catch (Exception e)
            {
                throw e;
            }

            return result;
        }

        /// <summary>
        /// Every data method reports failures through here with the command text and the exception.
        /// Being internal, it can be called from anywhere in the same assembly but not from outside
        /// it.
        /// </summary>
        internal void escribeLog(string msj, Exception ex)
        {   
            LoggerHelper.logger.Error(msj, ex);
        }
        /// <summary>
        /// Doubles each single quote so a value can sit inside a quoted SQL literal: ab'c becomes
        /// ab''c. A null value stays null.
        /// </summary>
        private static string escapaComilla(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }
        public static string crea_IN(List<string> list)
        {
            try
            {
                StringBuilder s = new StringBuilder();

                if (list.Count <= 0)
                {
                    s.Append(" IS NOT NULL ");
                }
                else if (list.Count == 1)
                {
                    s.Append(" = '" + escapaComilla(list[0]) + "' ");
                }
                else
                {
                    s.Append(" IN (");
                    
                    foreach (string e in list)
                        s.AppendFormat("'{0}',", escapaComilla(e));

                    // For {"A","B"}, the loop leaves " IN ('A','B',". s.Length - 1 cuts the
                    // trailing comma, and a new builder holds that text plus the closing
                    // parenthesis, giving " IN ('A','B')".
                    s = new StringBuilder().AppendFormat("{0})", s.ToString().Substring(0, s.Length - 1));
                }

                return s.ToString();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Like crea_IN, but returns only the quoted, comma-separated values without IN or
        /// parentheses: {"A","B"} gives 'A','B' and {"A"} gives 'A'. An empty list still returns "
        /// IS NOT NULL ", so a caller that wraps the result in its own parentheses must handle that
        /// case.
        /// </summary>
        public string añade_comilla(List<string> list)
        {
            try
            {
                StringBuilder s = new StringBuilder();

                if (list.Count <= 0)
                {
                    s.Append(" IS NOT NULL ");
                }
                else
                {
                    foreach (string ss in list)
                        s.AppendFormat("'{0}',", escapaComilla(ss));

                    s = new StringBuilder().AppendFormat("{0}", s.ToString().Substring(0, s.Length - 1));
                }

                return s.ToString();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Reads a column as an int. DBNull becomes 0, and text that int.TryParse rejects, such as
        /// a decimal 12.5, also yields 0, because TryParse sets the out value to 0 on failure. The
        /// reader must already be positioned on a row.
        /// </summary>
        public int selectIntegerValueOf(ref SqlDataReader reader, string field)
        {
            var result = 0;
            int.TryParse(reader[field].Equals(DBNull.Value) ? "0" : reader[field].ToString(), out result);
            return result;
        }
        /// <summary>
        /// Same pattern for decimal. ToString and decimal.TryParse both use the current culture, so
        /// the decimal separator written is the one parsed, and DBNull or unparsable text gives 0.
        /// </summary>
        public decimal selectDecimalValueOf(ref SqlDataReader reader, string field)
        {
            decimal result = default(decimal);
            decimal.TryParse(reader[field].Equals(DBNull.Value) ? "0" : reader[field].ToString(), out result);
            return result;
        }
        /// <summary>
        /// DBNull becomes null; any other value comes back as its ToString text.
        /// </summary>
        public string selectStringValueOf(ref SqlDataReader reader, string field)
        {
            return reader[field].Equals(DBNull.Value) ? null : reader[field].ToString();
        }
        /// <summary>
        /// The connection is opened here but is not in a using block. Its lifetime is tied to the
        /// reader returned, or it is closed here when the reader cannot be made.
        /// </summary>
        public SqlDataReader getDataReader(string query, string[] Parametros, object[] Valores, List<string> list = null)
        {
            var conn = new SqlConnection();
            var cmd = new SqlCommand();
            conn.ConnectionString = Constantes_Entorno.Instance.o_conexion.ConnectionString;
            conn.Open();
            try
            {
                cmd = new SqlCommand
                {
                    Connection = conn,
                    CommandText = query
                };

                if (list != null)
                {
                    cmd.CommandText = cmd.CommandText.Replace("@IN ", crea_IN(list));
                }
                cmd.Prepare();

                // Parametros must not be null. An exception here reaches the catch, which closes
                // the connection because no reader exists yet to close it.
                for (int i = 0; i <= Parametros.Count() - 1; i++)
                {
                    cmd.Parameters.AddWithValue(String.Format("@{0}", Parametros[i]), Valores[i] ?? DBNull.Value);
                }

                // With CloseConnection, closing or disposing the returned reader also closes conn,
                // so the caller must do one or the other.
                return cmd.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch (Exception e)
            {
                escribeLog(SqlExceptionHandler.getCommandText(cmd), e);
                conn.Close();
                throw e;
            }
        }
        /// <summary>
        /// Runs, in order and in one transaction, the commands that SQLQuery.commandList builds
        /// from the list, and returns the identity read after each one, so ids[i] belongs to the
        /// i-th command. For example, three inserts that generate 10, 11 and 12 return {10, 11,
        /// 12}. A failure in any command rolls back all of them.
        /// </summary>
        public int [] executeMultipleNonQueryWithScalar(List<SQLQuery> queriesList)
        {
            List<int> ids = new List<int>();
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                foreach (var objCmd in SQLQuery.commandList(queriesList))
                {
                    try
                    {
                        objCmd.Connection = myConnection;
                        objCmd.Transaction = mTransc;
                        objCmd.ExecuteNonQuery();
                        // The same command object is reused for the identity query, so its
                        // parameters are cleared and its text replaced after its own statement has
                        // run.
                        objCmd.Parameters.Clear();
                        objCmd.Prepare();
                        objCmd.CommandText = "Select @@Identity";
                        // If the session has generated no identity, the scalar is DBNull,
                        // Convert.ToInt32 throws, and the whole batch is rolled back.
                        ids.Add(Convert.ToInt32(objCmd.ExecuteScalar()));
                    }
                    catch (Exception e)
                    {
                        mTransc.Rollback();
                        escribeLog(SqlExceptionHandler.getCommandText(objCmd), e);
                        throw e;
                    }
                }
                // Commit runs only after every command has executed. The try blocks sit inside the
                // loop, so each failure is logged with the command that caused it.
                mTransc.Commit();
                return ids.ToArray();
            }
        }
        /// <summary>
        /// Runs the commands built from a single SQLQuery in one transaction. If commandList yields
        /// several commands, each count overwrites the previous one and only the last is returned.
        /// If it yields none, the method commits an empty transaction and returns 0.
        /// </summary>
        public int executeSingleNonQuery(SQLQuery objQuery)
        {
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                int rowsAffected = 0;
                foreach (var objCmd in SQLQuery.commandList(new List<SQLQuery>(new SQLQuery[] { objQuery } )))
                {
                    try
                    {
                        objCmd.Connection = myConnection;
                        objCmd.Transaction = mTransc;
                        rowsAffected = objCmd.ExecuteNonQuery();
                    }
                    catch (Exception e)
                    {
                        mTransc.Rollback();
                        escribeLog(SqlExceptionHandler.getCommandText(objCmd), e);
                        throw e;
                    }
                }
                mTransc.Commit();
                return rowsAffected;
                
            }
        }
        /// <summary>
        /// Runs each built command in order in one transaction and returns one row count per
        /// command. With forceAll, a command that changes 0 rows throws, and the same catch rolls
        /// back the whole batch: counts {1, 0, 2} with forceAll fail at the second command.
        /// </summary>
        public int [] executeMultipleNonQuery(List<SQLQuery> queriesList, bool forceAll = false)
        {
            List<int> arrNumRowsAffected = new List<int>();
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                
                foreach (var objCmd in SQLQuery.commandList(queriesList))
                {
                    try
                    {
                        objCmd.Connection = myConnection;
                        objCmd.Transaction = mTransc;
                        int result = objCmd.ExecuteNonQuery();
                        // The message says, in Spanish, that the record was not processed; the log
                        // and the caller see this text.
                        if (forceAll && result == 0)
                            throw new Exception("No se procesó el registro.");
                        arrNumRowsAffected.Add(result);
                    }
                    catch (Exception e)
                    {
                        mTransc.Rollback();
                        escribeLog(SqlExceptionHandler.getCommandText(objCmd), e);
                        throw e;
                    }
                }
                mTransc.Commit();
                return arrNumRowsAffected.ToArray();
            }
        }
        /// <summary>
        /// Runs each built command as a query inside one transaction and merges every result into
        /// one DataSet. Each command fills a fresh DataSet with schema, whose tables are named
        /// Table, Table1 and so on. Merge matches tables by name, so the first result set of every
        /// command lands in the same table, Table.
        /// </summary>
        public DataSet getDataSet(List<SQLQuery> queriesList)
        {
            DataSet dsMergeResults = new DataSet();
            using (var myConnection = new SqlConnection(Constantes_Entorno.Instance.o_conexion.ConnectionString))
            {
                myConnection.Open();
                var mTransc = myConnection.BeginTransaction();
                foreach (var objCmd in SQLQuery.commandList(queriesList))
                {
                    try
                    {
                        objCmd.Connection = myConnection;
                        objCmd.Transaction = mTransc;
                        SqlDataAdapter daTemp = new SqlDataAdapter(objCmd);
                        DataSet dsGetResults = new DataSet();
                        daTemp.FillSchema(dsGetResults, SchemaType.Source);
                        daTemp.Fill(dsGetResults);
                        // Where FillSchema found a primary key, an incoming row whose key already
                        // exists is matched to the existing row instead of being added, and
                        // preserveChanges true keeps the existing row's current values. Without
                        // keys, rows are appended.
                        dsMergeResults.Merge(dsGetResults, true);
                    }
                    catch (Exception e)
                    {
                        mTransc.Rollback();
                        escribeLog(SqlExceptionHandler.getCommandText(objCmd), e);
                        throw e;
                    }
                }
                // Commit ends the transaction only after the last command has been read into the
                // merged set.
                mTransc.Commit();
                return dsMergeResults;
            }
        }
    }
}
