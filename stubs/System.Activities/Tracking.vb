' Plain stand-in for the WF4 runtime (System.Activities), for running on Mono only:
' the tracking profile and queries, as data that a tracking participant would read.
Imports System.Collections.ObjectModel

Namespace System.Activities.Tracking

    Public Class TrackingProfile
        Public Property Name As String
        Public ReadOnly Property Queries As New Collection(Of TrackingQuery)
    End Class

    Public MustInherit Class TrackingQuery
    End Class

    Public Class CustomTrackingQuery
        Inherits TrackingQuery
        Public Property Name As String
        Public Property ActivityName As String
    End Class

    Public Class WorkflowInstanceQuery
        Inherits TrackingQuery
        Public ReadOnly Property States As New Collection(Of String)
    End Class

    Public Class ActivityStateQuery
        Inherits TrackingQuery
        Public Property ActivityName As String
        Public ReadOnly Property States As New Collection(Of String)
        Public ReadOnly Property Variables As New Collection(Of String)
        Public ReadOnly Property Arguments As New Collection(Of String)
    End Class

End Namespace
