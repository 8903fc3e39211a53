namespace FACETS.WebService {
    using System.Xml.Serialization;
    using System;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="https://facets.example/", ConfigurationName="WebService.IFacetsService")]
    public interface IFacetsService {
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/InitiateTestSession", ReplyAction="https://facets.example/IFacetsService/InitiateTestSessionResponse")]
        string InitiateTestSession(string TestCode, string Locale, string CandidateXML);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/InitiateTestSession", ReplyAction="https://facets.example/IFacetsService/InitiateTestSessionResponse")]
        System.Threading.Tasks.Task<string> InitiateTestSessionAsync(string TestCode, string Locale, string CandidateXML);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/GetNextStatements", ReplyAction="https://facets.example/IFacetsService/GetNextStatementsResponse")]
        string GetNextStatements(string SessionID, int StepNumber, string StatementChoiceID, double ElapsedTime);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/GetNextStatements", ReplyAction="https://facets.example/IFacetsService/GetNextStatementsResponse")]
        System.Threading.Tasks.Task<string> GetNextStatementsAsync(string SessionID, int StepNumber, string StatementChoiceID, double ElapsedTime);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/TerminateTestSession", ReplyAction="https://facets.example/IFacetsService/TerminateTestSessionResponse")]
        string TerminateTestSession(string SessionID, string ReasonCode);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/TerminateTestSession", ReplyAction="https://facets.example/IFacetsService/TerminateTestSessionResponse")]
        System.Threading.Tasks.Task<string> TerminateTestSessionAsync(string SessionID, string ReasonCode);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/GetScore", ReplyAction="https://facets.example/IFacetsService/GetScoreResponse")]
        string GetScore(string SessionID, string ScoreTypeCode, string Locale);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/GetScore", ReplyAction="https://facets.example/IFacetsService/GetScoreResponse")]
        System.Threading.Tasks.Task<string> GetScoreAsync(string SessionID, string ScoreTypeCode, string Locale);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/InitiateWebSession", ReplyAction="https://facets.example/IFacetsService/InitiateWebSessionResponse")]
        string InitiateWebSession(string TestCode, string Locale, string CandidateXML);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/InitiateWebSession", ReplyAction="https://facets.example/IFacetsService/InitiateWebSessionResponse")]
        System.Threading.Tasks.Task<string> InitiateWebSessionAsync(string TestCode, string Locale, string CandidateXML);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/GetInitialStatements", ReplyAction="https://facets.example/IFacetsService/GetInitialStatementsResponse")]
        string GetInitialStatements(string SessionId, string SSOTokenId);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/GetInitialStatements", ReplyAction="https://facets.example/IFacetsService/GetInitialStatementsResponse")]
        System.Threading.Tasks.Task<string> GetInitialStatementsAsync(string SessionId, string SSOTokenId);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/ResumeWebSession", ReplyAction="https://facets.example/IFacetsService/ResumeWebSessionResponse")]
        string ResumeWebSession(string SessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/ResumeWebSession", ReplyAction="https://facets.example/IFacetsService/ResumeWebSessionResponse")]
        System.Threading.Tasks.Task<string> ResumeWebSessionAsync(string SessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/ResumeTestSession", ReplyAction="https://facets.example/IFacetsService/ResumeTestSessionResponse")]
        string ResumeTestSession(string SessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/ResumeTestSession", ReplyAction="https://facets.example/IFacetsService/ResumeTestSessionResponse")]
        System.Threading.Tasks.Task<string> ResumeTestSessionAsync(string SessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/UpdateCandidateXML", ReplyAction="https://facets.example/IFacetsService/UpdateCandidateXMLResponse")]
        string UpdateCandidateXML(string SessionID, string CandidateXML);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/UpdateCandidateXML", ReplyAction="https://facets.example/IFacetsService/UpdateCandidateXMLResponse")]
        System.Threading.Tasks.Task<string> UpdateCandidateXMLAsync(string SessionID, string CandidateXML);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/CalculateStaticScore", ReplyAction="https://facets.example/IFacetsService/CalculateStaticScoreResponse")]
        string CalculateStaticScore(string TestCode, string Locale, string CandidateXML, string ResponseString);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsService/CalculateStaticScore", ReplyAction="https://facets.example/IFacetsService/CalculateStaticScoreResponse")]
        System.Threading.Tasks.Task<string> CalculateStaticScoreAsync(string TestCode, string Locale, string CandidateXML, string ResponseString);
    }
}
