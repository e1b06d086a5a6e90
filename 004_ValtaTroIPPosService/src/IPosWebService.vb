Imports System.ServiceModel
Imports System.ServiceModel.Web

<ServiceContract()>
Public Interface IPosWebService

    ''' <summary>
    ''' Answers GET /health.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="/health", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)>
    Function Health() As Boolean

    ''' <summary>
    ''' The first path segment is passed as type, so POST /dormenex/sale gives "dormenex"; the raw Stream lets
    ''' the method write the body itself.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="POST", UriTemplate:="{type}/sale", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)>
    Function Sale(type As String, data As Request) As IO.Stream
End Interface
