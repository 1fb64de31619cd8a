''' <summary>
''' Plays the part of 1C:Enterprise, the host program that loads the WelveZa add-in and can't be
''' had here: it creates the add-in and registers it as 1C does, calls each method named on the
''' command line with its arguments, and prints what comes back.
''' Usage: HostExample.exe method [arguments] [-- method [arguments]]...
''' </summary>
Module Host
    ''' <summary>The host's connection object, kept by the add-in for events and the status line.</summary>
    Private Class Connection
        Implements AddIn.IAsyncEvent, AddIn.IStatusLine

        Public Sub SetEventBufferDepth(ByVal depth As Integer) Implements AddIn.IAsyncEvent.SetEventBufferDepth
        End Sub

        Public Sub GetEventBufferDepth(ByRef depth As Long) Implements AddIn.IAsyncEvent.GetEventBufferDepth
        End Sub

        Public Sub ExternalEvent(ByVal source As String, ByVal message As String, ByVal data As String) Implements AddIn.IAsyncEvent.ExternalEvent
            Console.Error.WriteLine("Event {0}: {1} {2}", source, message, data)
        End Sub

        Public Sub CleanBuffer() Implements AddIn.IAsyncEvent.CleanBuffer
        End Sub

        Public Sub SetStarusLine(ByVal bstrStatusLine As String) Implements AddIn.IStatusLine.SetStarusLine
            Console.Error.WriteLine("Status: {0}", bstrStatusLine)
        End Sub

        Public Sub ResetStatusLine() Implements AddIn.IStatusLine.ResetStatusLine
        End Sub
    End Class

    Function Main(ByVal args() As String) As Integer
        ' Calls are separated by "--"; one add-in serves them all, as in a 1C session.
        Dim calls As New List(Of String())
        Dim first As Integer = 0
        For i As Integer = 0 To args.Length
            If i = args.Length OrElse args(i) = "--" Then
                calls.Add(args.Skip(first).Take(i - first).ToArray())
                first = i + 1
            End If
        Next
        For Each callArgs As String() In calls
            Dim declared As Reflection.MethodInfo = If(callArgs.Length = 0, Nothing, GetType(AddIn.IMyComponent).GetMethod(callArgs(0)))
            If declared Is Nothing OrElse declared.GetParameters().Length <> callArgs.Length - 1 Then
                Console.Error.WriteLine("Usage: HostExample.exe method [arguments] [-- method [arguments]]..., methods of IMyComponent with all their arguments")
                Return 1
            End If
        Next

        Dim component As New AddIn.WelveZa()
        component.Init(New Connection())
        Dim info(0) As Object
        component.GetInfo(info)
        Dim extensionName As String = ""
        component.RegisterExtensionAs(extensionName)
        Console.Error.WriteLine("Add-in {0}, interface version {1}", extensionName, info(0))

        For Each callArgs As String() In calls
            CallMethod(component, callArgs)
        Next
        Return 0
    End Function

    Private Sub CallMethod(ByVal component As AddIn.WelveZa, ByVal args() As String)
        Dim methodNum, paramCount As Integer
        Dim hasRetVal As Boolean
        component.FindMethod(args(0), methodNum)
        component.GetNParams(methodNum, paramCount)
        component.HasRetVal(methodNum, hasRetVal)

        ' A 1C script passes numbers and booleans as such, so each argument takes the type the
        ' method declares.
        Dim declared() As Reflection.ParameterInfo = GetType(AddIn.IMyComponent).GetMethod(args(0)).GetParameters()
        Dim params(paramCount - 1) As Object
        For i As Integer = 0 To paramCount - 1
            params(i) = Convert.ChangeType(args(i + 1), declared(i).ParameterType)
        Next

        If hasRetVal Then
            Dim result As Object = Nothing
            component.CallAsFunc(methodNum, result, params)
            Console.WriteLine(result)
        Else
            component.CallAsProc(methodNum, params)
        End If
    End Sub
End Module
