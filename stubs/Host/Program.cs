// Stand-in for the SharePoint host: listens on 127.0.0.1 and hands every request to the web part pages.
using System;
using System.Configuration;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SharePointHost
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8080;
            SiteHost host = SiteHost.Create(ConfigurationManager.AppSettings["SiteContent"]);
            Listen(host, port);
            Console.WriteLine("Serving http://127.0.0.1:{0}/WSSMapsWebPart.aspx and http://127.0.0.1:{0}/MapsWebPart.aspx", port);
            Thread.Sleep(Timeout.Infinite);
        }

        /// <summary>Accepts connections on 127.0.0.1:port, each served on its own thread.</summary>
        public static TcpListener Listen(SiteHost host, int port)
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Thread accept = new Thread(() =>
            {
                while (true)
                {
                    TcpClient client = listener.AcceptTcpClient();
                    ThreadPool.QueueUserWorkItem(_ => Serve(host, client));
                }
            });
            accept.IsBackground = true;
            accept.Start();
            return listener;
        }

        private static void Serve(SiteHost host, TcpClient client)
        {
            using (client)
            try
            {
                Stream stream = new BufferedStream(client.GetStream());
                string[] request = ReadLine(stream).Split(' ');
                if (request.Length < 3)
                {
                    return;
                }
                string contentType = null;
                int length = 0;
                // Only Content-Type and Content-Length are read, so a chunked body is treated as
                // empty, unlike IIS, which accepts chunked requests.
                for (string line = ReadLine(stream); line.Length > 0; line = ReadLine(stream))
                {
                    string[] header = line.Split(new[] { ':' }, 2);
                    if (header[0].Equals("Content-Type", StringComparison.OrdinalIgnoreCase))
                    {
                        contentType = header[1].Trim();
                    }
                    else if (header[0].Equals("Content-Length", StringComparison.OrdinalIgnoreCase))
                    {
                        length = int.Parse(header[1].Trim());
                    }
                }
                byte[] body = new byte[length];
                for (int read = 0; read < length; )
                {
                    read += stream.Read(body, read, length - read);
                }
                Reply reply = host.Request(request[0], request[1], contentType, body);
                StringBuilder head = new StringBuilder();
                // Every reply closes its connection, so each connection carries one request,
                // unlike IIS, which keeps HTTP/1.1 connections alive.
                head.AppendFormat("HTTP/1.1 {0} {1}\r\nContent-Type: {2}\r\nContent-Length: {3}\r\nConnection: close\r\n", reply.Status, (HttpStatusCode)reply.Status, reply.ContentType, reply.Body.Length);
                if (reply.Location != null)
                {
                    head.AppendFormat("Location: {0}\r\n", reply.Location);
                }
                byte[] bytes = Encoding.ASCII.GetBytes(head.Append("\r\n").ToString());
                stream.Write(bytes, 0, bytes.Length);
                stream.Write(reply.Body, 0, reply.Body.Length);
                stream.Flush();
            }
            catch (IOException)
            {
                // The browser closed the connection.
            }
        }

        private static string ReadLine(Stream stream)
        {
            StringBuilder line = new StringBuilder();
            for (int b = stream.ReadByte(); b != '\n' && b != -1; b = stream.ReadByte())
            {
                line.Append((char)b);
            }
            return line.ToString().TrimEnd('\r');
        }
    }
}
