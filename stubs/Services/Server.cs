// Stand-in for the remote services that the product calls over HTTP/SOAP (loyalty app, ESC credit,
// Portal quota, e-invoice, ...): one small HTTP server on 127.0.0.1. Each area lives in its own file
// as static methods marked [Route(method, path)] (a path ending in "/*" takes any last segment); the
// server finds them by reflection. Answers are computed from the request and from the stand-in
// database named by Server.Database (a connection string for the ADODB stand-in), never canned.
// Start: mono ServicesStandIn.exe PORT [DATABASE-CONNECTION-STRING [STATION-CONFIG-JSON-FILE [HUB-PORT]]]
// ("" skips one); tests call Server.Start() (and Hub.Start() for the payment hub's WebSocket).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;

namespace ServicesStandIn
{
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed class RouteAttribute : Attribute
    {
        public RouteAttribute(string method, string path) { Method = method; Path = path; }
        public string Method { get; }
        public string Path { get; }
    }

    /// <summary>A request as the handlers see it.</summary>
    public sealed class Request
    {
        public string Method;
        public string Path;
        public string Body;
        public HttpListenerRequest Raw;
        public string Header(string name) => Raw.Headers[name];
        public string Query(string name) => Raw.QueryString[name];
    }

    /// <summary>A handler's answer: status, content type and text.</summary>
    public sealed class Reply
    {
        public int Status = 200;
        public string ContentType = "application/json; charset=utf-8";
        public string Body = "";
        public static Reply Json(string body, int status = 200) => new Reply { Body = body, Status = status };
        public static Reply Text(string body, int status = 200) => new Reply { Body = body, Status = status, ContentType = "text/plain; charset=utf-8" };
        public static Reply Xml(string body, int status = 200) => new Reply { Body = body, Status = status, ContentType = "text/xml; charset=utf-8" };
    }

    public static class Server
    {
        private static readonly Dictionary<string, MethodInfo> Routes = new Dictionary<string, MethodInfo>(StringComparer.OrdinalIgnoreCase);
        private static HttpListener listener;

        /// <summary>Connection string of the stand-in database that the handlers read and write.</summary>
        public static string Database { get; set; }

        /// <summary>Base URL once started, e.g. http://127.0.0.1:5123</summary>
        public static string BaseUrl { get; private set; }

        static Server()
        {
            foreach (Type type in typeof(Server).Assembly.GetTypes())
                foreach (MethodInfo method in type.GetMethods(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static))
                    foreach (RouteAttribute route in method.GetCustomAttributes<RouteAttribute>())
                        Routes[route.Method + " " + route.Path] = method;
        }

        /// <summary>Starts the server once on the given port (0: a free one) and returns its base URL.</summary>
        public static string Start(int port = 0)
        {
            lock (Routes)
            {
                if (listener != null) return BaseUrl;
                if (port == 0)
                {
                    var probe = new TcpListener(IPAddress.Loopback, 0);
                    probe.Start();
                    port = ((IPEndPoint)probe.LocalEndpoint).Port;
                    probe.Stop();
                }
                BaseUrl = "http://127.0.0.1:" + port;
                listener = new HttpListener();
                listener.Prefixes.Add(BaseUrl + "/");
                listener.Start();
                new Thread(Loop) { IsBackground = true }.Start();
                return BaseUrl;
            }
        }

        private static void Loop()
        {
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Handle(ctx));
            }
        }

        private static void Handle(HttpListenerContext ctx)
        {
            Reply reply;
            try
            {
                string body;
                using (var reader = new StreamReader(ctx.Request.InputStream, Encoding.UTF8)) body = reader.ReadToEnd();
                var request = new Request { Method = ctx.Request.HttpMethod, Path = ctx.Request.Url.AbsolutePath, Body = body, Raw = ctx.Request };
                if (Routes.TryGetValue(request.Method + " " + request.Path, out MethodInfo handler)
                    || Routes.TryGetValue(request.Method + " " + request.Path.Substring(0, request.Path.LastIndexOf('/') + 1) + "*", out handler))
                    reply = (Reply)handler.Invoke(null, new object[] { request });
                else
                    reply = Reply.Text("No route " + request.Method + " " + request.Path, 404);
            }
            catch (Exception ex)
            {
                reply = Reply.Text((ex.InnerException ?? ex).Message, 500);
            }
            byte[] bytes = Encoding.UTF8.GetBytes(reply.Body ?? "");
            ctx.Response.StatusCode = reply.Status;
            ctx.Response.ContentType = reply.ContentType;
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }

        /// <summary>Runs a query on Server.Database with "?" markers bound by position; rows as value arrays.</summary>
        public static List<object[]> Query(string sql, params object[] values)
        {
            var conn = new ADODB.Connection();
            conn.Open(Database ?? throw new InvalidOperationException("Server.Database is not set"));
            try
            {
                var cmd = new ADODB.Command { ActiveConnection = conn, CommandText = sql };
                foreach (object v in values)
                    cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 0, v ?? DBNull.Value));
                object none = Type.Missing;
                ADODB.Recordset rs = cmd.Execute(out _, ref none);
                var rows = new List<object[]>();
                for (; rs.State != 0 && !rs.EOF; rs.MoveNext())
                    rows.Add(Enumerable.Range(0, rs.Fields.Count).Select(i => rs.Fields[i].Value).ToArray());
                return rows;
            }
            finally { conn.Close(); }
        }

        public static void Main(string[] args)
        {
            if (args.Length > 1 && args[1] != "") Database = args[1];
            if (args.Length > 2 && args[2] != "") Station.Config = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(args[2]));
            Console.WriteLine(Start(args.Length > 0 ? int.Parse(args[0]) : 8090));
            if (args.Length > 3) Console.WriteLine("ws://127.0.0.1:" + Hub.Start(int.Parse(args[3])));
            Plate.Start();
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
