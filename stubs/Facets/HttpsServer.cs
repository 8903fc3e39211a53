// Stand-in plumbing: a small HTTPS/1.1 server on 127.0.0.1 for the stand-ins of outside web
// services (FACETS scoring, BRIDATOR web services). One request per connection.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace StandIn
{
    /// <summary>
    /// HttpsServer loads the certificate embedded as StandIn.pfx, writes it as PEM to Mono's user
    /// trust store unless the same text is already there, then starts listening and accepts on a
    /// background thread, serving each connection on its own background thread. Serve does the TLS
    /// 1.1 or 1.2 handshake, lets Read parse one request into an HttpsRequest, passes it to the
    /// handler and writes back the HttpsReply with Content-Length and Connection: close. A handler
    /// exception becomes status 500 with its message; any other failure drops the connection
    /// unanswered. Header lines split at their first colon, and the body is read only as far as
    /// Content-Length says.
    /// </summary>
    public class HttpsRequest
    {
        public string Method;
        public string Path;
        public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public byte[] Body;
    }

    public class HttpsReply
    {
        public int Status = 200;
        public string ContentType = "text/plain; charset=utf-8";
        public string Body = "";
    }

    public class HttpsServer : IDisposable
    {
        private readonly TcpListener listener;
        private readonly X509Certificate2 certificate;
        private readonly Func<HttpsRequest, HttpsReply> handler;
        private volatile bool stopped;

        /// <summary>
        /// Listens on 127.0.0.1 at port (0: any free port) and answers each request with handler.
        /// Its certificate (for 127.0.0.1 and localhost only) is put in Mono's trusted roots and left
        /// there (stand-ins in parallel test runs share it), so that clients validate the
        /// connection as they would a real service's.
        /// </summary>
        public HttpsServer(int port, Func<HttpsRequest, HttpsReply> handler)
        {
            using (Stream pfx = typeof(HttpsServer).Assembly.GetManifestResourceStream("StandIn.pfx"))
            {
                byte[] data = new byte[pfx.Length];
                pfx.Read(data, 0, data.Length);
                certificate = new X509Certificate2(data, "", X509KeyStorageFlags.Exportable);
            }
            string pem = "-----BEGIN CERTIFICATE-----\n" +
                Convert.ToBase64String(certificate.RawData, Base64FormattingOptions.InsertLineBreaks) + "\n-----END CERTIFICATE-----\n";
            Directory.CreateDirectory(Path.GetDirectoryName(TrustFile));
            if (!File.Exists(TrustFile) || File.ReadAllText(TrustFile) != pem)
            {
                // Written aside and renamed into place, so a client never reads it half-written.
                string written = TrustFile + "." + Guid.NewGuid().ToString("N");
                File.WriteAllText(written, pem);
                if (File.Exists(TrustFile)) File.Replace(written, TrustFile, null);
                else try { File.Move(written, TrustFile); } catch (IOException) { File.Delete(written); }
            }
            this.handler = handler;
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public int Port { get; private set; }

        /// <summary>
        /// Mono's user store of trusted roots (the one cert-sync --user fills), where each PEM file
        /// is named by OpenSSL's subject hash: 88d0bdcb is that of StandIn.pfx's certificate.
        /// </summary>
        private static string TrustFile
        {
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "new-certs", "Trust", "88d0bdcb.0"); }
        }

        private void Accept()
        {
            while (!stopped)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (SslStream ssl = new SslStream(client.GetStream()))
            {
                try
                {
                    ssl.AuthenticateAsServer(certificate, false, SslProtocols.Tls12 | SslProtocols.Tls11, false);
                    HttpsRequest request = Read(ssl);
                    HttpsReply reply;
                    try { reply = handler(request); }
                    catch (Exception e) { reply = new HttpsReply { Status = 500, Body = e.Message }; }
                    byte[] body = Encoding.UTF8.GetBytes(reply.Body);
                    string head = "HTTP/1.1 " + reply.Status + " " + (reply.Status == 200 ? "OK" : "Error") + "\r\nContent-Type: " + reply.ContentType +
                        "\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n";
                    byte[] headBytes = Encoding.ASCII.GetBytes(head);
                    ssl.Write(headBytes, 0, headBytes.Length);
                    ssl.Write(body, 0, body.Length);
                    ssl.Flush();
                }
                catch (Exception) { }
            }
        }

        private static HttpsRequest Read(Stream stream)
        {
            HttpsRequest request = new HttpsRequest();
            string line = ReadLine(stream);
            string[] parts = line.Split(' ');
            request.Method = parts[0];
            request.Path = parts.Length > 1 ? parts[1] : "/";
            while ((line = ReadLine(stream)).Length > 0)
            {
                int colon = line.IndexOf(':');
                if (colon > 0) request.Headers[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
            }
            string length;
            request.Body = new byte[request.Headers.TryGetValue("Content-Length", out length) ? int.Parse(length) : 0];
            if (request.Headers.TryGetValue("Expect", out length) && length.StartsWith("100", StringComparison.Ordinal))
            {
                byte[] go = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue\r\n\r\n");
                stream.Write(go, 0, go.Length);
            }
            int read = 0;
            while (read < request.Body.Length)
            {
                int n = stream.Read(request.Body, read, request.Body.Length - read);
                if (n <= 0) break;
                read += n;
            }
            return request;
        }

        private static string ReadLine(Stream stream)
        {
            StringBuilder line = new StringBuilder();
            int b;
            while ((b = stream.ReadByte()) >= 0 && b != '\n')
            {
                if (b != '\r') line.Append((char)b);
            }
            return line.ToString();
        }

        public void Dispose()
        {
            stopped = true;
            listener.Stop();
        }
    }
}
