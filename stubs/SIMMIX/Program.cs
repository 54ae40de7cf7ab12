// STAND-IN for the product SIMMIX, which does not exist here: a tiny program with a file version
// (set at build time with -p:Version=...) that shows it started by appending a line to
// SIMMIX.started beside itself.
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;

class Program
{
    static void Main()
    {
        var exe = Assembly.GetExecutingAssembly().Location;
        var line = "SIMMIX " + FileVersionInfo.GetVersionInfo(exe).FileVersion + " started " + DateTime.Now.ToString("s");
        File.AppendAllText(Path.Combine(Path.GetDirectoryName(exe), "SIMMIX.started"), line + Environment.NewLine);
        Console.WriteLine(line);
    }
}
