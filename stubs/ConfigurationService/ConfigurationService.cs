// Stand-in for the secure-browser configuration service that BRIDATOR.SecurityConfiguration asks
// for its lock-down settings (GET .../GetConfiguration.aspx?AgentIdentifier=...&sc=<sha1>), which
// can't be had here. Over HTTPS on 127.0.0.1 (stubs/Facets/HttpsServer.cs) it checks the request's
// sc signature, then answers with the configuration XML it holds (Configuration.xml beside this
// file unless another is given) and its X-ITS-Hash header; a request signed wrongly gets 400.
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using StandIn;

namespace ConfigurationService.StandIn
{
    public class ConfigurationWebService : IDisposable
    {
        private readonly HttpsServer _server;
        private readonly string _configuration;
        private readonly string _salt;

        /// <summary>
        /// Serves on port (0: any free port). salt is the secret the client and the service share
        /// to sign requests and answers.
        /// </summary>
        public ConfigurationWebService(int port, string salt, string configuration = null)
        {
            _salt = salt;
            _configuration = configuration ?? ReadHeldConfiguration();
            _server = new HttpsServer(port, Answer);
        }

        public int Port { get { return _server.Port; } }

        /// <summary>The base address to configure the client with.</summary>
        public string Url { get { return "https://127.0.0.1:" + Port + "/sbrowser/ws/GetConfiguration.aspx"; } }

        private HttpsReply Answer(HttpsRequest request)
        {
            string[] pathAndQuery = request.Path.Split(new[] { '?' }, 2);
            if (!pathAndQuery[0].EndsWith("/GetConfiguration.aspx", StringComparison.OrdinalIgnoreCase))
                return new HttpsReply { Status = 404, Body = "Not found" };

            string[] parameters = (pathAndQuery.Length > 1 ? pathAndQuery[1] : string.Empty).Split('&');
            string signature = parameters.Where(p => p.StartsWith("sc=", StringComparison.OrdinalIgnoreCase)).Select(p => p.Substring(3)).FirstOrDefault();
            string signed = string.Join("&", parameters.Where(p => !p.StartsWith("sc=", StringComparison.OrdinalIgnoreCase)));
            if (signature == null || !string.Equals(signature, Sha1Hex(UrlEncode(signed) + _salt), StringComparison.OrdinalIgnoreCase))
                return new HttpsReply { Status = 400, Body = "Bad request" };

            // HttpsReply has no header list: the hash header rides after the content type's line.
            string hash = Sha1Hex(Convert.ToBase64String(Encoding.UTF8.GetBytes(_configuration)) + _salt);
            return new HttpsReply { ContentType = "text/xml; charset=utf-8\r\nX-ITS-Hash: " + hash, Body = _configuration };
        }

        /// <summary>Upper-case percent escapes, as the client signs its query.</summary>
        private static string UrlEncode(string text)
        {
            return Regex.Replace(HttpUtility.UrlEncode(text), "%[a-f0-9]{2}", m => m.Value.ToUpperInvariant());
        }

        private static string Sha1Hex(string text)
        {
            using (SHA1 sha1 = SHA1.Create())
            {
                return BitConverter.ToString(sha1.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", string.Empty).ToLowerInvariant();
            }
        }

        private static string ReadHeldConfiguration()
        {
            using (Stream stream = typeof(ConfigurationWebService).Assembly.GetManifestResourceStream("Configuration.xml"))
            using (StreamReader reader = new StreamReader(stream, Encoding.UTF8))
            {
                return reader.ReadToEnd();
            }
        }

        public void Dispose()
        {
            _server.Dispose();
        }
    }
}
