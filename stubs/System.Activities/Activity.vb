' Plain stand-in for the WF4 runtime (System.Activities), for running on Mono only:
' activities as a tree that a run walks from the root, giving each one its Id first.
Imports System.Collections.ObjectModel

Namespace System.Activities

    Public MustInherit Class Activity

        ''' <summary>
        ''' "1", "2", ... in tree order, given when the workflow is prepared to run.
        ''' </summary>
        Public Property Id As String
            Get
                Return _id
            End Get
            Private Set(value As String)
                _id = value
            End Set
        End Property
        Private _id As String

        Friend Overridable Function GetChildren() As IEnumerable(Of Activity)
            Return New Activity() {}
        End Function

        Friend Overridable Sub Execute(run As WorkflowRun)
        End Sub

        ''' <summary>
        ''' Gives this activity and all below it their Ids, returning the next free number.
        ''' </summary>
        Friend Function AssignIds(nextId As Integer) As Integer
            Id = nextId.ToString()
            nextId += 1
            For Each child As Activity In GetChildren()
                nextId = child.AssignIds(nextId)
            Next
            Return nextId
        End Function

    End Class

    ''' <summary>
    ''' A workflow loaded from a file with x:Class: its declared arguments and its body.
    ''' </summary>
    Public NotInheritable Class DynamicActivity
        Inherits Activity

        Public ReadOnly Property Properties As KeyedCollection(Of String, DynamicActivityProperty) = New PropertyCollection()

        Friend Property Body As Activity

        Friend Overrides Function GetChildren() As IEnumerable(Of Activity)
            If Body Is Nothing Then
                Return MyBase.GetChildren()
            End If
            Return New Activity() {Body}
        End Function

        Friend Overrides Sub Execute(run As WorkflowRun)
            If Body IsNot Nothing Then
                Body.Execute(run)
            End If
        End Sub

        Private NotInheritable Class PropertyCollection
            Inherits KeyedCollection(Of String, DynamicActivityProperty)

            Protected Overrides Function GetKeyForItem(item As DynamicActivityProperty) As String
                Return item.Name
            End Function
        End Class

    End Class

    Public Class DynamicActivityProperty
        Public Property Name As String
    End Class

End Namespace
