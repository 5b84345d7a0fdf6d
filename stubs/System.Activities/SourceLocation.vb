' Plain stand-in for the WF4 runtime (System.Activities), for running on Mono only:
' where an activity stands in its workflow file; no caller here reads it back.
Namespace System.Activities.Debugger

    Public Class SourceLocation

        Public Sub New(fileName As String, line As Integer)
        End Sub

    End Class

End Namespace
