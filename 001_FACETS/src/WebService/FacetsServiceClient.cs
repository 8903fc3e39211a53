namespace FACETS.WebService {
    using System.Diagnostics;
    using System.ComponentModel;
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class FacetsServiceClient : System.ServiceModel.ClientBase<IFacetsService>, IFacetsService {
        public FacetsServiceClient() {
        }
        
        public FacetsServiceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public FacetsServiceClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public FacetsServiceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public FacetsServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public string InitiateTestSession(string TestCode, string Locale, string CandidateXML) {
            return base.Channel.InitiateTestSession(TestCode, Locale, CandidateXML);
        }
        
        public System.Threading.Tasks.Task<string> InitiateTestSessionAsync(string TestCode, string Locale, string CandidateXML) {
            return base.Channel.InitiateTestSessionAsync(TestCode, Locale, CandidateXML);
        }
        
        public string GetNextStatements(string SessionID, int StepNumber, string StatementChoiceID, double ElapsedTime) {
            return base.Channel.GetNextStatements(SessionID, StepNumber, StatementChoiceID, ElapsedTime);
        }
        
        public System.Threading.Tasks.Task<string> GetNextStatementsAsync(string SessionID, int StepNumber, string StatementChoiceID, double ElapsedTime) {
            return base.Channel.GetNextStatementsAsync(SessionID, StepNumber, StatementChoiceID, ElapsedTime);
        }
        
        public string TerminateTestSession(string SessionID, string ReasonCode) {
            return base.Channel.TerminateTestSession(SessionID, ReasonCode);
        }
        
        public System.Threading.Tasks.Task<string> TerminateTestSessionAsync(string SessionID, string ReasonCode) {
            return base.Channel.TerminateTestSessionAsync(SessionID, ReasonCode);
        }
        
        public string GetScore(string SessionID, string ScoreTypeCode, string Locale) {
            return base.Channel.GetScore(SessionID, ScoreTypeCode, Locale);
        }
        
        public System.Threading.Tasks.Task<string> GetScoreAsync(string SessionID, string ScoreTypeCode, string Locale) {
            return base.Channel.GetScoreAsync(SessionID, ScoreTypeCode, Locale);
        }
        
        public string InitiateWebSession(string TestCode, string Locale, string CandidateXML) {
            return base.Channel.InitiateWebSession(TestCode, Locale, CandidateXML);
        }
        
        public System.Threading.Tasks.Task<string> InitiateWebSessionAsync(string TestCode, string Locale, string CandidateXML) {
            return base.Channel.InitiateWebSessionAsync(TestCode, Locale, CandidateXML);
        }
        
        public string GetInitialStatements(string SessionId, string SSOTokenId) {
            return base.Channel.GetInitialStatements(SessionId, SSOTokenId);
        }
        
        public System.Threading.Tasks.Task<string> GetInitialStatementsAsync(string SessionId, string SSOTokenId) {
            return base.Channel.GetInitialStatementsAsync(SessionId, SSOTokenId);
        }
        
        public string ResumeWebSession(string SessionID) {
            return base.Channel.ResumeWebSession(SessionID);
        }
        
        public System.Threading.Tasks.Task<string> ResumeWebSessionAsync(string SessionID) {
            return base.Channel.ResumeWebSessionAsync(SessionID);
        }
        
        public string ResumeTestSession(string SessionID) {
            return base.Channel.ResumeTestSession(SessionID);
        }
        
        public System.Threading.Tasks.Task<string> ResumeTestSessionAsync(string SessionID) {
            return base.Channel.ResumeTestSessionAsync(SessionID);
        }
        
        public string UpdateCandidateXML(string SessionID, string CandidateXML) {
            return base.Channel.UpdateCandidateXML(SessionID, CandidateXML);
        }
        
        public System.Threading.Tasks.Task<string> UpdateCandidateXMLAsync(string SessionID, string CandidateXML) {
            return base.Channel.UpdateCandidateXMLAsync(SessionID, CandidateXML);
        }
        
        public string CalculateStaticScore(string TestCode, string Locale, string CandidateXML, string ResponseString) {
            return base.Channel.CalculateStaticScore(TestCode, Locale, CandidateXML, ResponseString);
        }
        
        public System.Threading.Tasks.Task<string> CalculateStaticScoreAsync(string TestCode, string Locale, string CandidateXML, string ResponseString) {
            return base.Channel.CalculateStaticScoreAsync(TestCode, Locale, CandidateXML, ResponseString);
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetReport", WrapperNamespace="https://facets.example/", IsWrapped=true)]
    public class GetReportRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="https://facets.example/", Order=0)]
        public string SessionId;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="https://facets.example/", Order=1)]
        public string ReportTypeCode;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="https://facets.example/", Order=2)]
        public string ReturnStatusXML;

        public GetReportRequest() {
        }
        
        public GetReportRequest(string SessionId, string ReportTypeCode, string ReturnStatusXML) {
            this.SessionId = SessionId;
            this.ReportTypeCode = ReportTypeCode;
            this.ReturnStatusXML = ReturnStatusXML;
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetReportResponse", WrapperNamespace="https://facets.example/", IsWrapped=true)]
    public class GetReportResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="https://facets.example/", Order=0)]
        public byte[] GetReportResult;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="https://facets.example/", Order=1)]
        public string ReturnStatusXML;

        public GetReportResponse() {
        }
        
        public GetReportResponse(byte[] GetReportResult, string ReturnStatusXML) {
            this.GetReportResult = GetReportResult;
            this.ReturnStatusXML = ReturnStatusXML;
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class FacetsServiceStreamClient : System.ServiceModel.ClientBase<IFacetsServiceStream>, IFacetsServiceStream {
        public FacetsServiceStreamClient() {
        }
        
        public FacetsServiceStreamClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public FacetsServiceStreamClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public FacetsServiceStreamClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public FacetsServiceStreamClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        FACETS.WebService.GetReportResponse FACETS.WebService.IFacetsServiceStream.GetReport(FACETS.WebService.GetReportRequest request) {
            return base.Channel.GetReport(request);
        }
        
        public byte[] GetReport(string SessionId, string ReportTypeCode, ref string ReturnStatusXML) {
            FACETS.WebService.GetReportRequest inValue = new FACETS.WebService.GetReportRequest();
            inValue.SessionId = SessionId;
            inValue.ReportTypeCode = ReportTypeCode;
            inValue.ReturnStatusXML = ReturnStatusXML;
            FACETS.WebService.GetReportResponse retVal = ((FACETS.WebService.IFacetsServiceStream)(this)).GetReport(inValue);
            ReturnStatusXML = retVal.ReturnStatusXML;
            return retVal.GetReportResult;
        }
        
        public System.Threading.Tasks.Task<FACETS.WebService.GetReportResponse> GetReportAsync(FACETS.WebService.GetReportRequest request) {
            return base.Channel.GetReportAsync(request);
        }
    }
}
