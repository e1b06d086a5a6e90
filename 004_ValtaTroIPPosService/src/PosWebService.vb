' Web service endpoint that runs a sale on a bank terminal and returns JSON. Sale tags each
' request with a new GUID for its trace lines, looks up the bank settings by the type argument,
' builds and connects a terminal through ECRFactory, and serializes the terminal's result
' dictionary. Every outcome goes through CreateResponse, which sets the HTTP status and content
' type on the current web operation context and returns the body as a UTF-8 stream.
Imports System.IO
Imports System.Net
Imports System.ServiceModel.Web
Imports System.Text
Imports System.Web.Script.Serialization

Public Class Response
    Inherits JsonObject

    Public Sub New()

    End Sub

    <Newtonsoft.Json.JsonProperty("RefNo")>
    Public Property RefNo As String

    <Newtonsoft.Json.JsonProperty("Amount")>
    Public Property Amount As Decimal
End Class

''' <summary>
''' The sale request body. Because it inherits JsonObject, its ToString gives the JSON written to
''' the trace log.
''' </summary>
Public Class Request
    Inherits JsonObject


    Public Property RefNo As String
    Public Property Amount As Decimal
End Class
Public Class PosWebService
    Implements IPosWebService
    Private serviceProperties As Properties

    ''' <summary>
    ''' Settings are read from Properties.xml again for each new service instance, so file edits
    ''' apply to instances constructed afterwards.
    ''' </summary>
    Public Sub New()
        serviceProperties = Properties.Load()
    End Sub

    Public Function Health() As Boolean Implements IPosWebService.Health
        Return True
    End Function


    Public Function Sale(type As String, data As Request) As Stream Implements IPosWebService.Sale
        Dim id As String = Guid.NewGuid().ToString
        Dim ecr As IEcr = Nothing
        Try
            Logger.Trace("{0} -> SALE ({1})", id, type)

            Dim selectedBank As Bank = serviceProperties.Banks.GetBank(type)

            If selectedBank Is Nothing Then Throw New BadRequest("Банкны тохиргоо хийгдээгүй байна")

            ecr = ECRFactory.Create(selectedBank)
            ecr.Connect()

            Logger.Trace("{0} -> Body: {1}", id, data.ToString())

            ' A missing RefNo is sent as an empty string, and Amount is passed unchanged.
            Dim resp As Dictionary(Of String, String) = ecr.Sale(data.Amount, NVL(data.RefNo, ""))

            Dim serializer As New JavaScriptSerializer()

            Dim json As String = serializer.Serialize(resp)

            Return CreateResponse(id, 200, json)

        Catch ex As ServiceException
            Dim errorResult As New ErrorResponse(ex.Code, ex.Message)
            Return CreateResponse(id, ex.Status, errorResult.ToString())
        Catch ex As Exception
            Logger.Error(ex)
            Dim errorResult As New ErrorResponse("CE0000", "Internal server error")
            Return CreateResponse(id, 500, errorResult.ToString())
        Finally
            ' Disconnect runs only when a terminal was created and still reports a connection,
            ' which covers failures inside Connect and after it.
            If ecr IsNot Nothing AndAlso ecr.IsConnected Then
                ecr.Disconnect()
            End If
        End Try
    End Function




    Private Function CreateResponse(id As String, status As Integer, content As String, Optional contentType As String = "application/json") As Stream
        Logger.Trace("{0} <- Status : ({1})", id, status)

        WebOperationContext.Current.OutgoingResponse.StatusCode = CType(status, HttpStatusCode)
        WebOperationContext.Current.OutgoingResponse.ContentType = contentType
        Dim buff As Byte() = Encoding.UTF8.GetBytes(content)

        Return New MemoryStream(buff)
    End Function

End Class
