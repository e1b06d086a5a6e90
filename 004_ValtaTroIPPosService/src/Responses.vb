''' <summary>
''' JSON payload types for replies. ErrorResponse carries a code and a message under the lower-case
''' keys "code" and "message", and MessagePreflightReturn has no members.
''' </summary>
Public Class MessagePreflightReturn


End Class

Public Class ErrorResponse
    Inherits JsonObject


    Public Sub New(ByVal code As String, ByVal message As String)
        Me.Code = code
        Me.Message = message
    End Sub

    <Newtonsoft.Json.JsonProperty("code")>
    Public Property Code As String
    <Newtonsoft.Json.JsonProperty("message")>
    Public Property Message As String
End Class
