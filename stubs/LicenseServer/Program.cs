// Stands in for the licence server that Activation/ActivatePage posts keys to, for trying the page:
// a tiny HTTP listener on localhost (port from the first argument, else 5080) that refuses every key.
// It never answers ACTIVATED, so it cannot activate the program.
// Run: dotnet run --project stubs/LicenseServer [port]
using System;
using System.IO;
using System.Net;
using System.Text;

int port = args.Length > 0 ? int.Parse(args[0]) : 5080;

using var listener = new HttpListener();
listener.Prefixes.Add($"http://localhost:{port}/");
listener.Start();
Console.WriteLine($"Licence server stand-in listening on http://localhost:{port}/activate (refuses every key).");

while (true)
{
    HttpListenerContext ctx = listener.GetContext();
    using (var reader = new StreamReader(ctx.Request.InputStream, Encoding.UTF8))
        reader.ReadToEnd();

    byte[] body = Encoding.UTF8.GetBytes("This licence key is not valid.");
    ctx.Response.StatusCode  = (int)HttpStatusCode.Forbidden;
    ctx.Response.ContentType = "text/plain; charset=utf-8";
    ctx.Response.OutputStream.Write(body, 0, body.Length);
    ctx.Response.Close();
    Console.WriteLine($"{DateTime.Now:HH:mm:ss} {ctx.Request.HttpMethod} {ctx.Request.Url.AbsolutePath}: key refused");
}
