// Stand-in for the exam console, the server that commands OBVOTIX.Driver.exe (it can't be had
// here). It listens on 127.0.0.1 and answers the driver's calls to
// /v1/Driver/OBVOTIX.Driver.exe/<job> with the next job in the NextDriverFunction header and its
// input as the JSON body, walking the driver through one exam: Init, HealthCheck, ExamsAvailable,
// StartExam (the sample exam of its Exam folder), the results, the result file, the driver log,
// the clean-up and Close. It prints every body it receives and keeps a copy of the result file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Ionic.Zip;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace OBVOTIX.ConsoleStandIn
{
    public class ConsoleServer : IDisposable
    {
        public const string DriverPath = "/v1/Driver/OBVOTIX.Driver.exe/";
        private readonly HttpListener listener = new HttpListener();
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
        /// <summary>The copy of the result file the driver reported, once it has.</summary>
        public string ResultFileCopy { get; private set; }

        public ConsoleServer(int port, string examFolder, string receivedFolder, long candidateExamId, TextWriter output)
        {
            Url = string.Format("http://127.0.0.1:{0}/", port);
            this.examFolder = Path.GetFullPath(examFolder);
            this.receivedFolder = receivedFolder;
            this.candidateExamId = candidateExamId;
            this.output = output;
            listener.Prefixes.Add(Url);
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
            while (listener.IsListening)
            {
                HttpListenerContext context = listener.GetContext();
                if (Answer(context) == "Close")
                    listener.Stop();
            }
        }

        private string Answer(HttpListenerContext context)
        {
            string path = context.Request.Url.AbsolutePath;
            string job = path.StartsWith(DriverPath, StringComparison.OrdinalIgnoreCase) ? path.Substring(DriverPath.Length) : path;
            string body;
            using (StreamReader reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                body = reader.ReadToEnd();
            JToken received = string.IsNullOrEmpty(body) ? JValue.CreateNull() : JToken.Parse(body);
            if (context.Request.HttpMethod == "POST")
            {
                Received.Add(new KeyValuePair<string, JToken>(job, received));
                output.WriteLine("<< {0}{1}", job, context.Request.Headers["Error"] != null ? " (Error: " + context.Request.Headers["Error"] + ")" : "");
                output.WriteLine(received.ToString(Formatting.Indented));
            }

            string next;
            object input = null;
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
                    next = "GetResultBinFile";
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
                case "restart":
                    next = "Ping";
                    break;
                default:
                    next = "Close";
                    break;
            }
            output.WriteLine(">> {0}", next);
            context.Response.AddHeader("NextDriverFunction", next);
            byte[] answer = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(input));
            context.Response.ContentType = "application/json";
            context.Response.OutputStream.Write(answer, 0, answer.Length);
            context.Response.Close();
            return next;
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
            if (listener.IsListening)
                listener.Stop();
            listener.Close();
        }
    }
}
