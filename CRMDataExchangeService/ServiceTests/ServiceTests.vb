Imports System.IO
Imports System.Threading
Imports Xunit

Public Class ServiceTests
    ''' <summary>
    ''' The service assembly sits in the same folder as the add-in, so these tests write there the
    ''' WelveZa.config files the service reads.
    ''' </summary>
    Private ReadOnly folder As String = Path.GetDirectoryName(GetType(CRMDataExchangeService.CRMDataExchangeService).Assembly.Location)

    Private Function ConfigFile() As String
        Return Path.Combine(folder, "WelveZa.config")
    End Function

    ''' <summary>Writes the main WelveZa.config from the default one, with settings replaced (Nothing drops one) and schedules added.</summary>
    Private Sub WriteConfig(ByVal file As String, ByVal schedules As String, ByVal ParamArray settings() As String)
        ' Each call starts over from the default text, so nothing carries over from an earlier
        ' test.
        Dim text As String = System.IO.File.ReadAllText(Path.Combine(folder, "WelveZa.default.config"))
        For i As Integer = 0 To settings.Length - 1 Step 2
            ' Settings come as key, value pairs; the regex swaps the whole add element of that
            ' key, or removes it when the value is Nothing. A key absent from the default file
            ' matches nothing and isn't added.
            text = System.Text.RegularExpressions.Regex.Replace(text, "<add key=""" & settings(i) & """ value=""[^""]*"" />", If(settings(i + 1) Is Nothing, "", "<add key=""" & settings(i) & """ value=""" & settings(i + 1) & """ />"))
        Next
        ' Schedules replace the default's empty scheduleres element and carry updated 1, as a
        ' newly written schedule does.
        System.IO.File.WriteAllText(file, text.Replace("<scheduleres updated=""1"" />", "<scheduleres updated=""1"">" & schedules & "</scheduleres>"))
    End Sub

    Private Shared Function Schedule(ByVal id As Integer, ByVal scheme As String, ByVal beginTime As TimeSpan, ByVal period As String, Optional ByVal periodUnit As String = "min", Optional ByVal endTime As String = "", Optional ByVal configId As String = "") As String
        ' The database id is db followed by the schedule id, so schedule 4 runs as db4 in the
        ' expected 1C calls; beginTime is written as hh:mm.
        Return String.Format("<schedulere id=""{0}"" schemeName=""{1}"" beginTime=""{2:hh\:mm}"" endTime=""{3}"" period=""{4}"" periodUnit=""{5}"" CRMDbId=""db{0}"" configId=""{6}"" />", id, scheme, beginTime, endTime, period, periodUnit, configId)
    End Function

    ''' <summary>The current minute as the schedules round it, away from the half minute where rounding flips and from 24:00.</summary>
    Private Shared Function ThisMinute() As TimeSpan
        ' Within a second of the half minute, CInt below could round to a different minute than
        ' the tick that follows; past 1439.4 minutes (23:59:24) it would round to 1440 minutes, a
        ' whole day rather than a time of day.
        While Math.Abs(Now.Second + Now.Millisecond / 1000.0 - 30) < 1 OrElse Now.TimeOfDay.TotalMinutes > 1439.4
            Thread.Sleep(500)
        End While
        ' At 10:15:40 the total is 615.67 minutes, and CInt gives 616, that is 10:16.
        Return New TimeSpan(0, CInt(Now.TimeOfDay.TotalMinutes), 0)
    End Function

    ''' <summary>What the 1C stand-in prints while the action runs.</summary>
    Private Shared Function OneCCalls(ByVal action As Action) As String
        Dim saved As TextWriter = Console.Out
        Dim captured As New StringWriter()
        ' Console.Out is swapped before the action and restored in Finally even if the action
        ' throws, so later tests print normally.
        Console.SetOut(captured)
        Try
            action()
        Finally
            Console.SetOut(saved)
        End Try
        Return captured.ToString()
    End Function

    <Fact>
    Public Sub RunsAsServiceUnderMonoService()
        ' No schedules, so the run only starts and stops the service.
        WriteConfig(ConfigFile(), "")
        Dim log As String = Path.Combine(folder, "MI1C.log")
        ' The existing log must be kept as MI1C.log.bak when the service starts.
        System.IO.File.WriteAllText(log, "old log")
        ' mono-service runs the service in the foreground with its own lock file; UseShellExecute
        ' False starts the process directly, so its Id is known for the kill below.
        Dim service As Process = Process.Start(New ProcessStartInfo("mono-service", "--no-daemon -l:" & Path.Combine(folder, "service.lock") & " " & Path.Combine(folder, "CRMDataExchangeService.exe")) With {.UseShellExecute = False})
        Try
            Dim deadline As DateTime = Now.AddSeconds(30)
            ' Waits at most 30 seconds for OnStart to reach the log; stopping the service earlier
            ' would miss it.
            While Not (System.IO.File.Exists(log) AndAlso System.IO.File.ReadAllText(log).Contains("OnStart")) AndAlso Now < deadline
                Thread.Sleep(200)
            End While
        Finally
            ' kill with no signal option sends SIGTERM; the checks below expect OnStop in the log
            ' once the process has exited.
            Process.Start("kill", service.Id.ToString()).WaitForExit()
            Assert.True(service.WaitForExit(30000))
        End Try

        Assert.Equal("old log", System.IO.File.ReadAllText(log & ".bak"))
        ' The log is decoded as windows-1251; the words checked are plain ASCII.
        Dim lines As String = System.IO.File.ReadAllText(log, System.Text.Encoding.GetEncoding("windows-1251"))
        Assert.Contains("OnStart", lines)
        Assert.Contains("OnStop", lines)
        ' Starting the service leaves the main config's updated flag at 0.
        Assert.Contains("<scheduleres updated=""0""", System.IO.File.ReadAllText(ConfigFile()))
    End Sub

    <Fact>
    Public Sub TickRunsDueSchedulesIn1CGroupedByConfig()
        ' Schedules 1, 2 and 4 begin this minute and 3 five minutes later, so only 3 is left out
        ' of this tick.
        Dim minute As TimeSpan = ThisMinute()
        Dim other As String = Path.Combine(folder, "second")
        ' Removing the second folder makes GetConfigPath seed it anew before WriteConfig
        ' overwrites it.
        If Directory.Exists(other) Then Directory.Delete(other, True)
        WriteConfig(ConfigFile(), Schedule(1, "Goods", minute, "") & Schedule(2, "Prices", minute, "") &
                    Schedule(3, "Later", minute.Add(TimeSpan.FromMinutes(5)), "") & Schedule(4, "Stock", minute, "", configId:="second"),
                    "1CIBDir", "/tmp", "1CUserName", "u", "1CPassword", "p", "1CFormsDir", "/srv/forms")
        ' The second config names no file database, so it must not take the first one's.
        WriteConfig(New CRMDataExchangeService.CRMDataExchangeService().GetConfigPath("second"), "", "1CIBDir", Nothing, "1CServer", "srv", "1CRef", "ref")

        ' A tick on a new instance reads the main config and runs every due schedule.
        Dim calls As String = OneCCalls(Sub() Call New CRMDataExchangeService.CRMDataExchangeService().MyTimer_Elapsed(Nothing, Nothing))

        ' One session per configuration, in this order: connect, load Exchange.epf from the forms
        ' folder, one Test call naming every due scheme, then Terminate. The second config sets no
        ' forms folder or user, so the default folder and empty credentials show.
        Assert.Equal(String.Join(Environment.NewLine, {
            "V83.Application.Connect(File=/tmp;Usr=u;Pwd=p)",
            "V83.Application.ExternalDataProcessors.Create(/srv/forms\Exchange.epf, False)",
            "V83.Application.Test(""""Goods, db1, """",""""Prices, db2, """")",
            "V83.Application.Terminate()",
            "V83.Application.Connect(Srvr=srv;Ref=ref;Usr=;Pwd=)",
            "V83.Application.ExternalDataProcessors.Create(D:\CRMDES\Forms\Exchange.epf, False)",
            "V83.Application.Test(""""Stock, db4, second"""")",
            "V83.Application.Terminate()", ""}), calls)
        ' The tick also leaves updated at 0.
        Assert.Contains("<scheduleres updated=""0""", System.IO.File.ReadAllText(ConfigFile()))
    End Sub

    <Theory>
    <InlineData("8.3", "/tmp", "1", "V83.Application.Connect(File=/tmp;Usr=u;Pwd=p)")>
    <InlineData("8.3", Nothing, "0", "V83.Application.Connect(Srvr=srv;Ref=ref;Usr=u;Pwd=p)")>
    <InlineData("8.2", "", "1", "V82.Application.Connect(DBSrvr=srv;DB=ref;DBUID=su;DBPwd=sp;Usr=u;Pwd=p)")>
    <InlineData("8.1", "", "0", "V81.Application.Connect(Srvr=srv;Ref=ref;Usr=u;Pwd=p)")>
    <InlineData("8", "", "1", "V8.Application.Connect(SQLSrvr=srv;SQLDB=ref;SQLUID=su;SQLPwd=sp;Usr=u;Pwd=p)")>
    <InlineData("7.7", "/srv/ib", "0", "V77.Application.Initialize(0, /d/srv/ib /nu /pp, NO_SPLASH_SHOW)")>
    Public Sub ConnectsByVersion(ByVal version As String, ByVal ibDir As String, ByVal isSql As String, ByVal expected As String)
        Dim service As New CRMDataExchangeService.CRMDataExchangeService()
        ' Passing Nothing for 1CIBDir removes it, so that 8.3 row connects by server and ref
        ' instead of by file.
        WriteConfig(service.GetConfigPath("versions"), "", "1CVersion", version, "1CIBDir", ibDir, "1CIsSQL", isSql, "1CUserName", "u", "1CPassword", "p",
                    "1CServer", "srv", "1CRef", "ref", "1CSQLUserName", "su", "1CSQLPassword", "sp")
        ' GetConfigById loads the versions config into the instance that OneC_Initialize then
        ' uses.
        Assert.True(service.GetConfigById("versions"))

        Dim trade As Object = Nothing
        ' A file folder gives the File form for 8.3 even with 1CIsSQL 1; with no folder, 1CIsSQL 1
        ' picks the SQL form for 8.2 and 8; 7.7 uses Initialize with the folder after /d.
        Dim calls As String = OneCCalls(Sub() Assert.True(service.OneC_Initialize(trade)))

        Assert.Contains(expected, calls)
        ' trade is filled through the ByRef argument on success.
        Assert.NotNull(trade)
    End Sub

    <Fact>
    Public Sub FailedConnectIsShutDownSoTheNextOneConnects()
        Dim service As New CRMDataExchangeService.CRMDataExchangeService()
        WriteConfig(service.GetConfigPath("retry"), "", "1CIBDir", "/nonexistent/ib")
        Assert.True(service.GetConfigById("retry"))
        Dim trade As Object = Nothing
        ' A connect to a folder that doesn't exist returns False and still calls Terminate.
        Assert.Contains("V83.Application.Terminate()", OneCCalls(Sub() Assert.False(service.OneC_Initialize(trade))))

        WriteConfig(service.GetConfigPath("retry"), "", "1CIBDir", "/tmp")
        ' The same instance reloads the config and must connect after the failure; user and
        ' password are empty because the default config supplies none.
        Assert.True(service.GetConfigById("retry"))
        Assert.Contains("V83.Application.Connect(File=/tmp;Usr=;Pwd=)", OneCCalls(Sub() Assert.True(service.OneC_Initialize(trade))))
    End Sub

    <Fact>
    Public Sub AdvancedScheduleRunsEveryPeriodAfterBeginUpToEnd()
        Dim minute As TimeSpan = ThisMinute()
        ' Begin times an hour back would fall on the previous day.
        If minute.TotalMinutes < 61 Then Return
        Dim ago As Func(Of Integer, TimeSpan) = Function(m) minute.Subtract(TimeSpan.FromMinutes(m))
        ' Traced at this minute: Every5 began 10 minutes ago, two whole periods, so it is due; 10
        ' isn't a multiple of 3, so Every3 isn't; Hourly began exactly one hour ago; Ended's end
        ' time passed a minute ago; NotYet begins now with no period elapsed.
        WriteConfig(ConfigFile(), Schedule(1, "Every5", ago(10), "5") & Schedule(2, "Every3", ago(10), "3") &
                    Schedule(3, "Hourly", ago(60), "1", "hour") & Schedule(4, "Ended", ago(10), "5", endTime:=ago(1).ToString("hh\:mm")) &
                    Schedule(5, "NotYet", minute, "5"))

        Dim calls As String = OneCCalls(Sub() Call New CRMDataExchangeService.CRMDataExchangeService().MyTimer_Elapsed(Nothing, Nothing))

        ' Exactly Every5 and Hourly must be listed, in id order, in one Test call; anything
        ' between or after them would break the match.
        Assert.Contains("V83.Application.Test(""""Every5, db1, """",""""Hourly, db3, """")", calls)
    End Sub

    <Fact>
    Public Sub BlankPeriodRunsOnceAtBeginTime()
        ' A period of one space counts as blank, making the schedule a single run at its begin
        ' time.
        WriteConfig(ConfigFile(), Schedule(1, "Once", ThisMinute(), " "))
        Dim service As New CRMDataExchangeService.CRMDataExchangeService()

        Assert.Contains("Test(""""Once, db1, """")", OneCCalls(Sub() service.MyTimer_Elapsed(Nothing, Nothing)))
        ' A second tick of the same instance in the same minute must not run it again.
        Assert.DoesNotContain("Test(", OneCCalls(Sub() service.MyTimer_Elapsed(Nothing, Nothing)))
    End Sub

    <Fact>
    Public Sub ConfigOfNewConfigIdIsSeededFromDefault()
        Dim seeded As String = Path.Combine(folder, "seeded")
        If Directory.Exists(seeded) Then Directory.Delete(seeded, True)

        ' GetConfigPath creates the folder and copies the default file when the config doesn't
        ' exist yet.
        Dim file As String = New CRMDataExchangeService.CRMDataExchangeService().GetConfigPath("seeded")

        Assert.Equal(Path.Combine(seeded, "WelveZa.config"), file)
        ' The seeded file must hold exactly the default text.
        Assert.Equal(System.IO.File.ReadAllText(Path.Combine(folder, "WelveZa.default.config")), System.IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub ReverserSortsDescendingIgnoringCase()
        Dim names() As String = {"b", "C", "a"}
        ' Case is ignored, so C compares as c and sorts ahead of b and a in descending order.
        Array.Sort(names, New CRMDataExchangeService.myReverserClass())
        Assert.Equal({"C", "b", "a"}, names)
    End Sub
End Class
