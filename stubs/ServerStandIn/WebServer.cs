// Part of the company's web server stand-in (see Program.cs): HTTP on its port, for whatever name
// this machine is reached by (a proxy needs one that is not loopback). It answers the
// launcher's connection check, serves the product's downloads from the data folder's www/, and
// plays the data web service: SqlToDs runs the SQL on the named database and returns a DataSet.
using System.Data;
using System.Net;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;

/// <summary>
/// Listens over HTTP on the given port for any host name and handles each request on the thread
/// pool. A POST is read as a SOAP envelope whose only accepted call, SqlToDs, runs the sql argument
/// through SqlEngine on the baseDatos database and returns the first select result with columns as
/// a DataSet table named by tabla. Failures give status 500 with a SOAP fault. Any other method
/// gets a file under www, a short text for the root path, or 404.
/// </summary>
class WebServer
{
    readonly HttpListener listener = new();
    readonly string dataDir;

    public WebServer(int port, string dataDir)
    {
        listener.Prefixes.Add($"http://+:{port}/");
        this.dataDir = dataDir;
    }

    public void Start()
    {
        listener.Start();
        new Thread(() =>
        {
            while (listener.IsListening)
            {
                var context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Handle(context));
            }
        }) { IsBackground = true }.Start();
    }

    void Handle(HttpListenerContext context)
    {
        var response = context.Response;
        try
        {
            var path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart('/');
            if (context.Request.HttpMethod == "POST")
            {
                SoapCall(context);
                return;
            }
            var file = Path.GetFullPath(Path.Combine(dataDir, "www", path));
            if (path.Length == 0) Write(response, 200, "text/plain", "SIMMIX server stand-in");
            else if (file.StartsWith(Path.GetFullPath(Path.Combine(dataDir, "www"))) && File.Exists(file))
                Write(response, 200, "application/octet-stream", File.ReadAllBytes(file));
            else Write(response, 404, "text/plain", "Not found");
        }
        catch (Exception e)
        {
            try { Write(response, 500, "text/plain", e.Message); } catch (Exception) { }
        }
    }

    static void Write(HttpListenerResponse response, int status, string type, string body) => Write(response, status, type, Encoding.UTF8.GetBytes(body));

    static void Write(HttpListenerResponse response, int status, string type, byte[] body)
    {
        response.StatusCode = status;
        response.ContentType = type;
        response.ContentLength64 = body.Length;
        response.OutputStream.Write(body);
        response.Close();
    }

    const string Soap = "http://schemas.xmlsoap.org/soap/envelope/";
    const string Tempuri = "http://tempuri.org/";

    void SoapCall(HttpListenerContext context)
    {
        XNamespace soap = Soap, ns = Tempuri;
        var request = XDocument.Load(context.Request.InputStream);
        var call = request.Root.Element(soap + "Body").Elements().First();
        string Arg(string name) => (string)call.Element(ns + name);
        string body;
        int status = 200;
        try
        {
            if (call.Name != ns + "SqlToDs") throw new InvalidOperationException("Unknown call " + call.Name.LocalName);
            var ds = new DataSet();
            var table = ds.Tables.Add(Arg("tabla"));
            using (var engine = new SqlEngine(dataDir, Arg("baseDatos")))
            {
                engine.Execute(Arg("sql"), new Dictionary<string, object>(), result =>
                {
                    if (!result.IsSelect || table.Columns.Count > 0) return;
                    foreach (var c in result.Columns) table.Columns.Add(c.Name, ClrType(c.Type));
                    foreach (var row in result.Rows)
                        table.Rows.Add(row.Select((v, i) => v == DBNull.Value || table.Columns[i].DataType == typeof(string) ? v?.ToString() ?? (object)DBNull.Value : v is string s && table.Columns[i].DataType == typeof(DateTime) ? DateTime.Parse(s) : Convert.ChangeType(v, table.Columns[i].DataType)).ToArray());
                });
            }
            var sb = new StringBuilder();
            using (var xw = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                xw.WriteStartElement("SqlToDsResponse", Tempuri);
                xw.WriteStartElement("SqlToDsResult", Tempuri);
                ((IXmlSerializable)ds).WriteXml(xw);
                xw.WriteEndElement();
                xw.WriteEndElement();
            }
            body = sb.ToString();
        }
        catch (Exception e)
        {
            status = 500;
            body = new XElement(soap + "Fault", new XElement("faultcode", "soap:Server"), new XElement("faultstring", e.Message)).ToString();
        }
        Write(context.Response, status, "text/xml; charset=utf-8",
            $"<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"{Soap}\"><soap:Body>{body}</soap:Body></soap:Envelope>");
    }

    static Type ClrType(ColType t) => t switch
    {
        ColType.Int => typeof(int),
        ColType.BigInt => typeof(long),
        ColType.Bit => typeof(bool),
        ColType.Float => typeof(double),
        ColType.Decimal => typeof(decimal),
        ColType.DateTime => typeof(DateTime),
        ColType.VarBinary => typeof(byte[]),
        _ => typeof(string)
    };
}
