' Runs as a Windows service that wakes every 30 seconds, reads a schedule from the main XML
' config, keeps the entries whose IsTime reports true and groups them by ConfigId. For each group
' it loads that group's own config into the shared oneC_* fields, opens a COM automation session
' with those settings, and has it run an external Exchange processing file with a string listing
' the group's entries. Because the fields are shared, each group must run GetConfigById, then
' Init1C, then Exec1C, in that order. tickLock, startedOneC_Initialize and startTimeOneC keep a
' second tick or session from starting while one is open. Log lines go to MI1C.log beside the main
' config, and each service start moves the old log to a .bak file.
Imports System.ServiceProcess
Imports System.Configuration
Imports System.Configuration.Install
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Reflection

''' <summary>
''' The service host calls OnStart and OnStop; all exchange work then runs on timer threads.
''' </summary>
Public Class CRMDataExchangeService
	Inherits System.ServiceProcess.ServiceBase

#Region " Private vars "
	''' <summary>
	''' Connection settings for the group being processed. GetConfigById overwrites them for each
	''' group, so Init1C, Exec1C, OneC_ShutDown and WriteLog always see the group loaded last.
	''' </summary>
	Private oneC_Path As String
	Private oneC_User As String
	Private oneC_Pass As String
	Private oneC_FormPath As String
	Private oneC_Version As String
	Private oneC_Server As String
	Private oneC_SQLUserName As String
	Private oneC_SQLPassword As String
	Private oneC_IsSQL As String
	Private oneC_Ref As String

	Private myTimer As System.Timers.Timer
	''' <summary>
	''' Nothing until ReadSchedulerConfig first runs. GetConfigSchedulers treats Nothing as a reason
	''' to read the schedule even when no element is marked updated.
	''' </summary>
	Private scheduleres() As Schedulere
	''' <summary>
	''' Starts True so OnStart can log before the config is read; the WriteSrvLog key then overrides
	''' it. WriteLog calls made without checking this flag, such as those in the catch blocks of
	''' MyTimer_Elapsed and the config readers, still write.
	''' </summary>
	Private writeSrvLog As Boolean = True
	''' <summary>
	''' True only while a connect attempt runs; OneC_Initialize refuses to start another while it is
	''' set.
	''' </summary>
	Private startedOneC_Initialize As Boolean = False
	''' <summary>
	''' Holds the time the open session's connect started; DateTime.MinValue means no session is
	''' open.
	''' </summary>
	Private startTimeOneC As DateTime
	Private ReadOnly tickLock As New Object

#End Region

#Region " Construct/Destruct "

	Public Sub New()
		MyBase.New()

		' With AutoLog, ServiceBase writes its own start and stop entries to the Windows event
		' log, apart from MI1C.log.
		Me.AutoLog = True
		Me.ServiceName = "CRMDataExchangeService"
	End Sub


	' Dispose method for the service
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		MyBase.Dispose(disposing)
	End Sub
#End Region

#Region " Main entry point for service "

	<MTAThread()>
	Public Shared Sub Main()

		' ServiceBase.Run hands the instance to the service control manager and blocks until the
		' service stops.
		System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New CRMDataExchangeService})

	End Sub

#End Region

#Region " Service Event Handlers "
	Protected Overrides Sub OnStart(ByVal args() As String)
		' Runs first, so this run's log starts empty and the previous run's log is kept as
		' MI1C.log.bak.
		DeleteLog()

		' Loads the schedule before the timer exists. If this fails, scheduleres stays Nothing and
		' the first tick tries again.
		GetConfigSchedulers()
		CreateTimer()
		If writeSrvLog Then WriteLog("OnStart выполнена")

	End Sub

	Protected Overrides Sub OnStop()
		' Disposing the timer stops further Elapsed events.
		DisposeTimer()
		If writeSrvLog Then WriteLog("OnStop выполнена")
	End Sub
#End Region

