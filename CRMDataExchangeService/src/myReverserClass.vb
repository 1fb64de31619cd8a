' Gives descending, case-insensitive order when passed as the comparer to a sort such as
' Array.Sort.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections

Public Class myReverserClass
    Implements IComparer

    ' Calls CaseInsensitiveComparer.Compare with the parameters reversed.
    Public Function Compare(ByVal x As [Object], ByVal y As [Object]) As Integer Implements _
    System.Collections.IComparer.Compare
        ' Each call builds a new comparer that uses the current thread culture.
        Return New CaseInsensitiveComparer().Compare(y, x)
    End Function 'IComparer.Compare

End Class 'myReverserClass
