''' <summary>
''' The IMyComponent calls, made on WelveZa as 1C makes them. They share the install folder and
''' its WelveZa.config, which each test starts from WelveZa.default.config.
''' </summary>
Public Class WelveZaTests
    ''' <summary>
    ''' The tests read and write the config files next to the add-in assembly, the same folder the
    ''' service's timer reads in ServiceRunsAScheduleWrittenHere, so every test here shares one
    ''' folder.
    ''' </summary>
    Private ReadOnly folder As String = Path.GetDirectoryName(GetType(AddIn.WelveZa).Assembly.Location)
    Private ReadOnly component As New AddIn.WelveZa()

    Public Sub New()
        ' xUnit makes a new instance for each test, so this constructor resets the main
        ' WelveZa.config from the default before every test; overwrite is True because the file
        ' already exists after the first test.
        File.Copy(Path.Combine(folder, "WelveZa.default.config"), Path.Combine(folder, "WelveZa.config"), True)
    End Sub

    <Fact>
    Public Sub RegistersAndCallsMethodsByNumber()
        Dim extensionName As String = ""
        ' RegisterExtensionAs fills its ByRef argument with the name the host registers the add-in
        ' under.
        component.RegisterExtensionAs(extensionName)
        Assert.Equal("CRMExchangeComponent", extensionName)

        Dim methodNum, paramCount As Integer
        Dim hasRetVal As Boolean
        Dim result As Object = Nothing
        ' Methods are reached as 1C reaches them: FindMethod turns the name into a number, and
        ' GetNParams, HasRetVal and CallAsFunc take only that number.
        component.FindMethod("SetLinkUrl", methodNum)
        component.GetNParams(methodNum, paramCount)
        component.HasRetVal(methodNum, hasRetVal)
        Assert.Equal(3, paramCount)
        Assert.True(hasRetVal)
        ' The three arguments go in as an object array in declared order (link name, service url,
        ' password), and success comes back as 1.
        component.CallAsFunc(methodNum, result, New Object() {"crm", "http://crm.test/xDataLink.asmx", "pw"})
        Assert.Equal(1, result)

        ' An unknown name gives -1 rather than an exception.
        component.FindMethod("Unknown", methodNum)
        Assert.Equal(-1, methodNum)

        component.FindMethod("GetVersion", methodNum)
        component.CallAsFunc(methodNum, result, New Object() {})
        Assert.Equal("1.1.75.0", result)
    End Sub

    <Fact>
    Public Sub ExchangesWithTheLinkedService()
        ' The local xDataLink server checks the same user and password, u and p, that the extdata
        ' requests below carry; it listens on a port just found free.
        Using server As New XDataLinkStub.XDataLinkServer(FreePort(), "u", "p")
            server.Start()
            ' Exchange and ExchangeFile below are given only the link name crm, so they must find
            ' this server's url through it.
            component.SetLinkUrl("crm", server.Url, "pw")
            Dim load As String = Path.Combine(folder, "load.xml")
            File.WriteAllText(load, "<extdata user=""u"" passwd=""p""><scheme name=""Goods"" request=""load"" /></extdata>")

            ' A save of one row must report count 1, and the load that follows must give that row
            ' back, so the test depends on the server keeping saved rows while it runs.
            Assert.Contains("success=""true"" count=""1""", component.Exchange("<extdata user=""u"" passwd=""p""><scheme name=""Goods"" request=""save""><r>1</r></scheme></extdata>", "crm"))
            ' ExchangeFile sends the text of load.xml, since CRMDes.DoExchangeFile reads the whole
            ' file into a string and passes it to DoExchange.
            Assert.Contains("<r>1</r>", component.ExchangeFile(load, "crm"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsFollowTheConfiguration()
        Dim shop As String = Path.Combine(folder, "shop")
        ' Removing the shop folder makes GetConfigPath seed a fresh shop config from the default,
        ' so values written by an earlier run can't leak in.
        If Directory.Exists(shop) Then Directory.Delete(shop, True)

        component.SetConfiguration("shop")
        Assert.Equal(Path.Combine(shop, "WelveZa.config"), component.GetConfigPath())
        ' 8.3 is the value the default config carries, seen through the freshly seeded copy.
        Assert.Equal("8.3", component.GetConfigParam("1CVersion"))
        Assert.Equal(1, component.SetConfigParam("1CVersion", "8.2"))
        ' Setting a key that has no entry yet adds it and also reports 1.
        Assert.Equal(1, component.SetConfigParam("Extra", "x"))
        Assert.Equal("8.2", component.GetConfigParam("1CVersion"))
        Assert.Equal("x", component.GetConfigParam("Extra"))
        ' A key with no entry reads as an empty string, not Nothing.
        Assert.Equal("", component.GetConfigParam("Missing"))

        ' An empty configuration id goes back to the main file, whose 1CVersion is untouched by
        ' the writes made to the shop copy.
        component.SetConfiguration("")
        Assert.Equal(Path.Combine(folder, "WelveZa.config"), component.GetConfigPath())
        Assert.Equal("8.3", component.GetConfigParam("1CVersion"))
    End Sub

    <Fact>
    Public Sub ServiceLinksAreListedReplacedAndDeleted()
        component.SetLinkUrl("a", "u1", "p1")
        component.SetLinkUrl("b", "u2", "p2")
        ' Setting an existing name replaces its url and password in place, trimming the spaces
        ' around the url, so a stays ahead of b.
        component.SetLinkUrl("a", " u3 ", "p3")
        ' GetLinkUrl lists name, url and password of each link, each value quoted and all joined
        ' by commas.
        Assert.Equal("""a"",""u3"",""p3"",""b"",""u2"",""p2""", component.GetLinkUrl())

        ' Deleting an unknown name still reports 1, and the file text must stay identical, so the
        ' call may not rewrite or reformat it.
        Dim before As String = File.ReadAllText(component.GetConfigPath())
        Assert.Equal(1, component.DeleteLinkUrl("unknown"))
        Assert.Equal(before, File.ReadAllText(component.GetConfigPath()))

        Assert.Equal(1, component.DeleteLinkUrl("a"))
        Assert.Equal("""b"",""u2"",""p2""", component.GetLinkUrl())

        ' The ampersand in the url and the quote in the password must come back as written: the
        ' XML escaping in the file doesn't show, and GetLinkUrl doesn't double quotes.
        Assert.Equal(1, component.SetLinkUrl("c", "http://crm.test/x.asmx?a=1&b=2", "p""w"))
        Assert.EndsWith("""c"",""http://crm.test/x.asmx?a=1&b=2"",""p""w""", component.GetLinkUrl())
    End Sub

    <Fact>
    Public Sub SchedulesLiveInTheMainConfig()
        ' Even with the shop configuration chosen, schedules are written to and read from the main
        ' WelveZa.config, the file the service's tick scans.
        component.SetConfiguration("shop")
        Assert.Equal(1, component.SetConfigParamSchedulere("1", "Goods", "10:00", "", "", "min", "db1"))
        ' The Ex variant takes a configuration id as its eighth argument; the plain one stores
        ' none.
        Assert.Equal(1, component.SetConfigParamSchedulereEx("2", "Prices", "08:00", "18:00", "2", "hour", "db2", "shop"))

        Assert.Equal(Path.Combine(folder, "WelveZa.config"), component.GetConfigPathSchedule())
        ' The plain list gives seven quoted fields per schedule and leaves the configuration id
        ' out.
        Assert.Equal("""1"",""Goods"",""10:00"","""","""",""min"",""db1"",""2"",""Prices"",""08:00"",""18:00"",""2"",""hour"",""db2""", component.GetConfigParamSchedulere())
        ' This list adds the configuration id as an eighth field, empty for schedule 1; its
        ' spacing around the database id must match exactly.
        Assert.Equal("""1"",""Goods"",""10:00"","""","""",""min"", ""db1"", """",""2"",""Prices"",""08:00"",""18:00"",""2"",""hour"", ""db2"", ""shop""", component.GetConfigParamSchedulereConfig())
        ' Writing a schedule sets updated to 1; ServiceTests expect a service start or tick to
        ' leave it at 0.
        Assert.Contains("<scheduleres updated=""1"">", File.ReadAllText(component.GetConfigPathSchedule()))

        ' Deleting by id removes only that entry and returns 1.
        Assert.Equal(1, component.DeleteConfigParamSchedulere("1"))
        Assert.StartsWith("""2""", component.GetConfigParamSchedulere())
    End Sub

    <Fact>
    Public Sub OldScheduleWithoutConfigIdGetsOne()
        Dim config As String = component.GetConfigPathSchedule()
        ' The seeded file's empty scheduleres element is swapped for one holding a schedule with
        ' no configId attribute and no updated flag.
        File.WriteAllText(config, File.ReadAllText(config).Replace("<scheduleres updated=""1"" />",
            "<scheduleres><schedulere id=""7"" schemeName=""Old"" beginTime=""09:00"" endTime="""" period="""" periodUnit=""min"" CRMDbId=""db"" /></scheduleres>"))
        ' A schedule without configId is listed with an empty id rather than failing.
        Assert.EndsWith(""", ""db"", """"", component.GetConfigParamSchedulereConfig())

        ' The same id 7 updates the existing entry instead of adding a second one, and gives it
        ' the configuration id.
        Assert.Equal(1, component.SetConfigParamSchedulereEx("7", "Old", "09:30", "", "", "min", "db", "shop"))

        Assert.Equal("""7"",""Old"",""09:30"","""","""",""min"", ""db"", ""shop""", component.GetConfigParamSchedulereConfig())
    End Sub

    <Fact>
    Public Sub ServiceRunsAScheduleWrittenHere()
        ' Waits while the clock is within a second of the half minute or past 1439.4 minutes
        ' (23:59:24), so CInt below can't round to a different minute than the tick or up to
        ' 24:00; at 10:15:40 the total is 615.67, which CInt makes 616, 10:16.
        While Math.Abs(Now.Second + Now.Millisecond / 1000.0 - 30) < 1 OrElse Now.TimeOfDay.TotalMinutes > 1439.4
            Thread.Sleep(500)
        End While
        Dim minute As New TimeSpan(0, CInt(Now.TimeOfDay.TotalMinutes), 0)
        ' An empty configuration id puts the schedule in the main configuration, and an empty
        ' period makes it a single run at its begin time.
        component.SetConfigParamSchedulereEx("1", "Goods", minute.ToString("hh\:mm"), "", "", "min", "db1", "")

        Dim saved As TextWriter = Console.Out
        Dim calls As New StringWriter()
        ' The service prints the calls it makes to 1C on Console.Out, so they are captured here,
        ' and the original writer is put back even if the tick throws.
        Console.SetOut(calls)
        Try
            ' The timer handler is called directly with Nothing for sender and arguments, so one
            ' tick runs without starting the service; Call is needed because a statement can't
            ' begin with New.
            Call New CRMDataExchangeService.CRMDataExchangeService().MyTimer_Elapsed(Nothing, Nothing)
        Finally
            Console.SetOut(saved)
        End Try

        ' The due schedule's scheme, database id and empty configuration id reach 1C in one Test
        ' call.
        Assert.Contains("V83.Application.Test(""""Goods, db1, """")", calls.ToString())
    End Sub

    <Fact>
    Public Sub SendsMailThroughSmtp()
        Dim port As Integer = FreePort()
        ' SendMailEx names the SMTP server and port; ReceiveMail returns the send result and the
        ' received text, which must hold the subject header.
        Assert.Contains("Subject: Hello", ReceiveMail(port, Function() component.SendMailEx("a@crm.test", "b@crm.test", "Hello", "Body", "127.0.0.1", port, 0, "", "", False)))
        ' SendMail goes to port 25 of the server that SendMailEx set.
        Assert.Contains("Subject: Plain", ReceiveMail(25, Function() component.SendMail("a@crm.test", "b@crm.test", "Plain", "Body")))
    End Sub

    Private Shared Function FreePort() As Integer
        ' Binding port 0 lets the system pick an unused loopback port, which is read back and
        ' released for the caller.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>Runs send against a loopback SMTP server that takes one message; gives its result and the message.</summary>
    Private Shared Function ReceiveMail(ByVal port As Integer, ByVal send As Func(Of Integer)) As String
        ' The listener starts before send runs, so the client's connection is queued rather than
        ' refused.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim message As New Text.StringBuilder()
        ' One thread serves a single client with just enough SMTP: a 220 greeting, 250 for each
        ' command, 354 for DATA and 221 on QUIT.
        Dim server As New Thread(
            Sub()
                Using client As TcpClient = listener.AcceptTcpClient()
                    Dim reader As New StreamReader(client.GetStream())
                    Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    writer.WriteLine("220 test")
                    Dim line As String = reader.ReadLine()
                    ' Ends on QUIT or when the client closes the stream.
                    While line IsNot Nothing AndAlso line <> "QUIT"
                        If line = "DATA" Then
                            writer.WriteLine("354 go on")
                            line = reader.ReadLine()
                            ' Message lines are kept up to the lone dot that ends DATA; the 250
                            ' below then answers that dot.
                            While line <> "."
                                message.AppendLine(line)
                                line = reader.ReadLine()
                            End While
                        End If
                        writer.WriteLine("250 ok")
                        line = reader.ReadLine()
                    End While
                    writer.WriteLine("221 bye")
                End Using
            End Sub)
        server.Start()
        Dim result As Integer = send()
        ' The wait is capped at ten seconds so a client that never connects or never quits can't
        ' hang the test.
        server.Join(10000)
        listener.Stop()
        ' A send result of 0 gives "0 " followed by the received header and body lines.
        Return result & " " & message.ToString()
    End Function
End Class