#Region " Timer related "

	Private Sub CreateTimer()
		Me.myTimer = New System.Timers.Timer
		' 30 * 1000 ms gives a 30-second tick. The first Elapsed comes 30 seconds after enabling,
		' so the handler added below is attached in time.
		myTimer.Interval = 30 * 1000
		myTimer.Enabled = True
		AddHandler myTimer.Elapsed, AddressOf MyTimer_Elapsed
	End Sub

	Private Sub DisposeTimer()
		myTimer.Dispose()
	End Sub

	Public Sub MyTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

		' A tick that comes while the previous one still runs is skipped, since both would use
		' the same config fields, schedules and 1C session.
		If Not Monitor.TryEnter(tickLock) Then Return

		' Declared outside the Try so the catch can shut down whatever session the group being
		' processed opened.
		Dim trade As Object = Nothing
		Try

			' Re-reading on every tick lets edits to the main config that are marked updated="1"
			' take effect without a restart.
			GetConfigSchedulers()

			' If scheduleres is still Nothing, Array.FindAll throws ArgumentNullException, which
			' the catch below logs.
			Dim pickedScheduleres() As Schedulere = Array.FindAll(Of Schedulere)(scheduleres, AddressOf GetIsTimeScheduleres)

			'Fill exch
			Dim exch As New Dictionary(Of String, List(Of Schedulere))
			' Groups entries by ConfigId, so each config opens one session for all its due
			' entries. For example, ConfigIds "a", "", "a" give two groups: "a" with two entries
			' and "" with one.
			For Each shed As Schedulere In pickedScheduleres
				If Not exch.ContainsKey(shed.ConfigId) Then exch.Add(shed.ConfigId, New List(Of Schedulere))
				exch(shed.ConfigId).Add(shed)
			Next

			'Exec
			For Each exchId As KeyValuePair(Of String, List(Of Schedulere)) In exch
				If exchId.Value.Count > 0 Then
					' False means the group's config could not be read; that group is skipped and
					' later groups still run.
					If GetConfigById(exchId.Key) Then
						' Init1C returns Nothing when every attempt fails, and Exec1C then does
						' nothing for this group.
						trade = Init1C()
						Exec1C(exchId.Value, trade)
					End If
				End If
			Next

		Catch exp As Exception
			WriteLog(exp.ToString, True)
			' Covers exceptions that escape before Exec1C's own Finally. OneC_ShutDown accepts
			' Nothing and always clears startTimeOneC.
			OneC_ShutDown(trade)
			GC.Collect()
		Finally
			' Clearing the flag here stops one failed tick from blocking initialization on every
			' later tick.
			startedOneC_Initialize = False
			Monitor.Exit(tickLock)
		End Try


	End Sub

	''' <summary>
	''' Joins the group's entries into one batch string and passes it to the external processing's
	''' Test, or for versions not matched by a case, to an EvalExpr expression. The Finally always
	''' shuts the session down, so every group gets a fresh session.
	''' </summary>
	Private Sub Exec1C(ByVal sched As List(Of Schedulere), ByVal trade As Object)
		Dim result As String = ""

		If Not trade Is Nothing Then
			Try
				For i As Integer = 0 To sched.Count - 1
					' Each entry becomes two quote characters, then "SchemeName, CrmDbId,
					' ConfigId", then two quote characters, with commas between entries. Two
					' entries (S1,D1,C) and (S2,D2,C) give ""S1, D1, C"",""S2, D2, C"".
					result = IIf(result = "", result, result + ",") + """""" + sched(i).SchemeName + ", " + sched(i).CrmDbId + ", " + sched(i).ConfigId + """"""
				Next

				' The version chooses the call shape: 8.3 passes False as a second Create
				' argument, 8.2 does not, 8.1 uses ThisObject, and "8" uses ExternalProcessings
				' and ThisObject. Any other value, including the default "7", uses the expression
				' path.
				Select Case oneC_Version

					Case "8.3"
						If writeSrvLog Then WriteLog("MyTimer_Elapsed - batch = ExternalProcessings.Create(""" + oneC_FormPath _
							   + IIf(Right(oneC_FormPath, 1) = "\", "", "\") _
							   + "Exchange.epf"", False).Test()")

						' A backslash is added only when oneC_FormPath lacks a trailing one, so
						' "C:\forms" and "C:\forms\" both give "C:\forms\Exchange.epf".
						Dim resObj As [Object] = trade.ExternalDataProcessors.Create(oneC_FormPath _
							 + IIf(Right(oneC_FormPath, 1) = "\", "", "\") _
							 + "Exchange.epf", False)

						' Late-bound call: Test is resolved at run time on the COM object.
						Dim testResult As Integer = resObj.Test(result)
					Case "8.2"
						If writeSrvLog Then WriteLog("MyTimer_Elapsed - batch = ExternalProcessings.Create(""" + oneC_FormPath _
							   + IIf(Right(oneC_FormPath, 1) = "\", "", "\") _
							   + "Exchange.epf"").Test()")

						Dim resObj As [Object] = trade.ExternalDataProcessors.Create(oneC_FormPath _
							 + IIf(Right(oneC_FormPath, 1) = "\", "", "\") _
							 + "Exchange.epf")

						Dim testResult As Integer = resObj.Test(result)
					Case "8.1"
						If writeSrvLog Then WriteLog("MyTimer_Elapsed - batch = ExternalProcessings.Create(""" + oneC_FormPath _
							   + IIf(Right(oneC_FormPath, 1) = "\", "", "\") _
							   + "Exchange.epf"").ThisObject.Test()")


						Dim resObj As [Object] = trade.ExternalDataProcessors.Create(oneC_FormPath _
							 + IIf(Right(oneC_FormPath, 1) = "\", "", "\") _
							 + "Exchange.epf").ThisObject

						Dim testResult As Integer = resObj.Test(result)

					Case "8" ' для конфигурации "УправлениеТорговлей"
						If writeSrvLog Then WriteLog("MyTimer_Elapsed - batch = ExternalProcessings.Create(""" + oneC_FormPath _
							   + IIf(Right(oneC_FormPath, 1) = "\", "", "\") _
							   + "Exchange.epf"").ThisObject.Test()")


						Dim resObj As [Object] = trade.ExternalProcessings.Create(oneC_FormPath _
							 + IIf(Right(oneC_FormPath, 1) = "\", "", "\") _
							 + "Exchange.epf").ThisObject

						Dim testResult As Integer = resObj.Test(result)

					Case Else
						' Wraps the batch and the path of Exchange.ert into an expression string
						' that the session evaluates.
						result = "ОткрытьФорму(""Отчет"",""" + result + """,""" + oneC_FormPath + IIf(Right(oneC_FormPath, 1) = "\", "", "\") + "Exchange.ert"")"

						If writeSrvLog Then WriteLog("MyTimer_Elapsed - batch = " + result)
						trade.EvalExpr(result)


				End Select

			Catch exp As Exception
				' An error from the external call is logged only when writeSrvLog is on, and it
				' does not reach MyTimer_Elapsed's catch.
				If writeSrvLog Then WriteLog("MyTimer_Elapsed - " + exp.Message, True)
			Finally
				OneC_ShutDown(trade)
				GC.Collect()
			End Try

		End If

	End Sub

#End Region

#Region "OLE 1C processing"

	''' <summary>
	''' Returns the connected session, or Nothing when all attempts fail or OneC_Initialize refuses
	''' because a session or attempt is already marked as running.
	''' </summary>
	Private Function Init1C() As Object
		Dim trade As Object = Nothing

		Dim retryCount As Integer
		' Uses `And`, not `AndAlso`, so OneC_Initialize is called even when retryCount reaches
		' 5. That makes up to six attempts in total. A failed attempt shuts its session down,
		' so the next one connects again.
		Do While (Not OneC_Initialize(trade)) And retryCount < 5
			GC.Collect()
			retryCount += 1
		Loop

		Return trade
	End Function

	''' <summary>
	''' Euclid's algorithm gives the greatest common divisor. For (12, 8): 12 Mod 8 = 4, then (8,
	''' 4): 8 Mod 4 = 0, so the result is 4. A div of 0 throws DivideByZeroException.
	''' </summary>
	Private Function GetMaxComDiv(ByVal num As Integer, ByVal div As Integer) As Integer
		Dim res As Integer
		res = num Mod div
		If res = 0 Then
			res = div
		Else
			res = GetMaxComDiv(div, res)
		End If

		Return res
	End Function

	Public Function GetConfigPath() As String
		Dim executablePath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
		' Cuts the last 26 characters off the assembly's full path and appends the main config
		' file name.
		Return Left(executablePath, executablePath.Length - 26) + "WelveZa.config"
	End Function

	''' <summary>
	''' Returns the config file for one group, kept in a subfolder named by configId; for example,
	''' "shop" gives the folder's shop\WelveZa.config.
	''' </summary>
	Public Function GetConfigPath(ByVal configId As String) As String
		Dim executablePath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
		Dim executableFolder As String = Left(executablePath, executablePath.Length - 26)
		' An empty configId, as when the schedule has no configId attribute, makes
		' Path.Combine return the executable folder. That resolves to the main
		' WelveZa.config.
		Dim configIdFolder As String = Path.Combine(executableFolder, configId)
		Dim defaultFile As String = Path.Combine(executableFolder, "WelveZa.default.config")
		Dim configIdFile As String = Path.Combine(configIdFolder, "WelveZa.config")
		If Not Directory.Exists(configIdFolder) Then Directory.CreateDirectory(configIdFolder)
		' The first use of a configId creates its folder and seeds it from
		' WelveZa.default.config.
		If Not File.Exists(configIdFile) Then File.Copy(defaultFile, configIdFile)
		Return configIdFile
	End Function

	''' <summary>
	''' Masks every occurrence of both passwords before text is logged. For example,
	''' ";Usr=u;Pwd=abc" becomes ";Usr=u;Pwd=***" when oneC_Pass is "abc". Empty passwords are
	''' skipped.
	''' </summary>
	Private Function HideSecrets(ByVal text As String) As String
		If Not String.IsNullOrEmpty(oneC_Pass) Then text = Replace(text, oneC_Pass, "***")
		If Not String.IsNullOrEmpty(oneC_SQLPassword) Then text = Replace(text, oneC_SQLPassword, "***")
		Return text
	End Function

	''' <summary>
	''' Returns True only after a successful connect, and fills trade ByRef. Each 8.x branch builds
	''' its connection string the same way: a non-empty oneC_Path wins, then oneC_IsSQL = "1"
	''' selects the SQL form, and otherwise the server and Ref form is used.
	''' </summary>
	Public Function OneC_Initialize(ByRef trade As Object) As Boolean
		Dim Result As Boolean
		If startedOneC_Initialize Then
			If writeSrvLog Then WriteLog("OneC_Initialize уже запущена")
			Return False
		End If

		' A non-MinValue startTimeOneC marks an open session. OneC_ShutDown is the only place
		' that resets it; a failed connect calls it too.
		If startTimeOneC <> DateTime.MinValue Then
			If writeSrvLog Then WriteLog("1C уже запущена")
			Return False
		End If

		' Set before connecting. On success it stays set until OneC_ShutDown, which blocks new
		' sessions.
		startTimeOneC = Now
		startedOneC_Initialize = True

		Select Case oneC_Version

			Case "8.3"

				Dim conn As String = ";Usr=" + oneC_User + ";Pwd=" + oneC_Pass

				If oneC_Path.Length > 0 Then
					conn = "File=" + oneC_Path + conn
				ElseIf oneC_IsSQL = "1" Then
					conn = "DBSrvr=" + oneC_Server + ";DB=" + oneC_Ref + ";DBUID=" + oneC_SQLUserName + ";DBPwd=" + oneC_SQLPassword + conn
				Else
					' For example, an empty oneC_Path, oneC_IsSQL "", server "srv" and Ref "base"
					' give "Srvr=srv;Ref=base;Usr=...;Pwd=...".
					conn = "Srvr=" + oneC_Server + ";Ref=" + oneC_Ref + conn
				End If

				If writeSrvLog Then WriteLog("OneC_Initialize запущена - " + HideSecrets(conn))

				Try
					trade = CreateObject("V83.Application")

					WriteLog("V83.Application created")

					trade.Connect(conn)
					Result = True
					If writeSrvLog Then WriteLog("OneC_Initialize выполнена")
				Catch exp As Exception
					If writeSrvLog Then WriteLog("OneC_Initialize - " + exp.Message, True)
					OneC_ShutDown(trade)
				Finally
					startedOneC_Initialize = False
				End Try


			Case "8.2"

				Dim conn As String = ";Usr=" + oneC_User + ";Pwd=" + oneC_Pass

				If oneC_Path.Length > 0 Then
					conn = "File=" + oneC_Path + conn
				ElseIf oneC_IsSQL = "1" Then
					conn = "DBSrvr=" + oneC_Server + ";DB=" + oneC_Ref + ";DBUID=" + oneC_SQLUserName + ";DBPwd=" + oneC_SQLPassword + conn
				Else
					conn = "Srvr=" + oneC_Server + ";Ref=" + oneC_Ref + conn
				End If

				If writeSrvLog Then WriteLog("OneC_Initialize запущена - " + HideSecrets(conn))

				Try
					trade = CreateObject("V82.Application")

					WriteLog("V82.Application created")
					trade.Connect(conn)

					Result = True
					If writeSrvLog Then WriteLog("OneC_Initialize выполнена")
				Catch exp As Exception
					If writeSrvLog Then WriteLog("OneC_Initialize - " + exp.Message, True)
					OneC_ShutDown(trade)
				Finally
					startedOneC_Initialize = False
				End Try

			Case "8.1"

				Dim conn As String = ";Usr=" + oneC_User + ";Pwd=" + oneC_Pass

				If oneC_Path.Length > 0 Then
					conn = "File=" + oneC_Path + conn
				ElseIf oneC_IsSQL = "1" Then
					conn = "DBSrvr=" + oneC_Server + ";DB=" + oneC_Ref + ";DBUID=" + oneC_SQLUserName + ";DBPwd=" + oneC_SQLPassword + conn
				Else
					conn = "Srvr=" + oneC_Server + ";Ref=" + oneC_Ref + conn
				End If

				If writeSrvLog Then WriteLog("OneC_Initialize запущена - " + HideSecrets(conn))

				Try
					trade = CreateObject("V81.Application")
					trade.Connect(conn)

					Result = True
					If writeSrvLog Then WriteLog("OneC_Initialize выполнена")
				Catch exp As Exception
					If writeSrvLog Then WriteLog("OneC_Initialize - " + exp.Message, True)
					OneC_ShutDown(trade)
				Finally
					startedOneC_Initialize = False
				End Try


			Case "8"

				Dim conn As String = ";Usr=" + oneC_User + ";Pwd=" + oneC_Pass

				If oneC_Path.Length > 0 Then
					conn = "File=" + oneC_Path + conn
				ElseIf oneC_IsSQL = "1" Then
					' Version "8" uses SQLSrvr, SQLDB, SQLUID and SQLPwd where the newer versions
					' use DBSrvr, DB, DBUID and DBPwd.
					conn = "SQLSrvr=" + oneC_Server + ";SQLDB=" + oneC_Ref + ";SQLUID=" + oneC_SQLUserName + ";SQLPwd=" + oneC_SQLPassword + conn
				Else
					conn = "Srvr=" + oneC_Server + ";Ref=" + oneC_Ref + conn
				End If

				If writeSrvLog Then WriteLog("OneC_Initialize запущена - " + HideSecrets(conn))

				Try
					trade = CreateObject("V8.Application")

					trade.Connect(conn)

					Result = True
					If writeSrvLog Then WriteLog("OneC_Initialize выполнена")
				Catch exp As Exception
					If writeSrvLog Then WriteLog("OneC_Initialize - " + exp.Message, True)
					OneC_ShutDown(trade)
				Finally
					startedOneC_Initialize = False
				End Try

			Case Else
				' Versions not matched by a case are passed a command-line style string (/d path,
				' /n user, /p password) instead of a connection string.
				If writeSrvLog Then WriteLog(HideSecrets("OneC_Initialize запущена - " + "/d" + oneC_Path _
						   + " /n" + oneC_User + " /p" + oneC_Pass))

				Result = False
				Try
					trade = CreateObject("V77.Application")
					Dim rm As Integer = trade.rmtrade

					' A zero return from Initialize is turned into an exception, so it takes the
					' same catch and shutdown path as a COM error.
					If CInt(trade.Initialize(rm, ("/d" + (oneC_Path _
											+ (" /n" + (oneC_User + (" /p" + oneC_Pass))))), "NO_SPLASH_SHOW")) = 0 Then
						Throw New Exception("Ошибка инициализации OLE 1С!!!")
					End If

					Result = True
					If writeSrvLog Then WriteLog("OneC_Initialize выполнена")
				Catch exp As Exception
					If writeSrvLog Then WriteLog("OneC_Initialize - " + exp.Message, True)
					' As in the 8.x branches, this also resets startTimeOneC, so a retry can
					' start again.
					OneC_ShutDown(trade)
				Finally
					startedOneC_Initialize = False
				End Try

		End Select

		Return Result

	End Function

	''' <summary>
	''' 8.x sessions are closed with Terminate, others with ExitSystem(0). The Finally clears trade
	''' and startTimeOneC even when closing fails, so a failed shutdown never blocks the next
	''' OneC_Initialize.
	''' </summary>
	Public Function OneC_ShutDown(ByRef trade As Object) As Boolean

		Dim Result As Boolean = False
		Try
			If Not (trade Is Nothing) Then
				Select Case oneC_Version
					Case "8", "8.1", "8.2", "8.3"
						trade.Terminate()
					Case Else
						trade.ExitSystem(0)
				End Select
			End If

			If writeSrvLog Then WriteLog("OneC_ShutDown выполнена")
			Result = True
		Catch exp As System.Runtime.InteropServices.COMException When Left(oneC_Version, 1) = "8"
			If writeSrvLog Then WriteLog("OneC_ShutDown выполнена")
			Result = True
		Catch exp As Exception
			Result = False
			If writeSrvLog Then WriteLog("OneC_ShutDown - " + exp.Message, True)
		Finally
			trade = Nothing
			startTimeOneC = DateTime.MinValue
		End Try

		Return Result

	End Function

