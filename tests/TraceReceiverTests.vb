Imports System.Activities
Imports System.Activities.Debugger
Imports System.Activities.Statements
Imports System.Activities.Tracking
Imports WelroBex.WFDesignerExpress.TraceSendService
Imports Xunit

Public Class TraceReceiverTests

    <Fact>
    Public Sub SendTraceDataRaisesTrackingRecordReceivedWithItsText()
        ' No service is opened here; the test expects the event to have been raised by the time
        ' Using ends.
        Dim received As New List(Of String)
        Using receiver As New TraceReceiver()
            AddHandler receiver.TrackingRecordReceived, Sub(text) received.Add(text)
            receiver.SendTraceData("<Record/>")
        End Using
        Assert.Equal({"<Record/>"}, received)
    End Sub

    <Fact>
    Public Sub TheHostOpensAndClosesAndDisposeMayBeCalledTwice()
        Dim receiver As New TraceReceiver()
        ' Each open is followed by WaitForListener before closing, to avoid Mono's one-minute
        ' close wait.
        receiver.OpenService()
        WaitForListener()
        receiver.CloseService()
        ' A second CloseService must not throw.
        receiver.CloseService()

        ' The new receiver uses the same shared pipe address, so the first one must have released
        ' it on close.
        Dim nextReceiver As New TraceReceiver()
        nextReceiver.OpenService()
        WaitForListener()
        nextReceiver.Dispose()
        ' A second Dispose must not throw either.
        nextReceiver.Dispose()
    End Sub

    ''' <summary>
    ''' Mono's pipe host, closed before its listener waits for a sender, waits out its one-minute
    ''' close timeout.
    ''' </summary>
    Private Shared Sub WaitForListener()
        ' A fixed half second, not a signal: the listener is expected to be waiting by then.
        Threading.Thread.Sleep(500)
    End Sub

    <Fact>
    Public Sub TheTrackingProfileAsksForCustomRecordsEveryInstanceStateAndAllActivityStates()
        ' The profile needs no open service, so a fresh receiver is enough.
        Dim profile As TrackingProfile = New TraceReceiver().CreateTrackingProfile()

        Assert.Equal("CustomTrackingProfile", profile.Name)
        Assert.Equal(3, profile.Queries.Count)
        Dim custom = Assert.IsType(Of CustomTrackingQuery)(profile.Queries(0))
        Assert.Equal("*", custom.Name)
        Assert.Equal("*", custom.ActivityName)
        Dim instance = Assert.IsType(Of WorkflowInstanceQuery)(profile.Queries(1))
        ' Assert.Equal compares these as sequences, so the order of the twelve states is checked
        ' as well as the names.
        Assert.Equal({"Started", "Aborted", "Canceled", "Completed", "Idle", "Persisted", "Resumed",
                      "Suspended", "Terminated", "UnhandledException", "Unloaded", "Unsuspended"}, instance.States)
        Dim activity = Assert.IsType(Of ActivityStateQuery)(profile.Queries(2))
        Assert.Equal("*", activity.ActivityName)
        Assert.Equal({"*"}, activity.States)
        Assert.Equal({"*"}, activity.Variables)
        ' Variables holds the wildcard while Arguments stays empty, so no activity arguments are
        ' asked for.
        Assert.Empty(activity.Arguments)
    End Sub

    <Fact>
    Public Sub GetIdActivityMapMapsEachActivityByTheIdItGotInARun()
        Dim first As New Sequence()
        Dim second As New Sequence()
        Dim root As New Sequence()
        root.Activities.Add(first)
        root.Activities.Add(second)
        ' The run gives Ids in tree order starting at 1: root "1", first "2", second "3".
        WorkflowInvoker.Invoke(root)

        Dim receiver As New TraceReceiver()
        ' With nothing in SrcDict the map is empty.
        Assert.Empty(receiver.GetIdActivityMap())
        For Each a As Activity In {root, first, second}
            receiver.SrcDict.Add(a, New SourceLocation("Hello.xaml", 1))
        Next
        Dim map = receiver.GetIdActivityMap()

        Assert.Equal({"1", "2", "3"}, map.Keys)
        ' Ids come from the run, so the third activity in tree order maps to "3".
        Assert.Same(second, map("3"))

        ' The root of another run has Id "1" too.
        Dim other As New Sequence()
        ' A separate run of another root also gives that root Id "1".
        WorkflowInvoker.Invoke(other)
        receiver.SrcDict.Add(other, New SourceLocation("Other.xaml", 1))
        ' Two entries in SrcDict now share Id "1", and the test expects building the map to throw
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() receiver.GetIdActivityMap())
    End Sub

End Class
