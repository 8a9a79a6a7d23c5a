// Stand-in for the VALVOBEX portal (its web API under /api): a local HTTP server that answers
// from its own accounts, clients, machines, devices, basemaps, categories and sectors. A login
// gives a bearer token; a super admin exchanges it for a client's token (requestClient). Each
// client has its folder on the file server (getPWD); a basemap asked to be processed is the file
// of that name in the folder's "basemaps" (or "dalnorelmobilepro") folder under FilesRoot (the file server's start folder):
// it is pending when the file is there, in error when not.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Web;
using Newtonsoft.Json;

namespace PortailVALVOBEX
{
    public class PortalUser
    {
        public string Email { get; set; }
        public string Password { get; set; }
        /// <summary>The client the user belongs to (none for a super admin).</summary>
        public string ClientID { get; set; }
        public bool IsSuperAdmin { get; set; }
        public bool CanExportBasemaps { get; set; } = true;
        public bool CanAccessCloud { get; set; } = true;
    }

    public class PortalClient
    {
        public string ID { get; set; }
        public string Name { get; set; }
        /// <summary>The client's folder on the file server.</summary>
        public string PwdContent { get; set; }
        public bool IsActive { get; set; } = true;
        public bool CategoriesActive { get; set; }
        public List<PortalMachine> Machines { get; } = new List<PortalMachine>();
        public List<PortalDevice> Devices { get; } = new List<PortalDevice>();
        public List<PortalBasemap> Basemaps { get; } = new List<PortalBasemap>();
        public List<Named> Categories { get; } = new List<Named>();
        public List<Named> Sectors { get; } = new List<Named>();
    }

    public class PortalMachine { public string ID { get; set; } public string Name { get; set; } public bool IsActive { get; set; } = true; }
    public class PortalDevice { public string email { get; set; } public string displayName { get; set; } public string name { get; set; } }
    public class Named { public int id { get; set; } public string name { get; set; } }

    public class PortalBasemap
    {
        public string name { get; set; }
        public int? categoryID { get; set; }
        public int? sectorID { get; set; }
        /// <summary>Ready, Processing, Pending or Error.</summary>
        public string status { get; set; }
        public DateTime timestamp { get; set; }
        public string errorDetails { get; set; }
        public long? size { get; set; }
    }

    public sealed class LocalPortal : IDisposable
    {
        private readonly TcpListener _listener;
        private readonly Thread _thread;
        private readonly Dictionary<string, (PortalUser User, PortalClient Client)> _tokens = new Dictionary<string, (PortalUser, PortalClient)>();

        public List<PortalUser> Users { get; } = new List<PortalUser>();
        public List<PortalClient> Clients { get; } = new List<PortalClient>();
        /// <summary>The file server's start folder, where each client's folder is.</summary>
        public string FilesRoot { get; set; }

        /// <param name="prefix">The address to answer on, such as http://localhost:8645/.</param>
        /// <remarks>
        /// HTTP/1.1 is read and written here on a TCP listener, one request a connection: Mono's
        /// HttpListener stops answering once the add-in registers the code-page encodings.
        /// </remarks>
        public LocalPortal(string prefix)
        {
            _listener = new TcpListener(IPAddress.Loopback, new Uri(prefix).Port);
            _listener.Start();
            _thread = new Thread(Serve) { IsBackground = true, Name = "Local portal" };
            _thread.Start();
        }

        public void Dispose()
        {
            _listener.Stop();
            _thread.Join(5000);
        }

