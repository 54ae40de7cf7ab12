using System.Collections.Generic;

namespace GarvaLia
{
    /// <summary>
    /// One entry of a batch: the query, its parameter names and values, and the list for @IN.
    /// </summary>
    public class Querys
    {
        public string query { get; set; }
        public string[] parametros { get; set; }
        public string[] valores { get; set; }
        public List<string> list { get; set; }
    }
}
