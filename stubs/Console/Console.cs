// Stand-in for the exam console, the server that commands OBVOTIX.Driver.exe (it can't be had
// here). It listens on 127.0.0.1 (plain HTTP/1.1 over TCP, which takes the driver's multi-line
// Error header as folded lines) and answers the driver's calls to
// /v1/Driver/OBVOTIX.Driver.exe/<job> with the next job in the NextDriverFunction header and its
// input as the JSON body, walking the driver through one exam: Init, HealthCheck, ExamsAvailable,
// StartExam (the sample exam of its Exam folder), the results (scored as they stand if the exam
// was left incomplete), the result file, the driver log,
// the clean-up and Close. It prints every body it receives and keeps a copy of the result file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Ionic.Zip;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace OBVOTIX.ConsoleStandIn
{
    public class ConsoleServer : IDisposable
    {
        public const string DriverPath = "/v1/Driver/OBVOTIX.Driver.exe/";
        private readonly TcpListener listener;
        private bool closed;
        private bool rescored;
        private readonly string examFolder;
        private readonly string receivedFolder;
        private readonly long candidateExamId;
        private readonly TextWriter output;

        /// <summary>Every body the driver posted, in order, with the job it came from.</summary>
        public List<KeyValuePair<string, JToken>> Received { get; } = new List<KeyValuePair<string, JToken>>();
        public string Url { get; }
        /// <summary>
        /// What the console answers the driver's next pings with, in order, as a proctor commands
        /// it (PauseExam; ResumeExam with the seconds to add; ShutdownExam); Ping once none is left.
        /// </summary>
        public System.Collections.Concurrent.ConcurrentQueue<KeyValuePair<string, object>> PingAnswers { get; } = new System.Collections.Concurrent.ConcurrentQueue<KeyValuePair<string, object>>();
        private bool restarting;
        /// <summary>The copy of the result file the driver reported, once it has.</summary>
        public string ResultFileCopy { get; private set; }

        public ConsoleServer(int port, string examFolder, string receivedFolder, long candidateExamId, TextWriter output)
        {
            Url = string.Format("http://127.0.0.1:{0}/", port);
            this.examFolder = Path.GetFullPath(examFolder);
            this.receivedFolder = receivedFolder;
            this.candidateExamId = candidateExamId;
            this.output = output;
            listener = new TcpListener(IPAddress.Loopback, port);
        }

        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8765;
            string baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
            using (ConsoleServer server = new ConsoleServer(port, Path.Combine(baseDirectory, "Exam"), Path.Combine(baseDirectory, "received"), DateTime.UtcNow.Ticks / TimeSpan.TicksPerSecond % 1000000000, Console.Out))
            {
                Console.WriteLine("Console stand-in listening on " + server.Url);
                server.Run();
            }
        }

        /// <summary>Answers the driver until it has been told to close.</summary>
        public void Run()
        {
            listener.Start();
            while (!closed)
            {
                using (TcpClient client = listener.AcceptTcpClient())
                using (NetworkStream stream = client.GetStream())
                    closed = Answer(stream) == "Close";
            }
            listener.Stop();
        }

        private static string ReadLine(Stream stream)
        {
            StringBuilder line = new StringBuilder();
            int b;
            while ((b = stream.ReadByte()) >= 0 && b != '\n')
                if (b != '\r')
                    line.Append((char)b);
            return line.ToString();
        }

        private string Answer(NetworkStream stream)
        {
            string[] requestLine = ReadLine(stream).Split(' ');
            Dictionary<string, string> headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string name = null;
            for (string line = ReadLine(stream); line.Length > 0; line = ReadLine(stream))
            {
                if ((line[0] == ' ' || line[0] == '\t') && name != null)
                    headers[name] += "\n" + line;
                else if (line.IndexOf(':') > 0)
                {
                    name = line.Substring(0, line.IndexOf(':'));
                    headers[name] = line.Substring(name.Length + 1).Trim();
                }
            }
            string value;
            if (headers.TryGetValue("Expect", out value) && value.Equals("100-continue", StringComparison.OrdinalIgnoreCase))
                Write(stream, "HTTP/1.1 100 Continue\r\n\r\n");
            byte[] content = new byte[headers.TryGetValue("Content-Length", out value) ? int.Parse(value) : 0];
            for (int read = 0, n; read < content.Length && (n = stream.Read(content, read, content.Length - read)) > 0; read += n) { }

            string path = new Uri(new Uri(Url), requestLine[1]).AbsolutePath;
            string job = path.StartsWith(DriverPath, StringComparison.OrdinalIgnoreCase) ? path.Substring(DriverPath.Length) : path;
            string body = Encoding.UTF8.GetString(content);
            JToken received = string.IsNullOrEmpty(body) ? JValue.CreateNull() : JToken.Parse(body);
            if (requestLine[0] == "POST")
            {
                Received.Add(new KeyValuePair<string, JToken>(job, received));
                output.WriteLine("<< {0}{1}", job, headers.TryGetValue("Error", out value) ? " (Error: " + value + ")" : "");
                output.WriteLine(received.ToString(Formatting.Indented));
            }
            string next;
            object input = null;
            if (restarting && job.Equals("CurrentExam/Results", StringComparison.OrdinalIgnoreCase))
            {
                // Asked to restart the driver, the console starts the same exam again once its
                // window has ended, as a new driver would be told to.
                restarting = false;
                job = "examsavailable";
            }
            switch (job.ToLowerInvariant())
            {
                case "init":
                    next = "HealthCheck";
                    break;
                case "healthcheck":
                    next = "ExamsAvailable";
                    input = new { Exams = new[] { Path.Combine(examFolder, "exam.json") } };
                    break;
                case "examsavailable":
                    next = "StartExam";
                    input = StartData();
                    break;
                case "currentexam/results":
                    // An exam left incomplete ("Pause") is scored as it stands (GetResults).
                    next = (bool)received["CompletedSuccessfully"] || rescored ? "GetResultBinFile" : "GetResults";
                    rescored = next == "GetResults";
                    input = new { CandidateExamID = candidateExamId };
                    break;
                case "currentexam/resultbinfile":
                    ReceiveResultFile((string)received["ResultObj"]);
                    next = "GetDriverLog";
                    input = new { CandidateExamID = candidateExamId };
                    break;
                case "driverlog":
                    next = "CleanupExam";
                    input = new { CandidateExamID = candidateExamId };
                    break;
                case "ping":
                    KeyValuePair<string, object> command;
                    next = PingAnswers.TryDequeue(out command) ? command.Key : "Ping";
                    input = command.Value;
                    break;
                case "currentexam/pause":
                case "currentexam/resume":
                case "currentexam/shutdown":
                    next = "Ping";
                    break;
                case "restart":
                    restarting = true;
                    next = "Ping";
                    break;
                default:
                    next = "Close";
                    break;
            }
            output.WriteLine(">> {0}", next);
            byte[] answer = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(input));
            Write(stream, string.Format("HTTP/1.1 200 OK\r\nNextDriverFunction: {0}\r\nContent-Type: application/json\r\nContent-Length: {1}\r\nConnection: close\r\n\r\n", next, answer.Length));
            stream.Write(answer, 0, answer.Length);
            return next;
        }

        private static void Write(Stream stream, string text)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }

        /// <summary>The sample exam: its exam.json with the content path and this exam's id and times.</summary>
        private JObject StartData()
        {
            JObject startData = JObject.Parse(File.ReadAllText(Path.Combine(examFolder, "exam.json")));
            startData["CandidateExamID"] = candidateExamId;
            startData["ExamContentPath"] = Path.Combine(examFolder, (string)startData["ExamContentPath"]);
            startData["ExamDateTime"] = DateTime.UtcNow;
            return startData;
        }

        /// <summary>Keeps a copy of the encrypted result file and prints what it holds.</summary>
        private void ReceiveResultFile(string resultFile)
        {
            if (string.IsNullOrEmpty(resultFile) || !File.Exists(resultFile))
            {
                output.WriteLine("No result file received.");
                return;
            }
            Directory.CreateDirectory(receivedFolder);
            ResultFileCopy = Path.Combine(receivedFolder, Path.GetFileName(resultFile));
            File.Copy(resultFile, ResultFileCopy, true);
            output.WriteLine("Result file {0} ({1} bytes), kept as {2}:", resultFile, new FileInfo(ResultFileCopy).Length, ResultFileCopy);
            using (ZipFile zip = ZipFile.Read(ResultFileCopy))
                foreach (ZipEntry entry in zip)
                    output.WriteLine("  {0} ({1} bytes, {2})", entry.FileName, entry.UncompressedSize, entry.Encryption);
        }

        public void Dispose()
        {
            listener.Stop();
        }
    }
}
