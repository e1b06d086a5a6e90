Imports Newtonsoft.Json.Linq

''' <summary>
''' The service's jobs, run under mono-service against the stand-ins of stubs/.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' Checks that starting the service leaves Properties.xml and Logger.xml in its folder, and
    ''' that stopping it closes port 8501. It also checks that exactly one Debug log exists (Single
    ''' throws otherwise) and that this log records the stop.
    ''' </summary>
    <Fact>
    Public Sub StartWritesSettingsAndLogsBesideTheExecutableAndStopEndsTheService()
        Using service As New MonoService()
            Assert.True(File.Exists(Path.Combine(service.Folder, "Properties.xml")))
            Assert.True(File.Exists(Path.Combine(service.Folder, "Logger.xml")))
            service.Stop()
            Assert.False(IsPortOpen("localhost", 8501))
            Dim debugLog = Directory.GetFiles(Path.Combine(service.Folder, "Logs"), "Debug_*.log").Single()
            Assert.Contains("Service is stopped.", File.ReadAllText(debugLog))
        End Using
    End Sub

    <Fact>
    Public Sub HealthAnswersTrue()
        Using service As New MonoService()
            Dim response = MonoService.Send("GET", "/health")
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Assert.Equal("true", MonoService.Body(response))
        End Using
    End Sub

    <Fact>
    Public Sub SaleRunsOnTheBanksTerminalAndErrorsComeAsErrorBodies()
        Using service As New MonoService()
            Dim response = MonoService.Send("POST", "/dormenex/sale", "{""RefNo"":""A1"",""Amount"":12.34}")
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Dim reply = JObject.Parse(MonoService.Body(response))
            Assert.Equal("00", reply.Value(Of String)("RespCode"))
            Assert.Equal("12.34", reply.Value(Of String)("TransAmount"))
            ' The expected ECRRefNo is the sent RefNo "A1" left-padded with zeros to 16
            ' characters.
            Assert.Equal("00000000000000A1", reply.Value(Of String)("ECRRefNo"))
            ' The authorization code is checked only for its length of six, not for its value.
            Assert.Equal(6, reply.Value(Of String)("AuthCode").Length)
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(service.Folder, "Logs"), "Trace_*.log"))

            response = MonoService.Send("POST", "/khan/sale", "{""RefNo"":""A2"",""Amount"":1}")
            Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode)
            Dim errorBody = JObject.Parse(MonoService.Body(response))
            Assert.Equal("CE0001", errorBody.Value(Of String)("code"))
            Assert.False(String.IsNullOrEmpty(errorBody.Value(Of String)("message")))

            response = MonoService.Send("POST", "/mbank/sale", "{""RefNo"":""A3"",""Amount"":1}")
            Assert.NotEqual(HttpStatusCode.OK, response.StatusCode)
            Assert.Equal("CE0004", JObject.Parse(MonoService.Body(response)).Value(Of String)("code"))
        End Using
    End Sub

    <Fact>
    Public Sub CrossOriginCallsArePreflightedAndAllowed()
        Using service As New MonoService()
            ' The preflight carries no body and still gets 200 with the allowed methods and
            ' headers. The plain GET shows that Allow-Origin is also added to ordinary replies.
            Dim preflight = MonoService.Send("OPTIONS", "/dormenex/sale")
            Assert.Equal(HttpStatusCode.OK, preflight.StatusCode)
            Assert.Contains("POST", preflight.Headers("Access-Control-Allow-Methods"))
            Assert.Contains("Content-Type", preflight.Headers("Access-Control-Allow-Headers"))
            Assert.Equal("*", MonoService.Send("GET", "/health").Headers("Access-Control-Allow-Origin"))
        End Using
    End Sub
End Class

''' <summary>
''' The settings as a property grid reads them, and their round trip through Properties.xml.
''' </summary>
Public Class SettingsTests

    ''' <summary>
    ''' In the grid, the Banks row shows as empty text and expands into one row per bank, named
    ''' after the bank. Each row's value is the very Bank instance, and Port offers the machine's
    ''' serial port names. The settings are then saved and loaded back.
    ''' </summary>
    <Fact>
    Public Sub GridShowsOneRowABankAndPortOffersSerialPortNames()
        Dim settings As New Properties()
        settings.Banks.Add(New Bank() With {.Name = BankType.Dormenex, .Device = Device.P400, .Port = "/dev/ttyS0"})
        settings.Banks.Add(New Bank() With {.Name = BankType.MBank})

        Dim banksRow = TypeDescriptor.GetProperties(settings)("Banks")
        Assert.Equal(String.Empty, banksRow.Converter.ConvertToString(settings.Banks))
        Dim rows = TypeDescriptor.GetProperties(settings.Banks)
        Assert.Equal({"Dormenex", "MBank"}, rows.Cast(Of PropertyDescriptor).Select(Function(row) row.DisplayName))
        Assert.Same(settings.Banks(1), rows(1).GetValue(settings.Banks))
        Assert.Equal("MBank", rows(1).Converter.ConvertToString(rows(1).GetValue(settings.Banks)))

        Dim port = TypeDescriptor.GetProperties(GetType(Bank))("Port").Converter
        Assert.True(port.GetStandardValuesSupported())
        Assert.Equal(IO.Ports.SerialPort.GetPortNames(), port.GetStandardValues().Cast(Of String)())

        settings.Save()
        Dim loaded = Properties.Load()
        Assert.Equal(2, loaded.Banks.Count)
        ' GetBank is given "dormenex" in lower case while the name was set as BankType.Dormenex;
        ' the lookup is expected to find it all the same.
        Assert.Equal(Device.P400, loaded.Banks.GetBank("dormenex").Device)
        Assert.Equal("/dev/ttyS0", loaded.Banks.GetBank("dormenex").Port)
    End Sub

    <Fact>
    Public Sub StartLeavesAnUnreadableSettingsFileAsItIs()
        Dim file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Properties.xml")
        ' Truncated XML that cannot be read as settings.
        IO.File.WriteAllText(file, "<Properties><Banks><Bank>")
        Try
            Assert.Throws(Of InvalidOperationException)(Sub() Server.Start())
        Finally
            ' Stop runs even though Start threw, so nothing started by the failed attempt is left
            ' open for later tests.
            Server.Stop()
        End Try
        ' Start must leave the unreadable file untouched rather than overwrite it.
        Assert.Equal("<Properties><Banks><Bank>", IO.File.ReadAllText(file))
    End Sub
End Class

''' <summary>
''' The factory's error paths, which reach the caller as error bodies.
''' </summary>
Public Class ECRFactoryTests

    <Fact>
    Public Sub ABankWithoutDeviceOrWithAPortThatWillNotOpenRaisesServiceException()
        ' A Bank with no Device fails in the factory itself, with status 500. A P400 bank on a
        ' path that does not exist fails only at Connect, with CE0003, and then reports itself as
        ' not connected.
        Assert.Equal(500, Assert.Throws(Of ServiceException)(Function() ECRFactory.Create(New Bank())).Status)
        Dim ecr = ECRFactory.Create(New Bank() With {.Device = Device.P400, .Port = "/nonexistent/tty"})
        Assert.Equal("CE0003", Assert.Throws(Of ServiceException)(Sub() ecr.Connect()).Code)
        Assert.False(ecr.IsConnected)
    End Sub
End Class

''' <summary>
''' The service's text conversions.
''' </summary>
Public Class TextTests

    Private Class Card
        Inherits JsonObject
        Public Property Id As Integer
        Public Property Name As String
    End Class

    <Fact>
    Public Sub JsonObjectLeavesIdOut()
        ' The JSON text keeps Name and leaves out Id.
        Assert.Equal("{""Name"":""A""}", New Card() With {.Id = 7, .Name = "A"}.ToString())
    End Sub

    <Fact>
    Public Sub ToAnsiiMapsTheBarredO()
        ' ToAnsii is expected to turn code point 1256 into code point 170.
        Assert.Equal(ChrW(170).ToString(), ToAnsii(ChrW(1256)))
    End Sub
End Class
