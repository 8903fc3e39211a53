namespace FACETS.WebService {
    using System;
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="https://facets.example/", ConfigurationName="WebService.IFacetsServiceStream")]
    public interface IFacetsServiceStream {
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsServiceStream/GetReport", ReplyAction="https://facets.example/IFacetsServiceStream/GetReportResponse")]
        GetReportResponse GetReport(GetReportRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="https://facets.example/IFacetsServiceStream/GetReport", ReplyAction="https://facets.example/IFacetsServiceStream/GetReportResponse")]
        System.Threading.Tasks.Task<GetReportResponse> GetReportAsync(GetReportRequest request);
    }
}
