' Stateless helpers for the service: defaulting of null values, millisecond timestamps to Date,
' first-letter capitalization, moving Cyrillic text between Unicode code points and single-byte
' values and then to Latin letters, a blocking TCP reachability probe and a GUID format check.
' ToAnsii and ToUnicode are near inverses over the 192–255 block plus a few fixed values. ToLatin
' replaces characters in the range that ToAnsii emits. No function keeps state, so calls can come
' in any order and from any thread.
Imports System.Net.Sockets

Public Module Functions

    ''' <summary>
    ''' Returns Default when Value is Nothing or DBNull.Value, otherwise Value itself. IIf evaluates
    ''' both arguments before choosing, and the result is typed Object, so callers must convert it.
    ''' </summary>
    Public Function NVL(ByVal Value As Object, ByVal [Default] As Object) As Object
        Return IIf(Convert.IsDBNull(Value) OrElse Value Is Nothing, [Default], Value)
    End Function

    ''' <summary>
    ''' The input is milliseconds since the Unix epoch. time / 1000 is floating division, so 1500
    ''' becomes 1.5 seconds and sub-second parts are kept. The result has an unspecified
    ''' DateTimeKind and gets no time zone adjustment.
    ''' </summary>
    Public Function UnixToDateTime(ByVal time As Long) As Date
        Return New DateTime(1970, 1, 1, 0, 0, 0, 0).AddSeconds(time / 1000)
    End Function

    ''' <summary>
    ''' Only the first character is upper-cased and the rest are left untouched, so "sale" becomes
    ''' "Sale". Null or empty input is returned as is.
    ''' </summary>
    Public Function Capitalize(ByVal input As String) As String
        If String.IsNullOrEmpty(input) Then Return input
        Dim chars As Char() = input.ToCharArray()
        chars(0) = Char.ToUpper(chars(0))
        Return New String(chars)
    End Function

    ''' <summary>
    ''' Each character is mapped to a single-byte code. Cyrillic code points are shifted down or
    ''' remapped one by one, characters 1–255 pass through, and everything else, including char 0,
    ''' is dropped. Null or whitespace-only input gives an empty string.
    ''' </summary>
    Public Function ToAnsii(ByVal InString As String) As String

        If InString Is Nothing OrElse InString.Trim.Length = 0 Then Return String.Empty


        Dim Outstring As String = String.Empty
        For Each chrInString In InString
            Select Case AscW(chrInString)
                Case 849 To 1299               '//------------- Cyrillic -------------//
                    Select Case AscW(chrInString)
                        Case 1256
                            Outstring = Outstring + ChrW(170)
                        Case 1257
                            Outstring = Outstring + ChrW(186)
                        Case 1198
                            Outstring = Outstring + ChrW(175)
                        Case 1199
                            Outstring = Outstring + ChrW(191)
                        Case 1105
                            Outstring = Outstring + ChrW(184)
                        Case 1025
                            Outstring = Outstring + ChrW(168)
                        Case 1031
                            Outstring = Outstring + ChrW(175)
                        Case 1028
                            Outstring = Outstring + ChrW(170)
                        Case 1108
                            Outstring = Outstring + ChrW(186)
                        Case 1111
                            Outstring = Outstring + ChrW(191)
                        ' Most Cyrillic code points move down by 848, so 1040 becomes 192 and 1103
                        ' becomes 255. The cases above give fixed targets to the few that fall
                        ' outside that block. Several targets are shared, for example 1198 and
                        ' 1031 both give 175, so the mapping cannot be reversed exactly.
                        Case Else
                            Outstring = Outstring + ChrW(AscW(chrInString) - 848)
                    End Select
                ' Characters 1–255 are copied unchanged. Values from 256 to 848 and above 1299
                ' match neither case and are left out of the output.
                Case 1 To 255                  '//------------- Latin ------------//
                    Outstring = Outstring + chrInString
            End Select
        Next
        Return Outstring
    End Function

    ''' <summary>
    ''' Reverses ToAnsii for the common block: 192–255 become 1040–1103 by adding 848, six single
    ''' values get fixed code points, and all other characters are copied. Where ToAnsii sent two
    ''' inputs to one value, only one is restored; for example, 175 always becomes 1198, never 1031.
    ''' Null or whitespace-only input gives an empty string.
    ''' </summary>
    Public Function ToUnicode(ByVal InString As String) As String

        If InString Is Nothing OrElse InString.Trim.Length = 0 Then Return String.Empty

        Dim Outstring As String = String.Empty
        For Each chrInString In InString
            Select Case AscW(chrInString)
                Case 170
                    Outstring = Outstring + ChrW(1256)
                Case 186
                    Outstring = Outstring + ChrW(1257)
                Case 175
                    Outstring = Outstring + ChrW(1198)
                Case 191
                    Outstring = Outstring + ChrW(1199)
                Case 184
                    Outstring = Outstring + ChrW(1105)
                Case 168
                    Outstring = Outstring + ChrW(1025)
                Case 192 To 255
                    Outstring = Outstring + ChrW(AscW(chrInString) + 848)
                Case Else
                    Outstring = Outstring + chrInString
            End Select
        Next
        Return Outstring
    End Function
    ''' <summary>
    ''' Each listed character is replaced in turn by a Latin letter or pair of letters. Every
    ''' replacement is plain ASCII, so a later Replace never rewrites an earlier result. Characters
    ''' not listed stay as they are, and a Nothing input raises on the first Replace.
    ''' </summary>
    Public Function ToLatin(ByVal Input As String) As String

        Input = Input.Replace("Ô", "f")
        Input = Input.Replace("ô", "f")

        Input = Input.Replace("Ö", "ts")
        Input = Input.Replace("ö", "ts")

        Input = Input.Replace("Ó", "u")
        Input = Input.Replace("ó", "u")

        Input = Input.Replace("Æ", "j")
        Input = Input.Replace("æ", "j")

        Input = Input.Replace("Ý", "e")
        Input = Input.Replace("ý", "e")

        Input = Input.Replace("Í", "n")
        Input = Input.Replace("í", "n")

        Input = Input.Replace("Ø", "sh")
        Input = Input.Replace("ø", "sh")

        Input = Input.Replace("¯", "u")
        Input = Input.Replace("¿", "u")

        Input = Input.Replace("Ç", "z")
        Input = Input.Replace("ç", "z")

        Input = Input.Replace("Ê", "k")
        Input = Input.Replace("ê", "k")

        Input = Input.Replace("ú", "i")
        Input = Input.Replace("É", "i")
        Input = Input.Replace("é", "i")

        Input = Input.Replace("Û", "ii")
        Input = Input.Replace("û", "ii")

        Input = Input.Replace("Á", "b")
        Input = Input.Replace("á", "b")

        Input = Input.Replace("ª", "o")
        Input = Input.Replace("º", "o")

        Input = Input.Replace("À", "a")
        Input = Input.Replace("à", "a")

        Input = Input.Replace("Õ", "h")
        Input = Input.Replace("õ", "h")

        Input = Input.Replace("Ð", "r")
        Input = Input.Replace("ð", "r")

        Input = Input.Replace("Î", "o")
        Input = Input.Replace("î", "o")

        Input = Input.Replace("Ë", "l")
        Input = Input.Replace("ë", "l")

        Input = Input.Replace("Ä", "d")
        Input = Input.Replace("ä", "d")

        Input = Input.Replace("Ï", "p")
        Input = Input.Replace("ï", "p")

        Input = Input.Replace("ß", "ya")
        Input = Input.Replace("ÿ", "ya")

        Input = Input.Replace("×", "ch")
        Input = Input.Replace("÷", "ch")

        Input = Input.Replace("¨", "yo")
        Input = Input.Replace("¸", "yo")

        Input = Input.Replace("Ñ", "s")
        Input = Input.Replace("ñ", "s")

        Input = Input.Replace("Ì", "m")
        Input = Input.Replace("ì", "m")

        Input = Input.Replace("È", "i")
        Input = Input.Replace("è", "i")

        Input = Input.Replace("Ò", "t")
        Input = Input.Replace("ò", "t")

        Input = Input.Replace("Ü", "i")
        Input = Input.Replace("ü", "i")

        Input = Input.Replace("Â", "v")
        Input = Input.Replace("â", "v")

        Input = Input.Replace("Þ", "yu")
        Input = Input.Replace("þ", "yu")

        Input = Input.Replace("Å", "e")
        Input = Input.Replace("å", "e")

        ' Only this single form is mapped here, and it yields the capitalized "Sh" rather than
        ' lower case.
        Input = Input.Replace("ù", "Sh")

        Input = Input.Replace("Ã", "g")
        Input = Input.Replace("ã", "g")


        Return Input

    End Function

    ''' <summary>
    ''' Tries a synchronous TCP connection and blocks until it succeeds or the socket layer gives
    ''' up. Any exception, including name resolution failures and out-of-range ports, yields False.
    ''' The Finally block closes the client on both paths, so the probe leaves no connection open.
    ''' </summary>
    Public Function IsPortOpen(host As String, port As Integer) As Boolean
        Dim client As TcpClient = Nothing
        Try
            client = New TcpClient()
            client.Connect(host, port)
            Return True
        Catch ex As SocketException
            Return False
        Catch ex As Exception
            Return False
        Finally

            If client IsNot Nothing Then client.Close()

        End Try
    End Function

    ''' <summary>
    ''' True for any string Guid.TryParse accepts, which covers hyphenated, braced, parenthesized
    ''' and plain 32-digit forms. Nothing gives False.
    ''' </summary>
    Public Function IsUUID(ByVal uuid As String) As Boolean
        Dim parsed As Guid
        Return Guid.TryParse(uuid, parsed)
    End Function
End Module
