' Plain stand-in for the WF4 runtime (System.Activities), for running on Mono only:
' the hosts that run a workflow, on another thread (WorkflowApplication) or on the caller's
' (WorkflowInvoker), and what they report when it ends.
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace System.Activities

    Public Enum UnhandledExceptionAction
        Abort
        Cancel
        Terminate
    End Enum

    Public Class WorkflowApplicationEventArgs
        Inherits EventArgs
    End Class

    Public Class WorkflowApplicationCompletedEventArgs
        Inherits WorkflowApplicationEventArgs
    End Class

    Public Class WorkflowApplicationAbortedEventArgs
        Inherits WorkflowApplicationEventArgs

        Friend Sub New(reason As Exception)
            Me.Reason = reason
        End Sub

        Public ReadOnly Property Reason As Exception
    End Class

    Public Class WorkflowApplicationUnhandledExceptionEventArgs
        Inherits WorkflowApplicationEventArgs

        Friend Sub New(exception As Exception)
            UnhandledException = exception
        End Sub

        Public ReadOnly Property UnhandledException As Exception
    End Class

    Namespace Hosting
        Public MustInherit Class WorkflowInstance
            Public Property SynchronizationContext As SynchronizationContext
        End Class
    End Namespace

    Public NotInheritable Class WorkflowApplication
        Inherits Hosting.WorkflowInstance

        Private ReadOnly _definition As Activity
        Private ReadOnly _inputs As IDictionary(Of String, Object)

        Public Sub New(workflowDefinition As Activity)
            Me.New(workflowDefinition, Nothing)
        End Sub

        Public Sub New(workflowDefinition As Activity, inputs As IDictionary(Of String, Object))
            _definition = workflowDefinition
            _inputs = inputs
        End Sub

        Public Property Completed As Action(Of WorkflowApplicationCompletedEventArgs)
        Public Property Aborted As Action(Of WorkflowApplicationAbortedEventArgs)
        Public Property OnUnhandledException As Func(Of WorkflowApplicationUnhandledExceptionEventArgs, UnhandledExceptionAction)

        ''' <summary>
        ''' Returns at once; the workflow runs through SynchronizationContext when one is set,
        ''' else on a thread of its own.
        ''' </summary>
        Public Sub Run()
            If SynchronizationContext IsNot Nothing Then
                SynchronizationContext.Post(AddressOf Execute, Nothing)
            Else
                Dim worker As New Thread(AddressOf Execute) With {.IsBackground = True}
                worker.Start()
            End If
        End Sub

        ''' <summary>
        ''' An exception goes to OnUnhandledException (Terminate when none is set): Abort ends in
        ''' Aborted, Terminate and Cancel in Completed.
        ''' </summary>
        Private Sub Execute(state As Object)
            Try
                Call New WorkflowRun(_definition, _inputs).Execute()
            Catch ex As Exception
                Dim action As UnhandledExceptionAction = UnhandledExceptionAction.Terminate
                If OnUnhandledException IsNot Nothing Then
                    action = OnUnhandledException.Invoke(New WorkflowApplicationUnhandledExceptionEventArgs(ex))
                End If
                If action = UnhandledExceptionAction.Abort Then
                    If Aborted IsNot Nothing Then Aborted.Invoke(New WorkflowApplicationAbortedEventArgs(ex))
                    Return
                End If
            End Try
            If Completed IsNot Nothing Then Completed.Invoke(New WorkflowApplicationCompletedEventArgs())
        End Sub

    End Class

    Public NotInheritable Class WorkflowInvoker

        ''' <summary>
        ''' Runs the workflow on the caller's thread; an exception is thrown to the caller.
        ''' </summary>
        Public Shared Function Invoke(workflow As Activity) As IDictionary(Of String, Object)
            Call New WorkflowRun(workflow, Nothing).Execute()
            Return New Dictionary(Of String, Object)()
        End Function

    End Class

    ''' <summary>
    ''' One run of a workflow: its root, with Ids given, and the argument values it was given.
    ''' </summary>
    Friend NotInheritable Class WorkflowRun

        Private ReadOnly _root As Activity
        Private ReadOnly _inputs As IDictionary(Of String, Object)

        Friend Sub New(root As Activity, inputs As IDictionary(Of String, Object))
            _root = root
            _inputs = If(inputs, New Dictionary(Of String, Object)())
            _root.AssignIds(1)
        End Sub

        Friend Sub Execute()
            _root.Execute(Me)
        End Sub

        ''' <summary>
        ''' Text in brackets is a Visual Basic expression; of those, only a bare name of one of
        ''' the workflow's arguments is evaluated. Other text is returned as it is.
        ''' </summary>
        Friend Function Evaluate(text As String) As Object
            If text Is Nothing OrElse Not (text.StartsWith("[") AndAlso text.EndsWith("]")) Then
                Return text
            End If
            Dim name As String = text.Substring(1, text.Length - 2).Trim()
            Dim workflow As DynamicActivity = TryCast(_root, DynamicActivity)
            If Not Regex.IsMatch(name, "^[A-Za-z_]\w*$") OrElse
               workflow Is Nothing OrElse Not workflow.Properties.Contains(name) Then
                Throw New InvalidOperationException("This runtime evaluates only a bare argument name of the workflow: " & text)
            End If
            Dim value As Object = Nothing
            _inputs.TryGetValue(name, value)
            Return value
        End Function

    End Class

End Namespace
