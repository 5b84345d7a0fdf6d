' Plain stand-in for the WF4 runtime (System.Activities), for running on Mono only:
' where an activity stands in its workflow file.
Namespace System.Activities.Debugger

    Public Class SourceLocation

        Public Sub New(fileName As String, line As Integer)
            Me.FileName = fileName
            StartLine = line
        End Sub

        Public ReadOnly Property FileName As String
        Public ReadOnly Property StartLine As Integer

    End Class

End Namespace
