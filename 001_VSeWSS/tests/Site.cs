using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using SharePointHost;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace VSeWSS.Tests
{
    /// <summary>The host with the C# web part's page, and what a person reads off and fills in on it.</summary>
    static class Site
    {
        public const string Page = "/WSSMapsWebPart.aspx";
        private static readonly Lazy<SiteHost> host = new Lazy<SiteHost>(() => SiteHost.Create("site.xml"));

        public static SiteHost Host { get { return host.Value; } }

        /// <summary>The settings of a map of the sample list Places, centred on item 3 (Library, which has no picture).</summary>
        public static Dictionary<string, string> Places()
        {
            return new Dictionary<string, string>
            {
                { "APIKey", "KEY" }, { "Zoom", "14" }, { "MapType", "G_NORMAL_MAP" }, { "the_site", "offices" }, { "the_list", "Places" },
                { "fieldTitle", "Title" }, { "fieldLat", "Latitude" }, { "fieldLong", "Longitude" }, { "fieldImage", "Picture" },
                { "fieldDescription", "Description" }, { "defaultImageURL", "/Style Library/default.png" }, { "MapCentre", "3" },
            };
        }

        public static Reply Show(Dictionary<string, string> settings, string query = "")
        {
            Host.Store(Page, settings);
            return Host.Get(Page + query);
        }

        /// <summary>The values that the page's form posts back as it stands.</summary>
        public static NameValueCollection Form(string html)
        {
            NameValueCollection form = new NameValueCollection();
            foreach (Match input in Regex.Matches(html, "<input ([^>]*type=\"(?:text|hidden)\"[^>]*)>"))
            {
                Match name = Regex.Match(input.Value, "name=\"([^\"]*)\"");
                form[name.Groups[1].Value] = WebUtility.HtmlDecode(Regex.Match(input.Value, "value=\"([^\"]*)\"").Groups[1].Value);
            }
            foreach (Match select in Regex.Matches(html, "<select name=\"([^\"]*)\"[^>]*>(.*?)</select>", RegexOptions.Singleline))
            {
                string[] options = Regex.Matches(select.Groups[2].Value, "<option( selected=\"selected\")? value=\"([^\"]*)\"").Cast<Match>().OrderBy(o => o.Groups[1].Length == 0).Select(o => o.Groups[2].Value).ToArray();
                if (options.Length > 0)
                {
                    form[select.Groups[1].Value] = options[0];
                }
            }
            return form;
        }

        /// <summary>The name of the first input or select after a label.</summary>
        public static string NameAfter(string html, string label)
        {
            return new Regex("<(?:input|select)[^>]*name=\"([^\"]*)\"").Match(html, html.IndexOf(label)).Groups[1].Value;
        }

        /// <summary>The values of the select after a label, the selected one marked with a *.</summary>
        public static string Options(string html, string label)
        {
            string select = Regex.Match(html.Substring(html.IndexOf(label)), "<select.*?</select>", RegexOptions.Singleline).Value;
            return string.Join(",", Regex.Matches(select, "<option( selected=\"selected\")? value=\"([^\"]*)\"").Cast<Match>().Select(o => o.Groups[2].Value + (o.Groups[1].Length > 0 ? "*" : "")));
        }

        /// <summary>Opens a page of the host in headless Chromium, the Maps API taken from the host, and gives the DOM once its timers have run.</summary>
        public static string Chromium(string page)
        {
            TcpListener free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            int port = ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            Program.Listen(Host, port);
            string profile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            ProcessStartInfo start = new ProcessStartInfo("chromium", "--headless --no-sandbox --disable-gpu --disable-quic --no-first-run --disable-background-networking --disable-component-update --disable-sync --user-data-dir=" + profile +
                " --host-resolver-rules=\"MAP maps.google.com 127.0.0.1:" + port + "\" --virtual-time-budget=5000 --dump-dom http://127.0.0.1:" + port + page) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            using (Process chromium = Process.Start(start))
            {
                chromium.BeginErrorReadLine();
                string dom = chromium.StandardOutput.ReadToEnd();
                chromium.WaitForExit(60000);
                return dom;
            }
        }
    }
}
