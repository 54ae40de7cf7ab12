namespace GarvaLia
{
    /// <summary>
    /// The connection that SqlBase's O_Conexion overloads open.
    /// </summary>
    public class O_Conexion
    {
        public string ConnectionString { get; set; }
    }
}
