' Plain stand-in for the WF4 runtime (System.Activities), for running on Mono only:
' reads a workflow file as the designers save it into the stand-in's activities.
Imports System.Xaml
Imports System.Xml.Linq

Namespace System.Activities.XamlIntegration

    Public NotInheritable Class ActivityXamlServices

        Private Shared ReadOnly ActivitiesNamespace As XNamespace = "http://schemas.microsoft.com/netfx/2009/xaml/activities"
        Private Shared ReadOnly XamlNamespace As XNamespace = "http://schemas.microsoft.com/winfx/2006/xaml"

        ''' <summary>
        ''' A root Activity with x:Class becomes a DynamicActivity holding the x:Members arguments
        ''' and its first activity as body; any other root is read as that activity. Design-time
        ''' content (other namespaces, property elements) is skipped.
        ''' </summary>
        Public Shared Function Load(fileName As String) As Activity
            Dim root As XElement = XDocument.Load(fileName).Root
            If root.Name <> ActivitiesNamespace + "Activity" OrElse root.Attribute(XamlNamespace + "Class") Is Nothing Then
                Return CreateActivity(root)
            End If

            Dim workflow As New DynamicActivity()
            For Each member As XElement In root.Elements(XamlNamespace + "Members").Elements(XamlNamespace + "Property")
                workflow.Properties.Add(New DynamicActivityProperty With {.Name = CStr(member.Attribute("Name"))})
            Next
            Dim body As XElement = ActivityElements(root).FirstOrDefault()
            If body IsNot Nothing Then
                workflow.Body = CreateActivity(body)
            End If
            Return workflow
        End Function

        Private Shared Function ActivityElements(parent As XElement) As IEnumerable(Of XElement)
            Return parent.Elements().Where(Function(e) e.Name.Namespace = ActivitiesNamespace AndAlso Not e.Name.LocalName.Contains("."))
        End Function

        Private Shared Function CreateActivity(element As XElement) As Activity
            Dim activityType As Type = Nothing
            If element.Name.Namespace = ActivitiesNamespace Then
                ' Only types in System.Activities.Statements of this stub's assembly are found,
                ' unlike the real loader, which resolves any type its XAML namespaces map.
                activityType = GetType(Activity).Assembly.GetType("System.Activities.Statements." & element.Name.LocalName)
            End If
            If activityType Is Nothing Then
                Throw New XamlObjectWriterException("Cannot create unknown type '" & element.Name.ToString() & "'.")
            End If
            Dim activity As Activity = DirectCast(Activator.CreateInstance(activityType), Activity)

            For Each attribute As XAttribute In element.Attributes().Where(Function(a) a.Name.Namespace = XNamespace.None AndAlso Not a.IsNamespaceDeclaration)
                Dim member = activityType.GetProperty(attribute.Name.LocalName)
                If member Is Nothing OrElse Not member.CanWrite Then
                    Throw New XamlObjectWriterException("Cannot set unknown member '" & activityType.Name & "." & attribute.Name.LocalName & "'.")
                End If
                ' The attribute text is stored as written, with no conversion, unlike the real
                ' loader, which converts it to the member's type.
                member.SetValue(activity, attribute.Value)
            Next

            For Each child As XElement In ActivityElements(element)
                Dim sequence = TryCast(activity, Statements.Sequence)
                If sequence Is Nothing Then
                    Throw New XamlObjectWriterException("'" & activityType.Name & "' holds no activities.")
                End If
                sequence.Activities.Add(CreateActivity(child))
            Next
            Return activity
        End Function

    End Class

End Namespace
