/*
 * Sends a test response to a remote scoring service over a transport-secured WS-HTTP channel and
 * reduces the XML reply to semicolon-separated dimension,theta pairs. Each call builds its own
 * binding, factory and channel, attaches the stored credentials as SOAP headers, and closes or
 * aborts them before parsing.
 */
using System;
using System.Linq;
using System.Text;

namespace FACETS
{
    using System;
    using System.Net;
    using System.Xml;
    using FACETS.WebService;
    using System.ServiceModel;
    using System.Net.Security;
    using System.Security.Cryptography.X509Certificates;
    using System.ServiceModel.Channels;

    public class FACETSWrapper
    {
        /// <summary>
        /// Initial values are replaced by the constructor, which assigns all three fields.
        /// </summary>
        String endPointUri = "https://facets-stage.example/Service/FACETS.svc";
        String clientId = "CLIENT_ID_PLACEHOLDER";
        String password = "PASSWORD_PLACEHOLDER";
        
        /// <summary>
        /// Initializes a new instance of the <see cref="FACETSWrapper"/> class.
        /// </summary>
        /// <param name="EndPointUri">The endpoint URI given by the FACETS service.</param>
        /// <param name="ClientId">The CLIENT_ID given by the FACETS service.</param>
        /// <param name="Password">The Password given by the FACETS service.</param>
        public FACETSWrapper(String EndPointUri, String ClientId, String Password)
        {
            this.endPointUri = EndPointUri;
            this.clientId = ClientId;
            this.password = Password;
        }

        /// <summary>
        /// Calculates the static score.
        /// </summary>
        /// <param name="testCode">The test code.</param>
        /// <param name="locale">The locale.</param>
        /// <param name="programCandidateId">The program candidate identifier.</param>
        /// <param name="responseText">The response text.</param>
        /// <returns></returns>
        public String CalculateStaticScore(String testCode, String locale, String programCandidateId, String responseText)
        {
            // The locale argument is overwritten, so every request is sent as en-US whatever the
            // caller passes.
            locale = "en-US";

            System.Text.StringBuilder scores = new System.Text.StringBuilder();

            // This initial value is never sent; the variable is reused to hold the service reply.
            string sScoreConfig = "<parameterConfig name=\"SCORES\" value=\"ALLSCR\" xmlns=\"https://facets.example/schema/parameterConfig/\" />";
            // The candidate ID is passed through SecurityElement.Escape before being placed in the
            // attribute value, so characters with special meaning in XML are escaped.
            string sCandidateConfig = "<parameterConfig name=\"CANDIDATE_INFO\" xmlns=\"https://facets.example/schema/parameterConfig/\"><parameter name=\"CANDIDATE_ID\" value=\"" + System.Security.SecurityElement.Escape(programCandidateId) + "\"/></parameterConfig>";

            string tapasBindingName = "Test";
            System.ServiceModel.WSHttpBinding wsHttpBinding = new System.ServiceModel.WSHttpBinding();
            wsHttpBinding.Name = tapasBindingName;
            wsHttpBinding.Security.Mode = System.ServiceModel.SecurityMode.Transport;

            System.ServiceModel.EndpointAddress endpointAddress = new System.ServiceModel.EndpointAddress(this.endPointUri + "/" + tapasBindingName);
            System.ServiceModel.ChannelFactory<IFacetsService> facetsServiceFactory = new System.ServiceModel.ChannelFactory<IFacetsService>(wsHttpBinding, endpointAddress);
            facetsServiceFactory.Endpoint.Address = endpointAddress;
            facetsServiceFactory.Endpoint.Binding = wsHttpBinding;

            IFacetsService client = facetsServiceFactory.CreateChannel();
            try
            {
                ((IClientChannel)client).Open();


                // Headers added here apply only to calls made within this scope, so the service
                // call must stay inside it.
                using (new OperationContextScope((IContextChannel)client))
                {
                    OperationContext.Current.OutgoingMessageHeaders.Add(MessageHeader.CreateHeader("ClientID", "", this.clientId));
                    OperationContext.Current.OutgoingMessageHeaders.Add(MessageHeader.CreateHeader("Password", "", this.password));
                    // Replaces a static, process-wide callback that accepts certificates only when
                    // there are no SSL policy errors; it affects every HTTPS connection in the
                    // process.
                    ServicePointManager.ServerCertificateValidationCallback = (sender, certificate, chain, sslPolicyErrors) => sslPolicyErrors == SslPolicyErrors.None;
                    sScoreConfig = client.CalculateStaticScore(testCode, locale, sCandidateConfig, responseText);
                }
                ((IClientChannel)client).Close();
                facetsServiceFactory.Close();
            }
            catch
            {
                ((IClientChannel)client).Abort();
                facetsServiceFactory.Abort();
                throw;
            }

            XmlDocument doc = new XmlDocument();

            // Throws XmlException if the reply is not well-formed XML.
            doc.LoadXml(sScoreConfig);

            // local-name() matches elements whatever their namespace; only direct children of the
            // root named DIMENSION are visited.
            XmlNodeList nSals = doc.DocumentElement.SelectNodes("*[local-name()='parameterGroup' and @name='DIMENSION']");
            foreach (XmlElement nSal in nSals)
            {
                XmlElement nScore = (XmlElement)nSal.SelectSingleNode("*[local-name()='parameterGroup' and @name='SCORENAME' and @value='Theta']/*[local-name()='parameter' and @name='SCOREVAL']");
                // Dimensions without a Theta SCOREVAL are skipped silently.
                if (nScore != null)
                {
                    // E.g. dimensions A (0.5) and B (-1.2) give "A,0.5;B,-1.2"; with no matches
                    // the result is empty.
                    if (scores.Length > 0) scores.Append(";");
                    scores.Append(nSal.GetAttribute("value"));
                    scores.Append(",");
                    scores.Append(nScore.InnerText);
                }
            }

            return scores.ToString();

        }
    }
}
