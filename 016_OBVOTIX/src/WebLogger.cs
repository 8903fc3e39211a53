/*
 * Posts each queued JSON message to a configured URL from the ThreadedLogger worker, and defines
 * the two payload shapes that Logging serializes. A message is retried for a bounded time and then
 * dropped; a 404 stops all further sending until WebPath is assigned a non-empty value again. With
 * an empty path the logger stays disabled, so messages leave the queue without any request.
 */
using System;
using System.Text;
using System.IO;
using System.Threading;
using System.Net;
using System.Diagnostics;
using Newtonsoft.Json;
using System.Xml.Serialization;

namespace OBVOTIX
{
    /// <summary>
    /// Payload of the exam-start record; its property names as written become the JSON keys.
    /// </summary>
    class WebStartData
    {
        public Int64 examSessionId { get; set; }
        public string candidateId { get; set; }
        public string container { get; set; }
        public string form { get; set; }
        public string language { get; set; }
        public string scope { get; set; }
        public string type { get; set; }
        public string data { get; set; }
    }
    class WebData
    {
        public Int64 examSessionId { get; set; }
        public string scope { get; set; }
        public string type { get; set; }
        public string data { get; set; }
    }

    public class WebLogger : ThreadedLogger
    {
        private string _webPath = string.Empty;
        private bool _webPathValid = true;
        public WebLogger(string webPath)
        {
            WebPath = webPath;
        }
        internal string WebPath
        {
            get { return _webPath; }
            // Validity depends only on the value being non-empty; a malformed URL shows up only
            // when Uri construction throws during a send, which the generic catch then retries.
            set
            {
                _webPath = value;
                if (!string.IsNullOrEmpty(_webPath))
                    _webPathValid = true;
                else _webPathValid = false;
            }
        }
        protected override void AsyncLogMessage(string message)
        {
            var sw = new Stopwatch();
            var messageSent = false;
            if (_webPathValid)
            {
                sw.Start();
                // The deadline is checked after each attempt, and one attempt can block for the
                // 1000 ms timeout, so a single message may take well over 500 ms and delay every
                // message queued behind it.
                do
                {
                    try
                    {
                        HttpWebRequest req = (HttpWebRequest)WebRequest.Create(new Uri(_webPath));
                        req.Accept = "application/json";
                        req.ContentType = "application/json";
                        req.Method = "POST";
                        req.Timeout = 1000;
                        // The body is UTF-8, the JSON default, so the content type names no
                        // charset.
                        byte[] arr = Encoding.UTF8.GetBytes(message);
                        using (Stream stream = req.GetRequestStream())
                        {
                            stream.Write(arr, 0, arr.Length);
                        }

                        using (HttpWebResponse resp = (HttpWebResponse)req.GetResponse())
                        {
                            using (Stream stream = resp.GetResponseStream())
                            {
                                using (StreamReader sr = new StreamReader(stream))
                                {
                                    // The body is read and discarded; reaching this point is what
                                    // counts as sent.
                                    sr.ReadToEnd();
                                    messageSent = true;
                                }
                            }
                        }
                    }
                    catch (WebException webex)
                    {
                        var resp = (HttpWebResponse)webex.Response;
                        // A 404 counts as sent so the loop ends, and marks the path invalid for
                        // later messages; other HTTP errors retry at once, without the 10 ms pause
                        // the generic catch uses.
                        if (resp != null && resp.StatusCode == HttpStatusCode.NotFound)
                        {
                            messageSent = true;
                            _webPathValid = false;
                        }
                        if (resp != null)
                            resp.Close();
                    }
                    catch (Exception)
                    {
                        Thread.Sleep(10);
                    }
                }
                while (!messageSent && sw.ElapsedMilliseconds < 500);
                sw.Stop();
            }
        }
    }
}
