' Service settings stored as XML in Properties.xml next to the executable. XmlSerializer handles
' only public read/write properties, so TimeOut and Banks round-trip, while the read-only Port
' always stays at 8501 whatever the file says. Save replaces the whole file each time.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Public Class Properties

    ''' <summary>
    ''' Banks is created here, so neither a fresh instance nor a file without a Banks element leaves
    ''' it as Nothing.
    ''' </summary>
    Public Sub New()
        Me.Banks = New Banks()
    End Sub

    Private Shared ReadOnly SavedFilePath As String = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Properties.xml")


    <Category("Service"), DisplayName("Port"), Description("Хүсэлт портын дугаар")>
    Public ReadOnly Property Port As Integer = 8501

    <Category("Service"), DisplayName("Time out"), Description("Хүсэлт боловсруулах хугацаа")>
    Public Property TimeOut As Integer = 10

    <Category("Service"), DisplayName("Banks"), Description("")>
    Public Property Banks As Banks

    ''' <summary>
    ''' The old file is removed first, because OpenOrCreate would otherwise keep trailing bytes when
    ''' the new document is shorter.
    ''' </summary>
    Public Sub Save()
        If System.IO.File.Exists(Properties.SavedFilePath) Then IO.File.Delete(Properties.SavedFilePath)

        Dim settingsStream As FileStream = IO.File.Open(Properties.SavedFilePath, FileMode.OpenOrCreate, FileAccess.Write)
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(Properties))

        Try
            serializer.Serialize(settingsStream, Me)
        Finally
            settingsStream.Close()
        End Try

    End Sub


    ''' <summary>
    ''' Unlike Logger.Load, this never creates the file. A missing file yields defaults: port 8501,
    ''' timeout 10 and no banks. An unreadable one raises its error, so that Start does not write
    ''' defaults over the configured banks.
    ''' </summary>
    Public Shared Function Load() As Properties

        Dim serializer As XmlSerializer = New XmlSerializer(GetType(Properties))

        If IO.File.Exists(Properties.SavedFilePath) Then
            Dim settingsStream As FileStream = Nothing

            Try
                settingsStream = IO.File.Open(Properties.SavedFilePath, FileMode.Open, FileAccess.Read)
                ' Any deserialization or file error propagates to the caller; the Finally only
                ' releases the stream.
                Return CType(serializer.Deserialize(settingsStream), Properties)
            Finally
                If settingsStream IsNot Nothing Then settingsStream.Close()
                If settingsStream IsNot Nothing Then settingsStream.Dispose()
            End Try
        End If

        Return New Properties()

    End Function

End Class
