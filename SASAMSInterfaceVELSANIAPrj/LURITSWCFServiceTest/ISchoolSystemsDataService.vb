' Declares the WCF service contract that WCFServiceProcessor calls through
' SchoolSystemsDataServiceClient: one operation sends a TransactionFile and replies with a string,
' and two return a Feedback for a nationalEmisNumber.
Imports System
Imports System.ServiceModel
Imports SASAMSInterfaceVELSANIAPrj.LURITSWCFServiceTest


Namespace LURITSWCFServiceTest
    
    ''' <summary>
    ''' ConfigurationName must match the contract name given for the client endpoint in the
    ''' application's configuration, or the client cannot find its endpoint.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="LURITSWCFServiceTest.ISchoolSystemsDataService")>  _
    Public Interface ISchoolSystemsDataService
        
        ''' <summary>
        ''' Action and ReplyAction are the SOAP action URIs, and they must match the service's own
        ''' for the call to be dispatched.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISchoolSystemsDataService/UploadTransactionFile", ReplyAction:="http://tempuri.org/ISchoolSystemsDataService/UploadTransactionFileResponse")>  _
        Function UploadTransactionFile(ByVal transactionFile As TransactionFile) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISchoolSystemsDataService/DownloadFeedbackFile", ReplyAction:="http://tempuri.org/ISchoolSystemsDataService/DownloadFeedbackFileResponse")>  _
        Function DownloadFeedbackFile(ByVal nationalEmisNumber As String) As Feedback
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISchoolSystemsDataService/DownloadFeedbackFileByName", ReplyAction:="http://tempuri.org/ISchoolSystemsDataService/DownloadFeedbackFileByNameResponse")>  _
        Function DownloadFeedbackFileByName(ByVal nationalEmisNumber As String, ByVal files() As String) As Feedback
    End Interface
End Namespace
