/*
 * Runs the public SqlBase overloads end to end against the server that StandInFixture starts once
 * for the whole StandIn collection. Its data folder lives as long as the fixture, so a table name
 * can be created only once per run. Calls either pass f.Conexion or fall back to
 * Constantes_Entorno.Instance, which the fixture points at the same server. Failures are checked
 * by row counts and by the text found in GarvaLia.log.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using Xunit;

namespace GarvaLia.Tests
{
    /// <summary>SqlBase's jobs against the SQL Server stand-in, each on tables of its own.</summary>
    [Collection("StandIn")]
    public class SqlBaseTests
    {
        private readonly StandInFixture f;
        private readonly SqlBase sql = new SqlBase();
        private static readonly string[] none = new string[0];

        public SqlBaseTests(StandInFixture f) { this.f = f; }

        /// <summary>
        /// Every table has an IDENTITY key starting at 1 and a UNIQUE NOMBRE. The IDs the tests
        /// expect are therefore 1, 2 and so on, and inserting a NOMBRE twice makes a SqlException
        /// for the rollback tests.
        /// </summary>
        private string Table(string name)
        {
            sql.executeNonQuery(f.Conexion, $"CREATE TABLE {name} (ID INT IDENTITY(1,1) PRIMARY KEY, NOMBRE NVARCHAR(50) UNIQUE, VALOR NVARCHAR(50))");
            return name;
        }

        /// <summary>
        /// Runs on the default connection, outside any test's own connection or transaction. The
        /// default filter 1=1 counts every row.
        /// </summary>
        private int Count(string table, string where = "1=1") => Convert.ToInt32(sql.executeScalar($"SELECT COUNT(*) FROM {table} WHERE {where}"));

        /// <summary>
        /// This is the file LoggerHelper appends to, and it keeps earlier lines, so the checks use
        /// Contains.
        /// </summary>
        private static string Log() => File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GarvaLia.log"));

        [Fact]
        public void executeNonQuery_commits_its_own_transaction()
        {
            var t = Table("propia");
            Assert.Equal(1, sql.executeNonQuery(f.Conexion, $"INSERT INTO {t} (NOMBRE) VALUES ('a')"));
            // A null among the string values is expected to store NULL in VALOR.
            Assert.Equal(1, sql.executeNonQuery(f.Conexion, $"INSERT INTO {t} (NOMBRE, VALOR) VALUES (@N, @V)", new[] { "N", "V" }, new[] { "b", null }));
            // The int 7 lands in an NVARCHAR column and reads back below as "7".
            Assert.Equal(1, sql.executeNonQuery($"INSERT INTO {t} (NOMBRE, VALOR) VALUES (@N, @V)", new[] { "N", "V" }, new object[] { "c", 7 }));
            // The list replaces @IN, giving NOMBRE IN ('a','b'), so two rows change.
            Assert.Equal(2, sql.executeNonQuery($"UPDATE {t} SET VALOR = 'x' WHERE NOMBRE @IN ", none, none, new List<string> { "a", "b" }));
            Assert.Equal(2, Count(t, "VALOR = 'x'"));
            Assert.Equal("7", sql.executeScalar($"SELECT VALOR FROM {t} WHERE NOMBRE = 'c'"));
        }

        [Fact]
        public void executeNonQuery_rolls_back_and_logs_a_failure()
        {
            var t = Table("fallo");
            // Both statements insert 'uno', so the second breaks the UNIQUE key after the first
            // has succeeded. A count of 0 then shows that the first was undone too.
            string batch = $"INSERT INTO {t} (NOMBRE) VALUES (@N); INSERT INTO {t} (NOMBRE) VALUES (@N)";
            Assert.Throws<SqlException>(() => sql.executeNonQuery(f.Conexion, batch, new[] { "N" }, new[] { "uno" }));
            Assert.Equal(0, Count(t));
            // This is the getCommandText form: the batch, then "@N = uno" on the next line.
            Assert.Contains(batch + Environment.NewLine + "@N = uno", Log());

            Assert.Throws<SqlException>(() => sql.executeNonQuery(batch, new[] { "N" }, new object[] { "dos" }));
            Assert.Equal(0, Count(t));
            // The object-valued overload is expected to log its parameters in this other form.
            Assert.Contains("Key : @N , Value : dos", Log());
        }

        [Fact]
        public void executeNonQuery_on_the_callers_transaction_leaves_the_outcome_to_it()
        {
            var t = "tipos";
            sql.executeNonQuery(f.Conexion, $"CREATE TABLE {t} (ID INT PRIMARY KEY, NOMBRE VARCHAR(20), FECHA DATETIME, PRECIO DECIMAL(10,2), ACTIVO BIT)");
            using (var conn = new SqlConnection(f.Conexion.ConnectionString))
            {
                conn.Open();
                var tran = conn.BeginTransaction();
                // The string "1" is expected to be converted for the INT column.
                sql.executeNonQuery($"INSERT INTO {t} (ID, NOMBRE) VALUES (@ID, @N)", new[] { "ID", "N" }, new[] { "1", "uno" }, conn, tran);
                var fecha = new DateTime(2024, 5, 6, 7, 8, 9);
                sql.executeNonQuery($"INSERT INTO {t} VALUES (@ID, @N, @F, @P, @A)", new[] { "ID", "N", "F", "P", "A" }, new object[] { 2, "dos", fecha, 12.5m, true },
                    new[] { SqlDbType.Int, SqlDbType.VarChar, SqlDbType.DateTime, SqlDbType.Decimal, SqlDbType.Bit }, conn, tran);
                // Read on the caller's transaction, so the uncommitted row 2 is visible. ItemArray
                // is expected to give back each value with its own CLR type.
                var row = sql.getDataTable($"SELECT * FROM {t} WHERE ID @IN ", null, null, conn, tran, list: new List<string> { "2" }).Rows[0];
                Assert.Equal(new object[] { 2, "dos", fecha, 12.5m, true }, row.ItemArray);
                // Count uses another connection and is expected to see neither row until the
                // commit, then both.
                Assert.Equal(0, Count(t));
                tran.Commit();
            }
            Assert.Equal(2, Count(t));
        }

        [Fact]
        public void executeNonQuery_of_Querys_sums_the_counts_and_is_all_or_nothing()
        {
            var t = Table("lote");
            var lote = new List<Querys>
            {
                new Querys { query = $"INSERT INTO {t} (NOMBRE) VALUES ('a')" },
                new Querys { query = $"INSERT INTO {t} (NOMBRE) VALUES (@N)", parametros = new[] { "N" }, valores = new[] { "b" } },
                new Querys { query = $"UPDATE {t} SET VALOR = 'v' WHERE NOMBRE @IN ", list = new List<string> { "a", "b" } },
            };
            // 1 + 1 + 2: the two inserts, then the update, which matches both rows.
            Assert.Equal(4, sql.executeNonQuery(f.Conexion, lote));
            lote.Insert(0, new Querys { query = $"DELETE FROM {t}" });
            // The list runs DELETE, insert 'a', insert 'b', the update, then insert 'a' again
            // (lote[1] after the Insert). The last insert breaks UNIQUE, so the DELETE is expected
            // to be undone with the rest, which leaves the two 'v' rows.
            Assert.Throws<SqlException>(() => sql.executeNonQuery(lote.Concat(new[] { lote[1] }).ToList()));
            Assert.Equal(2, Count(t, "VALOR = 'v'"));
        }

        [Fact]
        public void executeNonQueryWithScalar_hands_the_identity_to_the_follow_ups()
        {
            var t = Table("cabecera");
            var hijos = Table("lineas");
            sql.executeNonQuery(f.Conexion, $"INSERT INTO {t} (NOMBRE) VALUES ('previo')");
            var lineas = new List<Querys> { new Querys { query = $"INSERT INTO {hijos} (NOMBRE, VALOR) VALUES (@N, @Scalar)", parametros = new[] { "N" }, valores = new[] { "l1" } } };
            // 'previo' took ID 1, so 'nuevo' gets 2. That value is expected both as the result and
            // as @Scalar in the follow-up insert.
            int id = sql.executeNonQueryWithScalar(f.Conexion, $"INSERT INTO {t} (NOMBRE) VALUES (@N)", new[] { "N" }, new[] { "nuevo" }, lineas);
            Assert.Equal(2, id);
            Assert.Equal("2", sql.executeScalar($"SELECT VALOR FROM {hijos} WHERE NOMBRE = 'l1'"));

            // The follow-up inserts 'l1' a second time and fails on UNIQUE, and the header insert
            // of 'otro' must roll back with it.
            Assert.Throws<SqlException>(() => sql.executeNonQueryWithScalar($"INSERT INTO {t} (NOMBRE) VALUES (@N)", new[] { "N" }, new[] { "otro" }, lineas));
            Assert.Equal(0, Count(t, "NOMBRE = 'otro'"));
        }

        [Fact]
        public void executeScalar_reads_the_first_value_or_the_identity()
        {
            var t = Table("escalar");
            // An INSERT through this overload is expected to yield the new ID, as
            // executeScalarIdentity does for the next one.
            Assert.Equal(1, Convert.ToInt32(sql.executeScalar(f.Conexion, $"INSERT INTO {t} (NOMBRE) VALUES ('a')")));
            Assert.Equal(2, Convert.ToInt32(sql.executeScalarIdentity($"INSERT INTO {t} (NOMBRE) VALUES ('b')")));
            Assert.Equal("b", sql.executeScalar($"SELECT NOMBRE FROM {t} WHERE ID = @ID", new[] { "ID" }, new[] { "2" }));
            Assert.Equal("a", sql.executeScalar(f.Conexion, $"SELECT NOMBRE FROM {t} WHERE NOMBRE @IN ", none, none, new List<string> { "a", "z" }));
            // No row is expected to give null, not DBNull.
            Assert.Null(sql.executeScalar($"SELECT NOMBRE FROM {t} WHERE ID = 99"));
        }

        [Fact]
        public void getDataSet_Table_and_Row_load_keys_with_metadata_only()
        {
            var t = Table("padre");
            sql.executeNonQuery(f.Conexion, $"CREATE TABLE hijo (ID INT PRIMARY KEY, PADRE INT)");
            sql.executeNonQuery(f.Conexion, $"INSERT INTO {t} (NOMBRE) VALUES ('a'); INSERT INTO hijo VALUES (1, 1); INSERT INTO hijo VALUES (2, 1)");
            // Both hijo rows point to padre 1, so the join returns ID 1 twice.
            string join = $"SELECT p.ID, p.NOMBRE FROM {t} p JOIN hijo h ON h.PADRE = p.ID";
            Assert.Equal(2, sql.getDataSet(f.Conexion, join).Tables[0].Rows.Count);
            // Loading keys ("Table", true) makes ID a primary key from the result's metadata, and
            // the repeated ID then breaks that key.
            Assert.Throws<ConstraintException>(() => sql.getDataSet(f.Conexion, join, "Table", true));
            Assert.Throws<ConstraintException>(() => sql.getDataTable(join, none, none, "Table", true));
            Assert.Equal("ID", sql.getDataTable(f.Conexion, $"SELECT * FROM {t}", "Table", true).PrimaryKey.Single().ColumnName);

            Assert.Equal("a", sql.getDataTable($"SELECT NOMBRE FROM {t} WHERE NOMBRE @IN ", none, none, list: new List<string> { "a" }).Rows[0][0]);
            Assert.Equal("a", sql.getDataRow(f.Conexion, $"SELECT NOMBRE FROM {t} WHERE ID = @ID", new[] { "ID" }, new[] { "1" })["NOMBRE"]);
            Assert.Null(sql.getDataRow($"SELECT NOMBRE FROM {t} WHERE ID = @ID", new[] { "ID" }, new object[] { 9 }));
            // With parameters a missing row gives null, but without them an
            // IndexOutOfRangeException is expected.
            Assert.Throws<IndexOutOfRangeException>(() => sql.getDataRow($"SELECT NOMBRE FROM {t} WHERE ID = 9"));
        }

        [Fact]
        public void getDataReader_values_read_DBNull_and_bad_text_as_defaults()
        {
            sql.executeNonQuery(f.Conexion, "CREATE TABLE lector (ID INT PRIMARY KEY, N NVARCHAR(20), D DECIMAL(10,2), T NVARCHAR(20))");
            sql.executeNonQuery(f.Conexion, "INSERT INTO lector VALUES (1, '12', 2.5, 'x'); INSERT INTO lector VALUES (2, '12.5', NULL, NULL)");
            // With a pool of one connection, a reader opens only if the failed one and the one before were closed.
            Constantes_Entorno.Instance.o_conexion.ConnectionString = f.Conexion.ConnectionString + ";Max Pool Size=1;Connect Timeout=3";
            try
            {
                // One parameter name with no value is expected to fail.
                Assert.Throws<IndexOutOfRangeException>(() => sql.getDataReader("SELECT * FROM lector WHERE ID = @ID", new[] { "ID" }, new object[0]));
                for (int vez = 0; vez < 2; vez++)
                {
                    using (var reader = sql.getDataReader("SELECT * FROM lector WHERE ID @IN ORDER BY ID", none, new object[0], new List<string> { "1", "2" }))
                    {
                        var values = new List<object>();
                        while (reader.Read())
                        {
                            // A using variable is read-only and cannot be passed by ref, so the
                            // reader is copied to a local first.
                            var r = reader;
                            values.AddRange(new object[] { sql.selectIntegerValueOf(ref r, "N"), sql.selectDecimalValueOf(ref r, "D"), sql.selectStringValueOf(ref r, "T") });
                        }
                        // Row 2 shows the defaults: '12.5' is not an integer and gives 0, a NULL
                        // decimal gives 0m, and NULL text gives null.
                        Assert.Equal(new object[] { 12, 2.5m, "x", 0, 0m, null }, values);
                    }
                }
            }
            finally
            {
                // Restored so that later tests do not run on a one-connection pool.
                Constantes_Entorno.Instance.o_conexion.ConnectionString = f.Conexion.ConnectionString;
            }
        }

        [Fact]
        public void SQLQuery_batches_commit_together_or_not_at_all()
        {
            var t = Table("multiple");
            Func<string, SQLQuery> insert = n => new SQLQuery { query = $"INSERT INTO {t} (NOMBRE) VALUES (@N)", parametros = new[] { "N" }, valores = new object[] { n } };
            // The identities of the two inserts.
            Assert.Equal(new[] { 1, 2 }, sql.executeMultipleNonQueryWithScalar(new List<SQLQuery> { insert("a"), insert("b") }));
            Assert.Equal(1, sql.executeSingleNonQuery(insert("c")));
            var update = new SQLQuery { query = $"UPDATE {t} SET VALOR = 'v' WHERE NOMBRE = @N", parametros = new[] { "N" }, valores = new object[] { "a" } };
            var missing = new SQLQuery { query = $"UPDATE {t} SET VALOR = 'v' WHERE NOMBRE = 'z'" };
            // One count per query: the update matches 'a' and the other matches nothing.
            Assert.Equal(new[] { 1, 0 }, sql.executeMultipleNonQuery(new List<SQLQuery> { update, missing }));
            sql.executeNonQuery(f.Conexion, $"UPDATE {t} SET VALOR = NULL");
            // With true, a query that changes no rows is expected to throw. Assert.Throws accepts
            // only the exact type Exception. VALOR was cleared first, so the count below shows
            // that the update of 'a' was undone.
            Assert.Throws<Exception>(() => sql.executeMultipleNonQuery(new List<SQLQuery> { update, missing }, true));
            Assert.Equal(0, Count(t, "VALOR = 'v'"));

            var merged = sql.getDataSet(new List<SQLQuery>
            {
                new SQLQuery { query = $"SELECT ID, NOMBRE FROM {t} WHERE ID IN (1, 2)" },
                new SQLQuery { query = $"SELECT ID, NOMBRE FROM {t} WHERE ID IN (2, 3)" },
            });
            // ID 2 comes from both queries but appears once in the result, so the rows are
            // expected to merge by key.
            Assert.Equal(new object[] { "a", "b", "c" }, merged.Tables["Table"].Rows.Cast<DataRow>().Select(r => r["NOMBRE"]).ToArray());
        }
    }
}
