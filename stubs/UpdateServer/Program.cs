// Stands in for the update server that UpdateApp/MainUpdatePage and DownloadPage read from (the
// UpdateUrl setting), for trying the update check: a tiny HTTP listener on localhost (port from the
// third argument, else 5081) that serves
//   /PayrollApp.xml  the latest version, as <PayrollApp_Business><version>VERSION</version></PayrollApp_Business>
//   /PayrollApp.exe  the bytes of FILE
//   anything else    404
// Run: dotnet run --project stubs/UpdateServer -- VERSION FILE [port]
using System;
using System.IO;
using System.Net;
using System.Security;
using System.Text;

if (args.Length < 2)
{
    Console.Error.WriteLine("Usage: dotnet run --project stubs/UpdateServer -- VERSION FILE [port]");
    return 1;
}

string version = args[0];
string file    = Path.GetFullPath(args[1]);
int    port    = args.Length > 2 ? int.Parse(args[2]) : 5081;

using var listener = new HttpListener();
listener.Prefixes.Add($"http://localhost:{port}/");
listener.Start();
Console.WriteLine($"Update server stand-in listening on http://localhost:{port}/ (version {version}, file {file}).");

while (true)
{
    HttpListenerContext ctx = listener.GetContext();
    string path = ctx.Request.Url.AbsolutePath;
    byte[] body;

    if (path == "/PayrollApp.xml")
    {
        body = Encoding.UTF8.GetBytes($"<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<PayrollApp_Business>\n  <version>{SecurityElement.Escape(version)}</version>\n</PayrollApp_Business>\n");
        ctx.Response.ContentType = "text/xml; charset=utf-8";
    }
    else if (path == "/PayrollApp.exe")
    {
        body = File.ReadAllBytes(file);
        ctx.Response.ContentType = "application/octet-stream";
    }
    else
    {
        body = Encoding.UTF8.GetBytes("Not found.");
        ctx.Response.StatusCode  = (int)HttpStatusCode.NotFound;
        ctx.Response.ContentType = "text/plain; charset=utf-8";
    }

    ctx.Response.ContentLength64 = body.Length;
    ctx.Response.OutputStream.Write(body, 0, body.Length);
    ctx.Response.Close();
    Console.WriteLine($"{DateTime.Now:HH:mm:ss} {ctx.Request.HttpMethod} {path}: {ctx.Response.StatusCode}");
}
