' Models schedule entries that decide, when polled, whether a scheme should run in the current
' minute. Schedulere fires once a day at BeginTime. AdvansedSchedulere repeats every Period
' minutes after BeginTime up to EndTime, or falls back to the base rule when Period is 0. Times
' are stored rounded to whole minutes, and reading IsTime records LastAction, so it returns True
' at most once per rounded minute for each object. Instances sort by Id.
Imports System

Friend Class Schedulere
    Implements IComparable

' The condition to define a time in a day.
    Public Sub New(ByVal id As Integer, ByVal schemeName As String, ByVal beginTime As String, ByVal crmDbId As String, ByVal configId As String)

        ' Objects have to match to the method signature.
        _id = id
        _crmDbId = crmDbId
        Me.SchemeName = schemeName
        ' Text such as "8:30" is parsed to 08:30 before rounding, and a value without a colon
        ' becomes zero.
        Me.BeginTime = StringToTimeSpan(beginTime)
        _configId = configId
    End Sub
    Public Sub New(ByVal id As Integer, ByVal schemeName As String, ByVal beginTime As TimeSpan, ByVal crmDbId As String, ByVal configId As String)

        ' Objects have to match to the method signature.
        _id = id
        _crmDbId = crmDbId
        Me.SchemeName = schemeName
        Me.BeginTime = beginTime
        _configId = configId
    End Sub
    '  The ID of the schedulere
    Public ReadOnly Property Id() As Integer
        Get
            Return _id
        End Get
    End Property

    ' the name of the scheme used in schedulere
    Private _schemeName As String
    Public Property SchemeName() As String
        Get
            Return _schemeName
        End Get
        Set(ByVal value As String)
            _schemeName = value
        End Set
    End Property

    '  the time for when to execute the scheme
    Private _beginTime As TimeSpan
    Public Property BeginTime() As TimeSpan
        Get
            Return _beginTime
        End Get
        Set(ByVal value As TimeSpan)
            ' The value is stored rounded to the whole minute so that IsTime can compare it with
            ' the rounded current time.
            _beginTime = RoundTime(value)
        End Set
    End Property

    ' Last action taken
    Private _lastAction As DateTime
    ''' <summary>
    ''' LastAction starts as DateTime.MinValue, so the first matching check always passes the
    ''' already-ran test.
    ''' </summary>
    Protected Property LastAction() As DateTime
        Get
            Return _lastAction
        End Get
        Set(ByVal value As DateTime)
            _lastAction = value
        End Set
    End Property

    Private _configId As String
    Public Property ConfigId() As String
        Get
            Return _configId
        End Get
        Set(ByVal value As String)
            _configId = value
        End Set
    End Property

    ' Returns true if the condition is met to execute the scheme

    Public Overridable ReadOnly Property IsTime() As Boolean
        Get
            ' Initialize result
            Dim isTimeValue As Boolean = False

            ' Get current time
            Dim currentTime As DateTime = Now
            Dim roundedNow As TimeSpan = RoundTime(currentTime.TimeOfDay)

            ' This fires when the rounded clock minute equals BeginTime, unless LastAction already
            ' falls on the same date and rounded minute. For example, with BeginTime 09:15 it
            ' fires at the first read from just after 09:14:30 to 09:15:30, and later reads in
            ' that window return False.
            If (roundedNow.TotalMinutes = BeginTime.TotalMinutes) And Not ((LastAction.Date = currentTime.Date) And ((RoundTime(LastAction.TimeOfDay) = RoundTime(currentTime.TimeOfDay)))) Then
                ' Because the getter has this side effect, polling it twice in one minute returns
                ' True only once.
                LastAction = currentTime
                isTimeValue = True  ' It is Time!
            End If

            Return isTimeValue
        End Get
    End Property

    Private ReadOnly _id As Integer
    Private ReadOnly _crmDbId As String

    Public ReadOnly Property CrmDbId() As String
        Get
            Return _crmDbId
        End Get
    End Property

    Protected Function RoundTime(ByVal value As TimeSpan) As TimeSpan
        ' CInt rounds half to even, so 630.5 minutes becomes 630 and 631.5 becomes 632. A time of
        ' day from 23:59:30 onward rounds to 1440 minutes.
        Return New TimeSpan(0, CInt(value.TotalMinutes), 0)
    End Function

