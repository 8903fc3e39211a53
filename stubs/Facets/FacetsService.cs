// Stand-in for the FACETS scoring web service (SOAP 1.2 + WS-Addressing over HTTPS), which can't
// be had here. Answers CalculateStaticScore only: checks the ClientID/Password headers and scores
// the response string, whose entries "DIMENSION=value" (comma-separated) give per dimension a
// Theta equal to the mean of its values.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security;
using System.Text;
using System.Xml;
using StandIn;

namespace Facets.StandIn
{
    /// <summary>
    /// Parses each SOAP 1.2 request body, checks the WS-Addressing action, the ClientID and
    /// Password headers, the TestCode and the CANDIDATE_ID parameter in the embedded CandidateXML,
    /// then records that candidate and answers with a SCORES parameterConfig built by Score; a
    /// failed check gives a Sender fault with status 500 whose RelatesTo echoes the request's
    /// MessageID. Score groups entries by trimmed dimension name and averages their values, so
    /// "A=1,A=3,B=2" gives Theta 2 for A and 2 for B; an entry without "=" or with a non-number
    /// value throws, which HttpsServer turns into status 500 with the exception's message.
    /// </summary>
    public class FacetsService : IDisposable
    {
        private const string SoapNs = "http://www.w3.org/2003/05/soap-envelope";
        private const string AddressingNs = "http://www.w3.org/2005/08/addressing";
        private const string ServiceNs = "https://facets.example/";
        private readonly string clientId;
        private readonly string password;
        private readonly HttpsServer server;

        public FacetsService(string clientId, string password)
        {
            this.clientId = clientId;
            this.password = password;
            server = new HttpsServer(0, Answer);
        }

        /// <summary>The service's base address; the client appends "/Test".</summary>
        public string EndPointUri { get { return "https://127.0.0.1:" + server.Port + "/Service/FACETS.svc"; } }

        /// <summary>The candidate ID of the last call scored.</summary>
        public string CandidateId { get; private set; }

        private HttpsReply Answer(HttpsRequest request)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(Encoding.UTF8.GetString(request.Body));
            XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("s", SoapNs);
            ns.AddNamespace("a", AddressingNs);
            ns.AddNamespace("f", ServiceNs);
            string messageId = Text(doc, ns, "/s:Envelope/s:Header/a:MessageID");
            string action = Text(doc, ns, "/s:Envelope/s:Header/a:Action");
            if (action != ServiceNs + "IFacetsService/CalculateStaticScore")
                return Fault(messageId, "Unknown action " + action);
            if (Text(doc, ns, "/s:Envelope/s:Header/ClientID") != clientId || Text(doc, ns, "/s:Envelope/s:Header/Password") != password)
                return Fault(messageId, "Client not authorised");
            XmlNode call = doc.SelectSingleNode("/s:Envelope/s:Body/f:CalculateStaticScore", ns);
            if (call == null || string.IsNullOrEmpty(Text(call, ns, "f:TestCode")))
                return Fault(messageId, "TestCode missing");
            XmlDocument candidate = new XmlDocument();
            candidate.LoadXml(Text(call, ns, "f:CandidateXML"));
            XmlNode candidateId = candidate.SelectSingleNode("//*[local-name()='parameter' and @name='CANDIDATE_ID']/@value");
            if (candidateId == null)
                return Fault(messageId, "CANDIDATE_ID missing");
            CandidateId = candidateId.Value;

            string result = Score(Text(call, ns, "f:ResponseString"));
            string body = "<CalculateStaticScoreResponse xmlns=\"" + ServiceNs + "\"><CalculateStaticScoreResult>" +
                SecurityElement.Escape(result) + "</CalculateStaticScoreResult></CalculateStaticScoreResponse>";
            return Envelope(ServiceNs + "IFacetsService/CalculateStaticScoreResponse", messageId, body, 200);
        }

        private static string Score(string responseString)
        {
            StringBuilder result = new StringBuilder("<parameterConfig name=\"SCORES\" xmlns=\"https://facets.example/schema/parameterConfig/\">");
            var dimensions = (responseString ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(entry => entry.Split('='))
                .GroupBy(pair => pair[0].Trim(), pair => double.Parse(pair[1], CultureInfo.InvariantCulture));
            foreach (var dimension in dimensions)
            {
                result.Append("<parameterGroup name=\"DIMENSION\" value=\"" + SecurityElement.Escape(dimension.Key) + "\">");
                result.Append("<parameterGroup name=\"SCORENAME\" value=\"Theta\"><parameter name=\"SCOREVAL\">");
                result.Append(dimension.Average().ToString(CultureInfo.InvariantCulture));
                result.Append("</parameter></parameterGroup></parameterGroup>");
            }
            return result.Append("</parameterConfig>").ToString();
        }

        private static string Text(XmlNode node, XmlNamespaceManager ns, string xpath)
        {
            XmlNode found = node.SelectSingleNode(xpath, ns);
            return found == null ? null : found.InnerText;
        }

        private static HttpsReply Fault(string messageId, string reason)
        {
            string body = "<s:Fault><s:Code><s:Value>s:Sender</s:Value></s:Code><s:Reason><s:Text xml:lang=\"en-US\">" +
                SecurityElement.Escape(reason) + "</s:Text></s:Reason></s:Fault>";
            return Envelope("http://www.w3.org/2005/08/addressing/soap/fault", messageId, body, 500);
        }

        private static HttpsReply Envelope(string action, string relatesTo, string body, int status)
        {
            string xml = "<s:Envelope xmlns:s=\"" + SoapNs + "\" xmlns:a=\"" + AddressingNs + "\"><s:Header>" +
                "<a:Action s:mustUnderstand=\"1\">" + action + "</a:Action>" +
                (relatesTo == null ? "" : "<a:RelatesTo>" + SecurityElement.Escape(relatesTo) + "</a:RelatesTo>") +
                "</s:Header><s:Body>" + body + "</s:Body></s:Envelope>";
            return new HttpsReply { Status = status, ContentType = "application/soap+xml; charset=utf-8", Body = xml };
        }

        public void Dispose()
        {
            server.Dispose();
        }
    }
}
