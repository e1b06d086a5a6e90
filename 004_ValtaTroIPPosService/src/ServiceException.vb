''' <summary>
''' A failure that PosWebService answers with its own HTTP status and CE#### code instead of 500.
''' </summary>
Public Class ServiceException
    Inherits Exception

    Public Sub New(ByVal code As String, ByVal message As String, ByVal status As Integer)
        MyBase.New(message)
        Me.Code = code
        Me.Status = status
    End Sub

    Public ReadOnly Property Code As String
    Public ReadOnly Property Status As Integer
End Class

''' <summary>
''' The request names something the service cannot serve: status 400.
''' </summary>
Public Class BadRequest
    Inherits ServiceException

    Public Sub New(ByVal message As String)
        MyBase.New("CE0001", message, 400)
    End Sub
End Class
