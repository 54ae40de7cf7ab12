using System.Collections.Generic;
using System.Configuration;
using System.Data;

namespace GarvaLia
{
    /// <summary>
    /// The environment: the connection that SqlBase's other overloads open, and the constants
    /// (name and value) of the database's ENTORNOS table.
    /// </summary>
    public class Constantes_Entorno
    {
        public static readonly Constantes_Entorno Instance = new Constantes_Entorno();

        public O_Conexion o_conexion { get; } = new O_Conexion();

        public Dictionary<string, string> constantes { get; } = new Dictionary<string, string>();

        /// <summary>
        /// Takes the connection string ConexionBD from the program's configuration file, then
        /// reads the constants of ENTORNOS through it.
        /// </summary>
        public static void inicializar()
        {
            Instance.o_conexion.ConnectionString = ConfigurationManager.ConnectionStrings["ConexionBD"].ConnectionString;
            Instance.constantes.Clear();
            foreach (DataRow row in new SqlBase().getDataTable("SELECT NOMBRE, VALOR FROM ENTORNOS").Rows)
            {
                Instance.constantes[row["NOMBRE"].ToString()] = row["VALOR"].ToString();
            }
        }
    }
}
