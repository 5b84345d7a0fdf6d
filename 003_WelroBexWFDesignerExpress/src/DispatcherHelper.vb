' Processes the work already queued on the current thread's dispatcher before returning. It pushes
' a nested frame, and a Background-priority operation ends that frame, so only work at higher
' priority gets to run first.
Imports System.Windows
Imports System.Windows.Threading
Public Class DispatcherHelper

    ''' <summary>
    ''' Held in a shared field so each DoEvents call reuses one delegate.
    ''' </summary>
    Private Shared exitFrameCallback As New DispatcherOperationCallback(AddressOf ExitFrame)

    Public Shared Sub DoEvents()
        Dim frame As New DispatcherFrame()
        Dim exitOperation As DispatcherOperation = Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, exitFrameCallback, frame)
        Dispatcher.PushFrame(frame)
        ' If the frame ended some other way, the queued exit operation is cancelled so it cannot
        ' run later.
        If exitOperation.Status <> DispatcherOperationStatus.Completed Then
            exitOperation.Abort()
        End If
    End Sub

    Private Shared Function ExitFrame(ByVal state As Object) As Object
        Dim frame As DispatcherFrame = TryCast(state, DispatcherFrame)
        If frame Is Nothing Then
            Return Nothing
        End If
        frame.[Continue] = False
        Return Nothing
    End Function

End Class
