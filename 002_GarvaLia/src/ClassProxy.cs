using System.Net;

namespace GarvaLia
{
    /// <summary>
    /// The proxy settings that the launcher's proxy dialog edits, and the proxy built from them.
    /// </summary>
    public class ClassProxy
    {
        public bool UsarProxy { get; set; }
        public bool UsarProxyDefecto { get; set; }
        public string url { get; set; }
        public string port { get; set; }
        public string dominio { get; set; }
        public string user { get; set; }
        public string password { get; set; }
        public IWebProxy IwebProxy { get; set; }
    }
}
