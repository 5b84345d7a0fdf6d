' Plain stand-in for the WF4 runtime (System.Activities), for running on Mono only:
' the two activities that the sample workflow names.
Imports System.Collections.ObjectModel

Namespace System.Activities.Statements

    Public NotInheritable Class Sequence
        Inherits Activity

        Public ReadOnly Property Activities As New Collection(Of Activity)

        Friend Overrides Function GetChildren() As IEnumerable(Of Activity)
            Return Activities
        End Function

        Friend Overrides Sub Execute(run As WorkflowRun)
            For Each child As Activity In Activities
                child.Execute(run)
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Text is kept as written in the file; "[name]" is evaluated when the step runs.
    ''' </summary>
    Public NotInheritable Class WriteLine
        Inherits Activity

        Public Property Text As String

        Friend Overrides Sub Execute(run As WorkflowRun)
            Console.WriteLine(run.Evaluate(Text))
        End Sub

    End Class

End Namespace