#End Region

#Region "Work with config"

	''' <summary>
	''' Fills the oneC_* fields from the group's config and returns False on any load or parse
	''' error. Missing 1CUserName, 1CPassword or 1CFormsDir, or for 8.x versions 1CServer or 1CRef,
	''' ends in a NullReferenceException that is caught here.
	''' </summary>
	Public Function GetConfigById(ByVal databaseId As String) As Boolean

		Dim xml As New XmlDocument
		Dim Result As Boolean = True

		Dim newsettings As XmlNode
		Dim settingsUpdated As Boolean = True

		Dim settingsWithoutVariable As Boolean = False

		' Called outside the Try, so an I/O error while creating the folder or copying the default
		' file goes to MyTimer_Elapsed's catch and ends the rest of that tick.
		Dim configPath As String = GetConfigPath(databaseId)

		Try
			xml.Load(configPath)

			' The settings are read on every call. SettingsUpdated only decides the write-back: a
			' missing key is added as 0, "0" skips saving, and any other value is reset to 0 and
			' saved.
			If xml.SelectSingleNode("//add[@key=""SettingsUpdated""]") Is Nothing Then
				settingsWithoutVariable = True
			ElseIf xml.SelectSingleNode("//add[@key=""SettingsUpdated""]").Attributes("value").Value = "0" Then
				settingsUpdated = False
			End If

			oneC_User = xml.SelectSingleNode("//configuration/appSettings/add[@key='1CUserName']").Attributes("value").Value.Trim()
			oneC_Pass = xml.SelectSingleNode("//configuration/appSettings/add[@key='1CPassword']").Attributes("value").Value.Trim()

			If (xml.SelectSingleNode("//configuration/appSettings/add[@key='1CVersion']") IsNot Nothing) Then
				oneC_Version = xml.SelectSingleNode("//configuration/appSettings/add[@key='1CVersion']").Attributes("value").Value.Trim()
			Else
				oneC_Version = "7" ' по умолчанию версия "7"
			End If

			' Optional keys that are absent leave the field empty, not with the value from the
			' previously loaded config.
			oneC_Path = ""
			oneC_SQLUserName = ""
			oneC_SQLPassword = ""
			oneC_IsSQL = ""
			If (xml.SelectSingleNode("//configuration/appSettings/add[@key='1CIBDir']") IsNot Nothing) Then
				oneC_Path = xml.SelectSingleNode("//configuration/appSettings/add[@key='1CIBDir']").Attributes("value").Value.Trim()
			End If


			If Left(oneC_Version, 1) = "8" Then
				oneC_Server = xml.SelectSingleNode("//configuration/appSettings/add[@key='1CServer']").Attributes("value").Value.Trim()
				oneC_Ref = xml.SelectSingleNode("//configuration/appSettings/add[@key='1CRef']").Attributes("value").Value.Trim()

				If (xml.SelectSingleNode("//configuration/appSettings/add[@key='1CSQLUserName']") IsNot Nothing) Then
					oneC_SQLUserName = xml.SelectSingleNode("//configuration/appSettings/add[@key='1CSQLUserName']").Attributes("value").Value.Trim()
				End If

				If (xml.SelectSingleNode("//configuration/appSettings/add[@key='1CSQLPassword']") IsNot Nothing) Then
					oneC_SQLPassword = xml.SelectSingleNode("//configuration/appSettings/add[@key='1CSQLPassword']").Attributes("value").Value.Trim()
				End If

				If (xml.SelectSingleNode("//configuration/appSettings/add[@key='1CIsSQL']") IsNot Nothing) Then
					oneC_IsSQL = xml.SelectSingleNode("//configuration/appSettings/add[@key='1CIsSQL']").Attributes("value").Value.Trim()
				End If

			End If

			' A path with spaces is quoted before it enters the connection string; for example,
			' C:\My Base becomes "C:\My Base".
			If InStr(oneC_Path, " ") > 0 Then oneC_Path = """" + oneC_Path + """"

			' автоматически прописывается при установке всегда корректное значение
			oneC_FormPath = xml.SelectSingleNode("//configuration/appSettings/add[@key='1CFormsDir']").Attributes("value").Value.Trim()

			If settingsUpdated Then

				' The write-back edits a freshly loaded copy of the file, not the document the
				' settings were read from.
				xml = New XmlDocument
				xml.Load(configPath)

				If settingsWithoutVariable Then
					'We need to create variable for next time. If we won't - the service will read setting every time
					newsettings = xml.CreateNode(XmlNodeType.DocumentFragment, "", "")
					newsettings.InnerXml = "<add key=""SettingsUpdated"" value=""0"" />"
					xml.SelectSingleNode("//appSettings").AppendChild(newsettings)

				End If

				' The integer 0 is converted to the attribute string "0".
				xml.SelectSingleNode("//configuration/appSettings/add[@key='SettingsUpdated']").Attributes("value").Value = 0
				xml.Save(configPath)
			End If
		Catch ex As Exception
			WriteLog(ex.Message, True)
			Result = False
		End Try

		Return Result

	End Function

	''' <summary>
	''' Refreshes writeSrvLog on every call and reloads the schedule only when needed. After a
	''' reload, it clears the updated flag on the first scheduleres element and saves the main
	''' config.
	''' </summary>
	Public Function GetConfigSchedulers() As Boolean
		Dim xml As New XmlDocument
		Dim Result As Boolean = True
		Dim needSave As Boolean = True
		Dim configPath As String = GetConfigPath()

		Try
			xml.Load(configPath)
			'logfile
			If xml.SelectSingleNode("//configuration/appSettings/add[@key='WriteSrvLog']") IsNot Nothing Then
				' Any nonzero number turns logging on; a non-numeric value throws, so Result is
				' False and the schedule is not checked.
				writeSrvLog = CInt(xml.SelectSingleNode("//configuration/appSettings/add[@key='WriteSrvLog']").Attributes("value").Value.Trim()) <> 0
			End If
			'has config changes or schedule isn't read
			If (xml.SelectNodes("//scheduleres[@updated=""1""]").Count > 0 _
			 Or scheduleres Is Nothing) Then
				' Reads when any scheduleres element has updated="1" or nothing has been loaded
				' yet.
				ReadSchedulerConfig(xml)
			Else
				needSave = False
			End If

			If needSave Then
				' If the first scheduleres element has no updated attribute, this throws after the
				' schedule was already replaced, so the file is not saved and Result is False.
				xml.SelectSingleNode("//scheduleres").Attributes("updated").Value = 0
				xml.Save(configPath)
			End If
		Catch ex As Exception
			WriteLog(ex.Message, True)
			Result = False
		End Try
		Return Result
	End Function

	''' <summary>
	''' Rebuilds scheduleres from every schedulere element in document order. A positive period
	''' creates an AdvansedSchedulere; an empty or zero period creates a plain Schedulere with only
	''' a begin time.
	''' </summary>
	Private Sub ReadSchedulerConfig(ByVal conf As XmlDocument)
		Dim i As Integer = 0
		Dim schedNode As XmlNode
		Dim period As String
		Dim schedulereList As XmlNodeList

		schedulereList = conf.SelectNodes("//schedulere")
		' With no schedulere elements this makes an empty array, since the upper bound becomes -1.
		ReDim scheduleres(schedulereList.Count - 1)

		For Each schedNode In schedulereList
			period = schedNode.Attributes("period").Value.Trim()
			If period = "" Then period = "0"
			If CInt(period) > 0 Then
				' The period is multiplied by 60 when periodUnit is "hour" and kept as is
				' otherwise; for example, period "2" in hours passes 120.
				scheduleres(i) = New AdvansedSchedulere(CInt(schedNode.Attributes("id").Value), _
				 schedNode.Attributes("schemeName").Value, _
				 schedNode.Attributes("beginTime").Value, _
				 schedNode.Attributes("endTime").Value, _
				 CInt(CInt(period) * IIf(schedNode.Attributes("periodUnit").Value = "hour", 60, 1)), _
				 schedNode.Attributes("CRMDbId").Value _
				 , If(schedNode.Attributes("configId") Is Nothing, "", schedNode.Attributes("configId").Value) _
				)

			Else
				scheduleres(i) = New Schedulere(CInt(schedNode.Attributes("id").Value), _
				   schedNode.Attributes("schemeName").Value, _
				   schedNode.Attributes("beginTime").Value, _
				   schedNode.Attributes("CRMDbId").Value _
				   , If(schedNode.Attributes("configId") Is Nothing, "", schedNode.Attributes("configId").Value) _
				  )
			End If

			i = i + 1
		Next

	End Sub

	''' <summary>
	''' Shared predicate for Array.FindAll in MyTimer_Elapsed; it keeps an entry when its IsTime is
	''' true.
	''' </summary>
	Friend Shared Function GetIsTimeScheduleres(ByVal val As Schedulere) As Boolean
		Return val.IsTime
	End Function

#End Region

#Region "Write log"

	Private Sub DeleteLog()
		Dim configPath As String = GetConfigPath()
		' 14 is the length of "WelveZa.config", so the log is written next to the main
		' config file.
		configPath = Left(configPath, configPath.Length - 14) + "MI1C.log"

		' Only one backup is kept: the old .bak is deleted before the current log is renamed to
		' it.
		If File.Exists(configPath + ".bak") Then File.Delete(configPath + ".bak")
		If File.Exists(configPath) Then File.Move(configPath, configPath + ".bak")

	End Sub

	''' <summary>
	''' Opens, appends and closes the log on every call, using windows-1251 so the Cyrillic messages
	''' are stored in that code page. Error entries also dump the current settings, with the
	''' password masked, and every schedule entry.
	''' </summary>
	Private Sub WriteLog(ByVal logMessage As String, Optional ByVal isError As Boolean = False)
		Dim configPath As String = GetConfigPath()
		configPath = Left(configPath, configPath.Length - 14) + "MI1C.log"

		Dim w As New StreamWriter(configPath, True, System.Text.Encoding.GetEncoding("windows-1251"))
		Try
			w.WriteLine("{0} {1}: {2}", DateTime.Now.ToLongTimeString, _
											DateTime.Now.ToLongDateString(), _
											logMessage)
			If isError Then

				w.WriteLine("Переменные:")
				w.WriteLine("{0} = {1}", "oneC_FormPath", oneC_FormPath)
				w.WriteLine("{0} = {1}", "oneC_Path", oneC_Path)
				w.WriteLine("{0} = {1}", "oneC_User", oneC_User)
				w.WriteLine("{0} = {1}", "oneC_Pass", "***")

				If scheduleres Is Nothing Then
					w.WriteLine("{0} = {1}", "exchanges", "Nothing")
				Else
					w.WriteLine("{0}:", "exchanges")
					Dim i As Integer = 0
					While i <= scheduleres.Length - 1
						w.WriteLine("   {0} = {1}", "Id", scheduleres(i).Id)
						w.WriteLine("   {0} = {1}", "SchemeName", scheduleres(i).SchemeName)
						w.WriteLine("   {0} = {1}", "BeginTime", scheduleres(i).BeginTime)
						w.WriteLine()

						i = i + 1
					End While

				End If
			End If
		Finally
			w.Close()
		End Try
	End Sub

#End Region

End Class
