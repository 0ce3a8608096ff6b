// Stands in for the web server (IIS, or Debian's xsp4, which crashes at start on this Mono) that
// hosts an ASP.NET web root: creates the ASP.NET application domain, runs an HttpListener inside it
// and hands each request to HttpRuntime.ProcessRequest.
// Start: MONO_IOMAP=all mono AspNetHost.exe <web root> http://127.0.0.1:<port>/
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace AspNetHost
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1) { Console.Error.WriteLine("usage: AspNetHost.exe <web root> [http://127.0.0.1:8080/]"); return 2; }
            string root = Path.GetFullPath(args[0]);
            string prefix = args.Length > 1 ? args[1] : "http://127.0.0.1:8080/";
            // CreateApplicationHost loads the host type from <web root>/bin.
            string exe = typeof(Program).Assembly.Location, bin = Path.Combine(root, "bin");
            string copy = Path.Combine(bin, Path.GetFileName(exe));
            Directory.CreateDirectory(bin);
            if (!string.Equals(Path.GetFullPath(exe), copy, StringComparison.Ordinal)) File.Copy(exe, copy, true);
            Console.WriteLine("Serving " + root + " at " + prefix);
            while (true)
            {
                // ASP.NET unloads its domain when the web root changes; start a new one then.
                var host = (Host)ApplicationHost.CreateApplicationHost(typeof(Host), "/", root);
                host.Start(prefix);
                try { while (host.Alive()) Thread.Sleep(1000); } catch (Exception) { }
                Console.WriteLine("Application domain ended; restarting");
            }
        }
    }

    // Lives in the ASP.NET application domain.
    public class Host : MarshalByRefObject
    {
        HttpListener listener;

        public override object InitializeLifetimeService() { return null; }

        public bool Alive() { return listener.IsListening; }

        public void Start(string prefix)
        {
            listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            listener.Start();
            AppDomain.CurrentDomain.DomainUnload += (s, e) => listener.Close();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext ctx;
                    try { ctx = listener.GetContext(); } catch (Exception) { break; }
                    ThreadPool.QueueUserWorkItem(_ => Serve(ctx));
                }
            }) { IsBackground = true }.Start();
        }

        static void Serve(HttpListenerContext ctx)
        {
            try { HttpRuntime.ProcessRequest(new ListenerWorkerRequest(ctx)); }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex);
                try { ctx.Response.StatusCode = 500; ctx.Response.Close(); } catch (Exception) { }
            }
        }
    }

    public class ListenerWorkerRequest : SimpleWorkerRequest
    {
        readonly HttpListenerContext ctx;
        readonly string path;
        readonly byte[] body;
        readonly string pathInfo = "";
        readonly MemoryStream output = new MemoryStream();

        public ListenerWorkerRequest(HttpListenerContext ctx)
            : base(ctx.Request.Url.AbsolutePath.TrimStart('/'), ctx.Request.Url.Query.TrimStart('?'), TextWriter.Null)
        {
            this.ctx = ctx;
            path = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath);
            // Default document, as IIS serves it for a folder.
            if (path.EndsWith("/") && File.Exists(Path.Combine(HttpRuntime.AppDomainAppPath, path.TrimStart('/'), "Default.aspx")))
                path += "Default.aspx";
            // Path info after a handler's file name (X.asmx/Method, Y.ashx/name.ext), as IIS splits it.
            var m = System.Text.RegularExpressions.Regex.Match(path, @"^(.*?\.(?:asmx|ashx|aspx|svc))(/.*)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            if (m.Success) { path = m.Groups[1].Value; pathInfo = m.Groups[2].Value; }
            var buffer = new MemoryStream();
            if (ctx.Request.HasEntityBody) ctx.Request.InputStream.CopyTo(buffer);
            body = buffer.ToArray();
        }

        public override string GetHttpVerbName() { return ctx.Request.HttpMethod; }
        public override string GetRawUrl() { return ctx.Request.RawUrl; }
        public override string GetUriPath() { return path + pathInfo; }
        public override string GetFilePath() { return path; }
        public override string GetPathInfo() { return pathInfo; }
        public override string GetQueryString() { return ctx.Request.Url.Query.TrimStart('?'); }
        public override string GetHttpVersion() { return "HTTP/" + ctx.Request.ProtocolVersion; }
        public override string GetRemoteAddress() { return ctx.Request.RemoteEndPoint.Address.ToString(); }
        public override int GetRemotePort() { return ctx.Request.RemoteEndPoint.Port; }
        public override string GetLocalAddress() { return ctx.Request.LocalEndPoint.Address.ToString(); }
        public override int GetLocalPort() { return ctx.Request.LocalEndPoint.Port; }
        public override string GetServerName() { return ctx.Request.Url.Host; }
        public override bool IsSecure() { return ctx.Request.IsSecureConnection; }

        public override string GetKnownRequestHeader(int index)
        {
            // The length comes from the buffered body, so a body sent in chunks still reports its
            // length; an empty body falls back to whatever header the client sent.
            if (index == HeaderContentLength && body.Length > 0) return body.Length.ToString();
            return ctx.Request.Headers[GetKnownRequestHeaderName(index)];
        }

        public override string GetUnknownRequestHeader(string name) { return ctx.Request.Headers[name]; }

        // As IIS does. System.Web then frames no body in chunks (it does so for HTTP/1.1 unless the gateway is CGI):
        // the listener sends each response whole, with its own length.
        public override string GetServerVariable(string name) { return name == "GATEWAY_INTERFACE" ? "CGI/1.1" : base.GetServerVariable(name); }

        public override string[][] GetUnknownRequestHeaders()
        {
            var list = new List<string[]>();
            foreach (string name in ctx.Request.Headers.AllKeys)
                if (GetKnownRequestHeaderIndex(name) < 0) list.Add(new[] { name, ctx.Request.Headers[name] });
            return list.ToArray();
        }

        public override byte[] GetPreloadedEntityBody() { return body; }
        public override int GetPreloadedEntityBodyLength() { return body.Length; }
        public override int GetTotalEntityBodyLength() { return body.Length; }
        public override bool IsEntireEntityBodyIsPreloaded() { return true; }
        /// <summary>
        /// Always 0, because the constructor has already read the whole body and reports it as
        /// preloaded, so there is nothing left to read.
        /// </summary>
        public override int ReadEntityBody(byte[] buffer, int size) { return 0; }
        public override int ReadEntityBody(byte[] buffer, int offset, int size) { return 0; }

        public override void SendStatus(int statusCode, string statusDescription)
        {
            ctx.Response.StatusCode = statusCode;
            ctx.Response.StatusDescription = statusDescription;
        }

        public override void SendKnownResponseHeader(int index, string value)
        {
            SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value);
        }

        public override void SendUnknownResponseHeader(string name, string value)
        {
            switch (name.ToLowerInvariant())
            {
                case "content-length": case "transfer-encoding": case "connection": return; // set by the listener
                case "content-type": ctx.Response.ContentType = value; return;
                default: ctx.Response.AppendHeader(name, value); return;
            }
        }

        public override void SendResponseFromMemory(byte[] data, int length) { output.Write(data, 0, length); }

        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (var file = File.OpenRead(filename))
            {
                file.Seek(offset, SeekOrigin.Begin);
                var data = new byte[length < 0 ? file.Length - offset : length];
                int read = 0, n;
                while (read < data.Length && (n = file.Read(data, read, data.Length - read)) > 0) read += n;
                output.Write(data, 0, read);
            }
        }

        public override void SendResponseFromFile(IntPtr handle, long offset, long length)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Flushing sends nothing early in this host: all output stays in memory until
        /// EndOfRequest, whereas IIS sends flushed output to the client as it goes.
        /// </summary>
        public override void FlushResponse(bool finalFlush) { }

        public override void EndOfRequest()
        {
            try
            {
                ctx.Response.ContentLength64 = output.Length;
                // Content-Length is set from the buffered output even for HEAD, so HEAD gets the
                // same headers as GET but no body.
                if (ctx.Request.HttpMethod != "HEAD") output.WriteTo(ctx.Response.OutputStream);
                ctx.Response.Close();
            }
            catch (Exception ex) { Console.Error.WriteLine(ex.Message); }
            base.EndOfRequest();
        }
    }
}
