// STAND-IN, not the real thing: SQL Server (TDS on a loopback port, the SQL run on SQLite, one
// database file per Initial Catalog in the data folder) and the company's web server (HTTP on its
// port, for any name of this machine: connection check, downloads, the SqlToDs data web service),
// for runs and tests on machines where neither exists.
// Usage: ServerStandIn --sql-port N --web-port N --data DIR [--load CATALOG=FILE.sql ...]
// --load runs a T-SQL file on a catalog before serving. "ready" is printed once both listen.
var options = new Dictionary<string, List<string>>();
for (int i = 0; i + 1 < args.Length; i += 2)
{
    if (!options.ContainsKey(args[i])) options[args[i]] = new List<string>();
    options[args[i]].Add(args[i + 1]);
}
string data = Path.GetFullPath(options["--data"][0]);
Directory.CreateDirectory(data);
foreach (var load in options.GetValueOrDefault("--load", new List<string>()))
{
    var parts = load.Split('=', 2);
    using var engine = new SqlEngine(data, parts[0]);
    engine.Execute(File.ReadAllText(parts[1]), new Dictionary<string, object>(), _ => { });
}
new TdsServer(int.Parse(options["--sql-port"][0]), data).Start();
new WebServer(int.Parse(options["--web-port"][0]), data).Start();
Console.WriteLine("ready");
Console.Out.Flush();
Thread.Sleep(Timeout.Infinite);
