' Turns workflow tracking records into events for a designer view. The runtime hands each record
' to VisualTrackingParticipant, which wraps it in a TrackingEventArgs. For activity state and
' scheduled records, it looks up the matching Activity by id in a map the host supplies. It then
' raises TrackingRecordReceived.
Imports System.Activities
Imports System.Activities.Tracking

Partial Class Application

End Class

Public Class TrackingEventArgs
    Inherits EventArgs

    'Tracking record and timeout to be displayed on the workflow designer
    'The tracking record
    Public Property Record As Tracking.TrackingRecord

    'The workflow timeout
    Public Property Timeout As TimeSpan

    ''' <summary>
    ''' The designer-side activity the record refers to. It stays Nothing unless the participant
    ''' found the record's activity id in its map.
    ''' </summary>
    Public Property Activity As Activity

    ''' <summary>
    ''' This is an ordinary method, not a constructor (Sub New), so callers create the object with
    ''' New and set the properties themselves.
    ''' </summary>
    Public Sub TrackingEventArgs(ByVal trackingRecord As TrackingRecord, ByVal timeout As TimeSpan, ByVal activity As Activity)

        Me.Record = trackingRecord
        Me.Timeout = timeout
        Me.Activity = activity

    End Sub
End Class

Public Class VisualTrackingParticipant
    Inherits TrackingParticipant

    'Create response event 
    Public Event TrackingRecordReceived As EventHandler(Of TrackingEventArgs)

    ''' <summary>
    ''' Keyed by activity Id. It must be assigned before any ActivityStateRecord or
    ''' ActivityScheduledRecord reaches OnTrackingRecordReceived, because both cases read it.
    ''' </summary>
    Public Property ActivityIdToWorkflowElementMap As Dictionary(Of String, Activity)

    Public Property ActivityElementMap As Dictionary(Of Object, Activities.Debugger.SourceLocation)

    ''' <summary>
    ''' The workflow runtime calls Track for each record delivered to this participant, and the
    ''' record is forwarded unchanged along with its timeout.
    ''' </summary>
    Protected Overrides Sub Track(ByVal record As Tracking.TrackingRecord, ByVal timeout As TimeSpan)

        OnTrackingRecordReceived(record, timeout)

    End Sub

    Protected Sub OnTrackingRecordReceived(ByVal record As Activities.Tracking.TrackingRecord, ByVal timeout As TimeSpan)

        Dim e As New TrackingEventArgs
        e.Record = record
        e.Timeout = timeout


        'Check the type of record
        Select Case True
            ' Select Case True runs only the first case whose TypeOf test holds. Only the two
            ' activity cases fill e.Activity.
            Case TypeOf record Is Tracking.WorkflowInstanceRecord

                'Workflow instance record

            Case TypeOf record Is Tracking.WorkflowInstanceUnhandledExceptionRecord

                'Not handled

            Case TypeOf record Is Tracking.WorkflowInstanceAbortedRecord

                'Abort information 

            Case TypeOf record Is Tracking.ActivityStateRecord

                'Activity state change notification

                If ActivityIdToWorkflowElementMap.ContainsKey(DirectCast(record, ActivityStateRecord).Activity.Id) Then
                    ' An id with no entry in the map leaves e.Activity as Nothing, and the event
                    ' is still raised below.
                    e.Activity = ActivityIdToWorkflowElementMap(DirectCast(record, ActivityStateRecord).Activity.Id)
                End If


            Case TypeOf record Is Tracking.ActivityScheduledRecord

                If ActivityIdToWorkflowElementMap.ContainsKey(DirectCast(record, ActivityScheduledRecord).Activity.Id) Then
                    e.Activity = ActivityIdToWorkflowElementMap(DirectCast(record, ActivityScheduledRecord).Activity.Id)
                End If

            Case TypeOf record Is Tracking.FaultPropagationRecord

            Case TypeOf record Is Tracking.CancelRequestedRecord

            Case TypeOf record Is Tracking.BookmarkResumptionRecord

            Case TypeOf record Is Tracking.CustomTrackingRecord

            Case TypeOf record Is Tracking.WorkflowInstanceSuspendedRecord

            Case TypeOf record Is Tracking.WorkflowInstanceTerminatedRecord

        End Select

        'raise event 
        RaiseEvent TrackingRecordReceived(Me, e)

    End Sub


End Class
