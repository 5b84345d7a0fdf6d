Imports System.Activities.Tracking
Imports WelroBex.WFDesignerExpress.TraceSendService

''' <summary>
''' Hosts a TraceReceiver, passes each line of standard input to it as trace data and prints what
''' it raises, then the queries of the tracking profile its senders use.
''' </summary>
Module Program

    ''' <summary>
    ''' The handler is attached before OpenService, so it is in place for anything raised once the
    ''' service listens.
    ''' </summary>
    Sub Main()
        Using receiver As New TraceReceiver()
            AddHandler receiver.TrackingRecordReceived, Sub(traceStrings) Console.WriteLine("received: " & traceStrings)
            receiver.OpenService()
            Console.WriteLine("listening on " & TraceReceiver.NAMEDPIPE_ADDRESS)

            ' ReadLine gives Nothing only at end of input, so a piped file sends every line and
            ' the loop then ends; an empty line is still sent as empty trace data.
            Dim line As String = Console.ReadLine()
            While line IsNot Nothing
                receiver.SendTraceData(line)
                line = Console.ReadLine()
            End While

            ' The profile is built here only to be described; nothing in this program tracks a
            ' workflow with it.
            For Each query As TrackingQuery In receiver.CreateTrackingProfile().Queries
                Console.WriteLine(Describe(query))
            Next
            ' CloseService runs before End Using disposes the receiver.
            receiver.CloseService()
        End Using
    End Sub

    ''' <summary>
    ''' Only the two known subclasses are tested by TryCast; any other query is taken as an
    ''' ActivityStateQuery, and DirectCast throws InvalidCastException for a type that is none of
    ''' the three.
    ''' </summary>
    Private Function Describe(query As TrackingQuery) As String
        Dim custom = TryCast(query, CustomTrackingQuery)
        If custom IsNot Nothing Then
            Return String.Format("CustomTrackingQuery Name={0} ActivityName={1}", custom.Name, custom.ActivityName)
        End If
        Dim instance = TryCast(query, WorkflowInstanceQuery)
        If instance IsNot Nothing Then
            ' States are joined with commas, so an empty collection leaves nothing after
            ' "States=".
            Return "WorkflowInstanceQuery States=" & String.Join(",", instance.States)
        End If
        Dim activity = DirectCast(query, ActivityStateQuery)
        Return String.Format("ActivityStateQuery ActivityName={0} States={1} Variables={2} Arguments={3}",
                             activity.ActivityName, String.Join(",", activity.States),
                             String.Join(",", activity.Variables), String.Join(",", activity.Arguments))
    End Function

End Module