#Region "IComparable Members"

    ' Compare two schedulere objects
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        If Not (TypeOf obj Is Schedulere) Then
            Throw New ArgumentException("object is not a Schedulere")
        End If
        ' obj is read late-bound, and ordering is by Id alone.
        Return _id.CompareTo(obj.Id)
    End Function

#End Region

#Region "Static Helpers"

    Protected Shared Function MyCInt(ByVal value As String) As Integer
        Dim result As Integer = 0
        Try
            ' Any value that cannot be converted, including an empty string, yields 0.
            result = CInt(value)
        Catch
        End Try
        Return result
    End Function

    Protected Shared Function StringToTimeSpan(ByVal value As String) As TimeSpan
        Dim pos As Integer = InStr(value, ":")
        Dim mm As String = ""
        Dim hh As String = ""
        If pos <> 0 Then
            ' Text after the first colon is taken as the minutes and text before it as the hours,
            ' so "7:05" gives 7 h 5 min. Without a colon both stay empty and the result is zero.
            mm = Mid(value, pos + 1).Trim
            hh = Left(value, pos - 1).Trim
        End If
        Return New TimeSpan(MyCInt(hh), MyCInt(mm), 0)
    End Function

#End Region

End Class

Friend Class AdvansedSchedulere
    Inherits Schedulere

    ' The condition to define a time in a day.
    Public Sub New(ByVal id As Integer, ByVal schemeName As String, ByVal beginTime As TimeSpan, ByVal endTime As TimeSpan, ByVal period As Integer, ByVal crmDbId As String, ByVal configId As String)
        MyBase.New(id, schemeName, beginTime, crmDbId, configId)

        ' Objects have to match to the method signature.
        Me.Period = period
        Me.EndTime = endTime
    End Sub

    Public Sub New(ByVal id As Integer, ByVal schemeName As String, ByVal beginTime As String, ByVal endTime As String, ByVal period As Integer, ByVal crmDbId As String, ByVal configId As String)
        MyBase.New(id, schemeName, StringToTimeSpan(beginTime), crmDbId, configId)

        ' Objects have to match to the method signature.
        Me.Period = period
        Me.EndTime = StringToTimeSpan(endTime)
    End Sub

    Private _Period As Integer
    Public Property Period() As Integer
        Get
            Return _Period
        End Get
        Set(ByVal value As Integer)
            _Period = value
        End Set
    End Property

    Private _EndTime As TimeSpan
    Public Property EndTime() As TimeSpan
        Get
            Return _EndTime
        End Get
        Set(ByVal value As TimeSpan)
            _EndTime = RoundTime(value)
        End Set
    End Property

    Public Overrides ReadOnly Property IsTime() As Boolean
        Get
            ' Initialize result
            Dim isTimeValue As Boolean = False

            ' Get current time
            Dim currentTime As DateTime = Now
            Dim roundedNow As TimeSpan = RoundTime(currentTime.TimeOfDay)

            ' A zero Period means a single daily run, which the base rule handles.
            If Me.Period = 0 Then
                isTimeValue = MyBase.IsTime
            ElseIf ((roundedNow.TotalMinutes - BeginTime.TotalMinutes) Mod Me.Period = 0) And ((roundedNow <= EndTime) Or EndTime.TotalMinutes = 0) And roundedNow.TotalMinutes - BeginTime.TotalMinutes > 0 And Not ((LastAction.Date = currentTime.Date) And ((RoundTime(LastAction.TimeOfDay) = RoundTime(currentTime.TimeOfDay)))) Then
                LastAction = currentTime
                isTimeValue = True  ' It is Time!
            End If

            Return isTimeValue
        End Get
    End Property
End Class
