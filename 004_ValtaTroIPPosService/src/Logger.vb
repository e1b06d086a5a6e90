' Static logging facade backed by one instance whose level switches come from Logger.xml in the
' application folder. The shared constructor loads that instance before any call, and every public
' method forwards to its Log. Log filters by level, echoes debug and trace text to the console,
' and appends to a per-level, per-day file under Logs. Writes go through the instance's lock, and
' file errors inside Log are swallowed.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Public Class Logger


    Private Enum Level
        Debug
        Trace
        [Error]
        Warning
    End Enum

    ''' <summary>
    ''' This lock belongs to an instance, but every shared method goes through the single
    ''' CurrentLogger, so in practice it guards every log file write in the process.
    ''' </summary>
    Private ReadOnly Locker As New Object

    ''' <summary>
    ''' These four flags are the only public read/write members, so they are all that XmlSerializer
    ''' writes to and reads from Logger.xml. All default to enabled.
    ''' </summary>
    Public Property IsDebugEnabled As Boolean = True
    Public Property IsTraceEnabled As Boolean = True
    Public Property IsErrorEnabled As Boolean = True
    Public Property IsWarningEnabled As Boolean = True

    Private Shared ReadOnly ConfigPath As String = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Logger.xml")
    Private Shared ReadOnly CurrentLogger As Logger


    ''' <summary>
    ''' Runs once before the first use of any shared member. If Load throws, for example because
    ''' writing the defaults fails, the type stays unusable for the life of the process through
    ''' TypeInitializationException.
    ''' </summary>
    Shared Sub New()
        CurrentLogger = Load()
    End Sub


    ''' <summary>
    ''' Any existing file is deleted first, so a shorter document cannot leave stale bytes from the
    ''' old one behind under OpenOrCreate.
    ''' </summary>
    Private Sub Save()
        If System.IO.File.Exists(Logger.ConfigPath) Then IO.File.Delete(Logger.ConfigPath)


        Dim configStream As FileStream = IO.File.Open(Logger.ConfigPath, FileMode.OpenOrCreate, FileAccess.Write)
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(Logger))

        Try
            serializer.Serialize(configStream, Me)
        Finally
            configStream.Close()
        End Try

    End Sub

    ''' <summary>
    ''' A readable file is deserialized. A corrupt or locked file silently yields all-enabled
    ''' defaults and is not overwritten. Only when the file is missing are the defaults written to
    ''' disk.
    ''' </summary>
    Public Shared Function Load() As Logger
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(Logger))

        If IO.File.Exists(Logger.ConfigPath) Then
            Dim configStream As FileStream = Nothing

            Try
                configStream = IO.File.Open(Logger.ConfigPath, FileMode.Open, FileAccess.Read)
                Return CType(serializer.Deserialize(configStream), Logger)
            Catch ex As Exception
                Return New Logger
            Finally
                If configStream IsNot Nothing Then configStream.Close()
                If configStream IsNot Nothing Then configStream.Dispose()
            End Try
        End If


        Dim value As New Logger
        value.Save()
        Return value

    End Function

    Private Sub Log(ByVal logLevel As Level, ByVal message As Object, ByVal logException As Exception)
        ' The console echo happens before the enabled check, so debug and trace messages reach the
        ' console even when file logging for their level is switched off.
        If logLevel = Level.Debug Or logLevel = Level.Trace Then
            Console.WriteLine("{0} : {1}", Now, message)
        End If

        Dim levelText As String = "Log"
        Select Case logLevel
            Case Level.Debug
                If Not IsDebugEnabled Then Return
                levelText = "Debug"
            Case Level.Error
                If Not IsErrorEnabled Then Return
                levelText = "Error"
            Case Level.Trace
                If Not IsTraceEnabled Then Return
                levelText = "Trace"
            Case Level.Warning
                If Not IsWarningEnabled Then Return
                levelText = "Warning"
            Case Else
                Return
        End Select

        ' From here on, any error, such as a locked file or a failed directory creation, skips to
        ' the next statement instead of throwing, so a failed write loses only that entry.
        On Error Resume Next

        Dim logDirectory As String = AppDomain.CurrentDomain.BaseDirectory + "\Logs"

        If Not Directory.Exists(logDirectory) Then
            Directory.CreateDirectory(logDirectory)
        End If

        ' Produces names of the form Logs\Error_yyyyMMdd.log, so each level gets a new file each
        ' day. Info and Debug both write to the Debug file.
        Dim logFilePath As String = String.Format("{0}\{1}_{2}.log", logDirectory, levelText, Now.ToString("yyyyMMdd"))
        ' The lock covers both file creation and appending, so two threads cannot interleave lines
        ' or race to create the same file.
        SyncLock (Locker)
            If Not File.Exists(logFilePath) Then
                Using createStream As FileStream = New FileStream(logFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    Using createWriter As StreamWriter = New StreamWriter(createStream)
                    End Using
                End Using
            End If

            Using appendStream As FileStream = New FileStream(logFilePath, FileMode.Append, FileAccess.Write)
                Using writer As StreamWriter = New StreamWriter(appendStream)
                    ' Errors get a delimited block with the message and, when an exception is
                    ' passed, its message, target site and stack trace. Other levels get one
                    ' timestamped line.
                    If logLevel = Level.Error Then
                        writer.WriteLine("===================================")
                        writer.WriteLine("Date Time   : {0}", Now)

                        If Not String.IsNullOrEmpty(message) Then
                            writer.WriteLine("Message     : {0}", message)
                        End If

                        If logException IsNot Nothing Then
                            writer.WriteLine("Exception      : {0}", logException.Message)
                            writer.WriteLine("Target Site    : {0}", logException.TargetSite)
                            writer.WriteLine("Stack Trace    : {0}", logException.StackTrace)
                        End If
                    Else
                        writer.WriteLine("{0} : {1}", Now, message)
                    End If
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Info is an alias for Debug: same level, same file and same enabled flag.
    ''' </summary>
    Public Shared Sub Info(ByVal paramMessage As String)
        CurrentLogger.Log(Level.Debug, paramMessage.ToString(), Nothing)
    End Sub

    ''' <summary>
    ''' Args go through String.Format, so a malformed format string throws FormatException in the
    ''' caller before Log is reached.
    ''' </summary>
    Public Shared Sub Info(ByVal paramMessage As String, ByVal ParamArray Args() As String)
        CurrentLogger.Log(Level.Debug, String.Format(paramMessage, Args), Nothing)
    End Sub
    Public Shared Sub Debug(ByVal paramMessage As String)
        CurrentLogger.Log(Level.Debug, paramMessage.ToString(), Nothing)
    End Sub

    Public Shared Sub Debug(ByVal paramMessage As String, ByVal ParamArray Args() As String)
        CurrentLogger.Log(Level.Debug, String.Format(paramMessage, Args), Nothing)
    End Sub

    ''' <summary>
    ''' ToString is called on the argument directly, so a Nothing message raises
    ''' NullReferenceException in the caller instead of being logged.
    ''' </summary>
    Public Shared Sub Trace(ByVal paramMessage As Object)
        CurrentLogger.Log(Level.Trace, paramMessage.ToString(), Nothing)
    End Sub

    Public Shared Sub Trace(ByVal paramMessage As String, ByVal ParamArray Args() As String)
        CurrentLogger.Log(Level.Trace, String.Format(paramMessage, Args), Nothing)
    End Sub

    Public Shared Sub [Error](ByVal paramMessage As Object)
        CurrentLogger.Log(Level.Error, paramMessage.ToString(), Nothing)
    End Sub

    ''' <summary>
    ''' No message is passed, so the error block holds only the exception details.
    ''' </summary>
    Public Shared Sub [Error](ByVal paramException As Exception)
        CurrentLogger.Log(Level.Error, Nothing, paramException)
    End Sub

    Public Shared Sub [Error](ByVal paramMessage As String, ByVal ParamArray Args() As String)
        CurrentLogger.Log(Level.Error, String.Format(paramMessage, Args), Nothing)
    End Sub

    Public Shared Sub Warning(ByVal paramMessage As Object)
        CurrentLogger.Log(Level.Warning, paramMessage.ToString(), Nothing)
    End Sub

    Public Shared Sub Warning(ByVal paramMessage As String, ByVal ParamArray Args() As String)
        CurrentLogger.Log(Level.Warning, String.Format(paramMessage, Args), Nothing)
    End Sub

End Class