        private void Serve()
        {
            while (true)
            {
                TcpClient connection;
                try { connection = _listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                using (connection)
                using (var stream = connection.GetStream())
                {
                    int status;
                    string body;
                    try
                    {
                        var request = Request.Read(stream);
                        lock (Clients) (status, body) = Answer(request);
                    }
                    catch (Exception ex)
                    {
                        (status, body) = (500, ex.Message);
                    }
                    var content = Encoding.UTF8.GetBytes(body ?? "");
                    var head = Encoding.ASCII.GetBytes($"HTTP/1.1 {status} {(status == 200 ? "OK" : "Error")}\r\nContent-Type: application/json; charset=utf-8\r\nContent-Length: {content.Length}\r\nConnection: close\r\n\r\n");
                    try
                    {
                        stream.Write(head, 0, head.Length);
                        stream.Write(content, 0, content.Length);
                    }
                    catch (IOException) { }
                }
            }
        }

        /// <summary>A request as read from its connection: method, path and query, headers, body.</summary>
        private sealed class Request
        {
            public Uri Url;
            public readonly Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            public string Body = "";

            public static Request Read(Stream stream)
            {
                string Line()
                {
                    var bytes = new List<byte>();
                    int b;
                    while ((b = stream.ReadByte()) >= 0 && b != '\n') if (b != '\r') bytes.Add((byte)b);
                    return Encoding.ASCII.GetString(bytes.ToArray());
                }
                var request = new Request { Url = new Uri("http://localhost" + Line().Split(' ')[1]) };
                for (var header = Line(); header.Length > 0; header = Line())
                {
                    var colon = header.IndexOf(':');
                    if (colon > 0) request.Headers[header.Substring(0, colon).Trim()] = header.Substring(colon + 1).Trim();
                }
                if (request.Headers.TryGetValue("Content-Length", out var length) && int.Parse(length) > 0)
                {
                    var body = new byte[int.Parse(length)];
                    for (int read = 0; read < body.Length;) read += stream.Read(body, read, body.Length - read);
                    request.Body = Encoding.UTF8.GetString(body);
                }
                return request;
            }
        }

        private static (int, string) Json(object value) => (200, JsonConvert.SerializeObject(value));

        private (int, string) Answer(Request request)
        {
            var path = request.Url.AbsolutePath.TrimEnd('/').ToLowerInvariant();
            var query = HttpUtility.ParseQueryString(request.Url.Query);
            if (path == "/api/auth/login")
            {
                var values = HttpUtility.ParseQueryString(request.Body);
                var user = Users.FirstOrDefault(u => string.Equals(u.Email, values["email"], StringComparison.OrdinalIgnoreCase) && u.Password == values["password"]);
                if (user == null) return (401, "");
                return Json(new { accessToken = NewToken(user, Clients.FirstOrDefault(c => c.ID == user.ClientID)), refreshToken = Guid.NewGuid().ToString("N") });
            }

            request.Headers.TryGetValue("Authorization", out var auth);
            auth = auth ?? "";
            if (!auth.StartsWith("Bearer ") || !_tokens.TryGetValue(auth.Substring(7), out var session)) return (401, "");
            var (caller, client) = session;
            switch (path)
            {
                case "/api/auth/requestclient":
                    var asked = Clients.FirstOrDefault(c => c.ID == query["client"]);
                    if (!caller.IsSuperAdmin) return (401, "");
                    return asked == null ? (404, "") : Json(new { accessToken = NewToken(caller, asked), refreshToken = Guid.NewGuid().ToString("N") });
                case "/api/clients/getclients":
                    if (!caller.IsSuperAdmin) return (403, "");
                    return Json(Clients.Select(c => new { c.ID, c.Name, LogoBase64 = "", c.PwdContent, c.IsActive }));
            }
            if (client == null) return (403, "");
            switch (path)
            {
                case "/api/auth/getpwd": return (200, client.PwdContent);
                case "/api/machines/getactivemachines":
                    if (!caller.CanAccessCloud) return (403, "");
                    return Json(client.Machines.Where(m => m.IsActive).Select(m => new { m.ID, m.Name }));
                case "/api/devices/getdevices": return Json(client.Devices);
                case "/api/terrain/isactive": return Json(client.CategoriesActive);
                case "/api/terrain/getcategories": return Json(client.Categories);
                case "/api/terrain/getsectors": return Json(client.Sectors);
                case "/api/basemap/getbasemaps": return Json(client.Basemaps);
                case "/api/basemap/processbasemap":
                {
                    if (!caller.CanExportBasemaps) return (403, "");
                    var fileName = query["ftpFileName"];
                    var file = new[] { "basemaps", "dalnorelmobilepro" }.Select(f => new FileInfo(Path.Combine(FilesRoot ?? "", client.PwdContent, f, fileName))).FirstOrDefault(f => f.Exists)
                               ?? new FileInfo(Path.Combine(FilesRoot ?? "", client.PwdContent, "basemaps", fileName));
                    var name = Path.GetFileNameWithoutExtension(fileName);
                    client.Basemaps.RemoveAll(b => string.Equals(b.name, name, StringComparison.OrdinalIgnoreCase));
                    client.Basemaps.Add(new PortalBasemap
                    {
                        name = name, categoryID = Int(query["categoryID"]), sectorID = Int(query["sectorID"]), timestamp = DateTime.UtcNow,
                        status = file.Exists ? "Pending" : "Error", size = file.Exists ? file.Length : (long?)null,
                        errorDetails = file.Exists ? null : "File not found on the file server: " + fileName,
                    });
                    return (200, "");
                }
                case "/api/basemap/deletebasemap":
                {
                    if (!caller.CanExportBasemaps) return (403, "");
                    var removed = client.Basemaps.RemoveAll(b => b.name == query["name"]);
                    return removed == 0 ? (404, "") : (200, "");
                }
            }
            return (404, "");
        }

        private static int? Int(string value) => int.TryParse(value, out var n) ? n : (int?)null;

        private string NewToken(PortalUser user, PortalClient client)
        {
            var token = Guid.NewGuid().ToString("N");
            _tokens[token] = (user, client);
            return token;
        }
    }
}
