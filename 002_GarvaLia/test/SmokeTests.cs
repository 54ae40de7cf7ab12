using System.Data;
using Xunit;

namespace GarvaLia.Tests
{
    [Collection("StandIn")]
    public class SmokeTests
    {
        private readonly StandInFixture f;
        public SmokeTests(StandInFixture f) { this.f = f; }

        [Fact]
        public void Smoke()
        {
            var sql = new SqlBase();
            sql.executeNonQuery(f.Conexion, "CREATE TABLE T (ID INT IDENTITY(1,1) PRIMARY KEY, NOMBRE NVARCHAR(50), PRECIO DECIMAL(10,2))");
            Assert.Equal(1, sql.executeNonQuery(f.Conexion, "INSERT INTO T (NOMBRE, PRECIO) VALUES (@N, @P)", new[] { "N", "P" }, new[] { "uno", "1.5" }));
            var ds = sql.getDataSet(f.Conexion, "SELECT * FROM T", new string[0], new string[0], "Table", true);
            Assert.Equal("uno", ds.Tables[0].Rows[0]["NOMBRE"]);
            Assert.Single(ds.Tables[0].PrimaryKey);
        }
    }
}
