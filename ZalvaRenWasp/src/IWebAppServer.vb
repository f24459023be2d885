' Declares a WCF REST contract: a JSON test call, catch-all GET and POST routes that return
' streams, file upload and download, and a wrapped JSON NotifyEvent call that returns a list of
' ClientCommand.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.IO

<ServiceContract(Namespace:="http://zalvaren.com")>
Public Interface IWebAppServer


    <OperationContract(), WebInvoke(Method:="GET", UriTemplate:="test", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Function Test() As String

    ''' <summary>
    ''' The {*reqdata} wildcard captures the whole remaining path, so this route matches any GET not
    ''' bound to a literal template such as test or download.
    ''' </summary>
    <OperationContract(), WebInvoke(Method:="GET", UriTemplate:="{*reqdata}", BodyStyle:=WebMessageBodyStyle.Bare)>
    Function Start(reqdata As String) As Stream

    <OperationContract(), WebInvoke(Method:="POST", UriTemplate:="{*reqdata}", BodyStyle:=WebMessageBodyStyle.Bare)>
    Function ProcessLogon(reqdata As String, loginDataStream As Stream) As Stream

    <OperationContract(), WebInvoke(Method:="POST", UriTemplate:="upload?fileref={fileref}", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
   <DataContractFormat> Function Upload(fileref As String, file As Stream) As String

    <OperationContract(), WebGet(UriTemplate:="download?filestore={filestore}&filename={filename}&downloadas={downloadFilename}&open={open}")>
    Function Download(filestore As String, filename As String, downloadFilename As String, open As Boolean) As Stream

    ''' <summary>
    ''' Wrapped body style means the JSON request is one object whose property names match these
    ''' parameter names.
    ''' </summary>
    <OperationContract(), WebInvoke(Method:="POST", UriTemplate:="NotifyEvent", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Function NotifyEvent(winId As String, elmId As String, evtId As Integer, evtTimeStamp As DateTime, evtTimeZone As String, evtData As String, masked As String) As List(Of ClientCommand)


End Interface ' IWebAppServer
