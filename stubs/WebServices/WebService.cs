// Stand-in for the BRIDATOR web services (HTTPS form POSTs to /<Controller>/<Action>), which can't
// be had here. Serves on 127.0.0.1 port 443 (the client knows no other port) from the users,
// results and tests it is given: User/Login and Logout, Result/QueryIds and Query, Test/Exists and
// Form/Exists. Errors come back as <Error> bodies (Type, Number, Description) with an HTTP error
// status, as the client reads them.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.Text;
using StandIn;

namespace WebServices.StandIn
{
    /// <summary>
    /// Answers form-encoded POSTs from the users, results, tests and forms that the Add methods
    /// fill, reading and writing them all under a lock on the users dictionary. User/Login gives a
    /// matching user a new random code. Every other action first needs a user whose id and code
    /// match the fields and, for a nonzero programid, access to that program. Result/QueryIds
    /// without resultids lists the matching results in ascending id order, and Logout clears the
    /// code. Error 504 comes back with status 500, and any other error with 400.
    /// </summary>
    public class WebService : IDisposable
    {
        private class User
        {
            public long UserId;
            public string Password;
            public string Code;
            public HashSet<long> Programs = new HashSet<long>();
        }

        private class Result
        {
            public long ProgramId;
            public string Xml;
        }

        private readonly Dictionary<string, User> users = new Dictionary<string, User>();
        private readonly SortedDictionary<long, Result> results = new SortedDictionary<long, Result>();
        private readonly HashSet<string> tests = new HashSet<string>();
        private readonly HashSet<string> forms = new HashSet<string>();
        private readonly HttpsServer server;

        public WebService(int port = 443)
        {
            server = new HttpsServer(port, Answer);
        }

        /// <summary>The host name the client logs in to.</summary>
        public string Server { get { return "127.0.0.1"; } }

        public void AddUser(string userName, string password, params long[] programIds)
        {
            lock (users) users[userName] = new User { UserId = users.Count + 1, Password = password, Programs = new HashSet<long>(programIds) };
        }

        public void AddResult(long programId, long resultId, string xml)
        {
            lock (users) results[resultId] = new Result { ProgramId = programId, Xml = xml };
        }

        public void AddTest(long programId, string name) { lock (users) tests.Add(programId + "/" + name); }

        public void AddForm(long programId, string name) { lock (users) forms.Add(programId + "/" + name); }

        private HttpsReply Answer(HttpsRequest request)
        {
            Dictionary<string, string> fields = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string pair in Encoding.UTF8.GetString(request.Body).Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int eq = pair.IndexOf('=');
                if (eq > 0) fields[pair.Substring(0, eq)] = Uri.UnescapeDataString(pair.Substring(eq + 1));
            }
            string action = request.Path.Trim('/');
            lock (users)
            {
                if (action == "User/Login") return Login(fields);

                User user = users.Values.FirstOrDefault(u => u.Code != null && u.UserId.ToString() == Field(fields, "userid") && u.Code == Field(fields, "code"));
                if (user == null) return Error(407, "User", "Not logged in or session expired.");
                long programId;
                long.TryParse(Field(fields, "programid"), out programId);
                if (programId != 0 && !user.Programs.Contains(programId))
                    return Error(407, "User", "No access to program " + programId + ".");

                switch (action)
                {
                    case "User/Logout":
                        user.Code = null;
                        return Reply("<Logout><Status>0</Status></Logout>");
                    case "Result/QueryIds":
                        HashSet<string> wanted = new HashSet<string>(Field(fields, "resultids").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(id => id.Trim()));
                        StringBuilder ids = new StringBuilder("<ResultIds>");
                        foreach (var result in results.Where(r => (programId == 0 || r.Value.ProgramId == programId) && (wanted.Count == 0 || wanted.Contains(r.Key.ToString()))))
                            ids.Append("<ResultId>" + result.Key + "</ResultId>");
                        return Reply(ids.Append("</ResultIds>").ToString());
                    case "Result/Query":
                        long resultId;
                        Result found;
                        if (!long.TryParse(Field(fields, "resultid"), out resultId) || !results.TryGetValue(resultId, out found) || found.ProgramId != programId)
                            return Error(405, "Result", "Result " + Field(fields, "resultid") + " not found in program " + programId + ".");
                        return Reply(found.Xml);
                    case "Test/Exists":
                        return Reply(tests.Contains(programId + "/" + Field(fields, "name")) ? "True" : "False");
                    case "Form/Exists":
                        return Reply(forms.Contains(programId + "/" + Field(fields, "name")) ? "True" : "False");
                    default:
                        return Error(504, "Service", "Unknown service " + action + ".");
                }
            }
        }

        private HttpsReply Login(Dictionary<string, string> fields)
        {
            User user;
            if (!users.TryGetValue(Field(fields, "username"), out user) || user.Password != Field(fields, "password"))
                return Reply("<Login>\n  <Status>2</Status>\n</Login>");
            user.Code = Guid.NewGuid().ToString("N");
            return Reply("<Login>\n  <Status>0</Status>\n  <UserID>" + user.UserId + "</UserID>\n  <Code>" + user.Code + "</Code>\n</Login>");
        }

        private static string Field(Dictionary<string, string> fields, string name)
        {
            string value;
            return fields.TryGetValue(name, out value) ? value : "";
        }

        private static HttpsReply Reply(string body)
        {
            return new HttpsReply { ContentType = "text/xml; charset=utf-8", Body = body };
        }

        private static HttpsReply Error(int number, string type, string description)
        {
            return new HttpsReply
            {
                Status = number == 504 ? 500 : 400,
                ContentType = "text/xml; charset=utf-8",
                Body = "<Error>\n  <Type>" + type + "</Type>\n  <Number>" + number + "</Number>\n  <Description>" + SecurityElement.Escape(description) + "</Description>\n</Error>"
            };
        }

        public void Dispose()
        {
            server.Dispose();
        }
    }
}
