// Stand-in for the SharePoint host: runs ASP.NET in its own application domain, puts each web part on
// its page, keeps the web parts' settings and serves the files that the pages link. Request, Get and
// Post take a request without a socket, as the listener hands it on.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Hosting;
using Microsoft.SharePoint;

namespace SharePointHost
{
    public class SiteHost : MarshalByRefObject
    {
        /// <summary>Each page and the web part that it names by type.</summary>
        private static readonly Dictionary<string, string> WebParts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "/WSSMapsWebPart.aspx", "VSeWSS.LANLETOR.WSS.GoogleMaps.WSSMapsWebPart, VSeWSS.WSSMaps" },
            { "/MapsWebPart.aspx", "VSeWSS.LANLETOR.Sharepoint.GoogleMaps.MapsWebPart, VSeWSS.Maps" },
        };

        /// <summary>The stored settings of each page's web part, for the life of the host.</summary>
        private static readonly Dictionary<string, Dictionary<string, string>> Settings = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Starts ASP.NET on the host's folder, with its assemblies in bin/ as ASP.NET loads them;
        /// contentFile is the site content, relative to that folder.</summary>
        public static SiteHost Create(string contentFile)
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            Directory.CreateDirectory(Path.Combine(dir, "bin"));
            foreach (string assembly in Directory.GetFiles(dir, "*.dll").Concat(Directory.GetFiles(dir, "*.exe")))
            {
                File.Copy(assembly, Path.Combine(dir, "bin", Path.GetFileName(assembly)), true);
            }
            SiteHost host = (SiteHost)ApplicationHost.CreateApplicationHost(typeof(SiteHost), "/", dir);
            host.Open(Path.Combine(dir, contentFile));
            return host;
        }

        public override object InitializeLifetimeService()
        {
            return null;
        }

        private void Open(string contentFile)
        {
            SPSite.ContentFile = contentFile;
        }

        /// <summary>Replaces the stored settings of a page's web part.</summary>
        public void Store(string page, Dictionary<string, string> settings)
        {
            lock (Settings)
            {
                Settings[page] = new Dictionary<string, string>(settings);
            }
        }

        public Reply Get(string url)
        {
            return Request("GET", url, null, new byte[0]);
        }

        public Reply Post(string url, NameValueCollection form)
        {
            StringBuilder body = new StringBuilder();
            foreach (string name in form)
            {
                body.Append(body.Length == 0 ? "" : "&").Append(HttpUtility.UrlEncode(name)).Append('=').Append(HttpUtility.UrlEncode(form[name]));
            }
            return Request("POST", url, "application/x-www-form-urlencoded", Encoding.UTF8.GetBytes(body.ToString()));
        }

        public Reply Request(string method, string url, string contentType, byte[] body)
        {
            string[] parts = url.Split(new[] { '?' }, 2);
            string path = HttpUtility.UrlDecode(parts[0]);
            string query = parts.Length > 1 ? parts[1] : "";
            string webPart;
            if (WebParts.TryGetValue(path, out webPart))
            {
                return Page(method, path, query, contentType, body, webPart);
            }
            // Only /maps, served from maps.js, and files under /Style Library/ and /_layouts/ are
            // served; any other path gets 404, unlike SharePoint, which also serves documents from
            // its content database.
            string file = path == "/maps" ? "maps.js" : path.Substring(1);
            string full = Path.GetFullPath(Path.Combine(HttpRuntime.AppDomainAppPath, file));
            bool served = path == "/maps" || path.StartsWith("/Style Library/") || path.StartsWith("/_layouts/");
            if (!served || !full.StartsWith(HttpRuntime.AppDomainAppPath) || !File.Exists(full))
            {
                return new Reply { Status = 404, ContentType = "text/plain", Body = Encoding.UTF8.GetBytes("Not found: " + path) };
            }
            return new Reply { Status = 200, ContentType = MimeMapping.GetMimeMapping(full), Body = File.ReadAllBytes(full) };
        }

        private Reply Page(string method, string path, string query, string contentType, byte[] body, string webPart)
        {
            Dictionary<string, string> settings;
            lock (Settings)
            {
                if (!Settings.TryGetValue(path, out settings))
                {
                    settings = new Dictionary<string, string>();
                }
            }
            PageRequest request = new PageRequest(path.Substring(1), query, method, contentType, body);
            HttpContext context = new HttpContext(request);
            HttpContext.Current = context;
            WebPartPage page = new WebPartPage(Type.GetType(webPart, true), settings, HttpUtility.ParseQueryString(query)["edit"] == "1");
            try
            {
                page.ProcessRequest(context);
                context.Response.Flush();
            }
            catch (Exception e)
            {
                // Any exception becomes a 500 whose body is the exception's full text, whereas
                // SharePoint by default shows a generic error page.
                return new Reply { Status = 500, ContentType = "text/html", Body = Encoding.UTF8.GetBytes("<pre>" + HttpUtility.HtmlEncode(e.ToString()) + "</pre>") };
            }
            finally
            {
                HttpContext.Current = null;
            }
            if (page.Stored != null)
            {
                Store(path, page.Stored);
            }
            return new Reply { Status = context.Response.StatusCode, ContentType = context.Response.ContentType, Location = context.Response.RedirectLocation, Body = request.Output.ToArray() };
        }

        /// <summary>One request inside ASP.NET: its verb and form body in, the response body out.</summary>
        private class PageRequest : SimpleWorkerRequest
        {
            private readonly string method;
            private readonly string contentType;
            private readonly byte[] body;

            public PageRequest(string page, string query, string method, string contentType, byte[] body) : base(page, query, TextWriter.Null)
            {
                this.method = method;
                this.contentType = contentType;
                this.body = body;
            }

            public readonly MemoryStream Output = new MemoryStream();

            public override string GetHttpVerbName()
            {
                return method;
            }

            public override string GetKnownRequestHeader(int index)
            {
                if (index == HeaderContentType)
                {
                    return contentType;
                }
                return index == HeaderContentLength ? body.Length.ToString() : base.GetKnownRequestHeader(index);
            }

            public override byte[] GetPreloadedEntityBody()
            {
                return body;
            }

            public override bool IsEntireEntityBodyIsPreloaded()
            {
                return true;
            }

            public override void SendResponseFromMemory(byte[] data, int length)
            {
                Output.Write(data, 0, length);
            }
        }
    }

    [Serializable]
    public class Reply
    {
        public int Status;
        public string ContentType;
        public string Location;
        public byte[] Body;

        public string Html
        {
            get { return Encoding.UTF8.GetString(Body); }
        }
    }
}
