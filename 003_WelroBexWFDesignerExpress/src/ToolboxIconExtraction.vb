' Maps workflow activity names or types to 16x16 DrawingBrush toolbox icons, using one shared
' ResourceDictionary that is built on first lookup. The dictionary loads the
' System.Activities.Presentation icon theme and then adds five entries that wrap
' application-resource images. Each lookup normalizes the name to a key ending in "Icon" and falls
' back to GenericLeafActivityIcon when the key is missing or is not a DrawingBrush.
' ToolboxItemConverter lets WPF bindings run the same lookup from a string.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ToolboxIconExtraction

    ''' <summary>
    ''' Holds the shared icon cache. It stays Nothing until ExtractIconResource(String) or
    ''' CreateInitialResource first runs.
    ''' </summary>
    Friend Shared iconsDict As ResourceDictionary = Nothing
    Private Shared Function CreateDrawingImage(ByVal resourceName As String) As DrawingBrush

        ' The CType below throws if the found resource is not an ImageSource.
        Dim obj = My.Application.Resources(resourceName)

        ' Wrapping the image in a DrawingBrush lets these entries pass the DrawingBrush check in
        ' ExtractIconResource, just like the theme icons.
        Return New DrawingBrush With {
            .Drawing = New ImageDrawing(CType(obj, ImageSource), New Rect(0D, 0D, 16, 16))
            }

    End Function

    Friend Shared Sub CreateInitialResource()
        ' Each call replaces the cache with a new dictionary, so the theme icons and the custom
        ' entries are loaded again together.
        iconsDict = New ResourceDictionary With {
            .Source = New Uri("pack://application:,,,/System.Activities.Presentation;component/themes/icons.xaml")
            }

        ' These keys already end in "Icon", so GetResourceName returns them unchanged. For
        ' example, "BookmarkActivity" becomes "BookmarkActivityIcon", which hits this entry.
        iconsDict.Add("BookmarkActivityIcon", CreateDrawingImage("ActIcoBookmark"))
        iconsDict.Add("ReadKeyActivityIcon", CreateDrawingImage("ActIcoReadKey"))
        iconsDict.Add("CommentOutActivityIcon", CreateDrawingImage("ActIcoCommentout"))
        iconsDict.Add("MessageBoxActivityIcon", CreateDrawingImage("ActIcoMessageBox"))
        iconsDict.Add("ZipCompressActivityIcon", CreateDrawingImage("ActIcoZipFile"))
    End Sub

    Friend Shared Function ExtractIconResource(ByVal iconOrtypeName As String) As Object
        If iconsDict Is Nothing Then
            CreateInitialResource()
        End If
        ' The converter passes a name that is already normalized. Running GetResourceName again on
        ' it changes nothing, because the namespace and arity are gone and the "Icon" suffix is
        ' kept.
        Dim resourceString As String = GetResourceName(iconOrtypeName)
        Dim resultObj As Object = Nothing

        If iconsDict.Contains(resourceString) Then
            resultObj = iconsDict.Item(resourceString)
        End If

        ' This check also covers keys that exist but hold something other than a brush. For
        ' example, "Foo" becomes "FooIcon", which is absent, so the generic leaf icon is returned.
        If Not TypeOf resultObj Is DrawingBrush Then
            resultObj = iconsDict("GenericLeafActivityIcon")
        End If
        Return resultObj

    End Function

    ''' <summary>
    ''' For a generic type, the name of its definition is used. ForEach(Of String) gives
    ''' "ForEach`1", and GetResourceName strips the "`1".
    ''' </summary>
    Friend Shared Function ExtractIconResource(ByVal targetType As Type) As Object
        Dim typeName As String = ""
        If targetType.IsGenericType Then
            typeName = targetType.GetGenericTypeDefinition.Name
        Else
            typeName = targetType.Name
        End If

        Return ExtractIconResource(typeName)
    End Function

    ''' <summary>
    ''' Example trace: "System.Activities.Statements.TransactedReceiveScope`1" becomes
    ''' "TransactedReceiveScope`1", then "TransactedReceiveScope", then "TransactionReceiveScope",
    ''' and finally "TransactionReceiveScopeIcon".
    ''' </summary>
    Friend Shared Function GetResourceName(ByVal typeName As String) As String
        Dim resourceString As String = typeName
        'remove namespace
        resourceString = resourceString.Split("."c).Last
        'remove ` and after eg.transactedreceivescope`1
        resourceString = resourceString.Split("`"c).First
        resourceString = ConvertActivityName(resourceString)
        ' Names that already end in "Icon" are kept as they are. This is why running the method
        ' twice gives the same key.
        If Not resourceString.EndsWith("Icon") Then
            resourceString += "Icon"
        End If

        Return resourceString
    End Function

    ''' <summary>
    ''' Most cases return their input unchanged. Only ForEachWithBodyFactory,
    ''' ParallelForEachWithBodyFactory, PickWithTwoBranchesFactory, Flowchart (which becomes
    ''' "FlowChart") and TransactedReceiveScope are renamed. Any name not listed passes through as
    ''' it is.
    ''' </summary>
    Private Shared Function ConvertActivityName(ByVal name As String) As String
        Dim convertedName As String = ""
        Select Case name
            Case "ForEachWithBodyFactory"
                convertedName = "ForEach"
            Case "If"
                convertedName = "If"
            Case "Parallel"
                convertedName = "Parallel"
            Case "ParallelForEachWithBodyFactory"
                convertedName = "ParallelForEach"
            Case "PickWithTwoBranchesFactory"
                convertedName = "Pick"
            Case "PickBranch"
                convertedName = "PickBranch"
            Case "Sequence"
                convertedName = "Sequence"
            Case "Switch"
                convertedName = "Switch"
            Case "While"
                convertedName = "While"
            Case "DoWhile"
                convertedName = "DoWhile"
            Case "Flowchart"
                convertedName = "FlowChart"
            Case "FlowDecision"
                convertedName = "FlowDecision"
            Case "FlowSwitch"
                convertedName = "FlowSwitch"
            Case "CorrelationScope"
                convertedName = "CorrelationScope"
            Case "InitializeCorrelation"
                convertedName = "InitializeCorrelation"
            Case "Receive"
                convertedName = "Receive"
            Case "ReceiveReply"
                convertedName = "ReceiveReply"
            Case "Presentation"
                convertedName = "Presentation"
            Case "Send"
                convertedName = "Send"
            Case "SendReply"
                convertedName = "SendReply"
            Case "Presentation"
                convertedName = "Presentation"
            Case "TransactedReceiveScope"
                convertedName = "TransactionReceiveScope"
            Case "Persist"
                convertedName = "Persist"
            Case "TerminateWorkflow"
                convertedName = "TerminateWorkflow"
            Case "Assign"
                convertedName = "Assign"
            Case "Delay"
                convertedName = "Delay"
            Case "InvokeMethod"
                convertedName = "InvokeMethod"
            Case "WriteLine"
                convertedName = "WriteLine"
            Case "CancellationScope"
                convertedName = "CancellationScope"
            Case "CompensableActivity"
                convertedName = "CompensableActivity"
            Case "Compensate"
                convertedName = "Compensate"
            Case "Confirm"
                convertedName = "Confirm"
            Case "TransactionScope"
                convertedName = "TransactionScope"
            Case "AddToCollection"
                convertedName = "AddToCollection"
            Case "ClearCollection"
                convertedName = "ClearCollection"
            Case "ExistsInCollection"
                convertedName = "ExistsInCollection"
            Case "RemoveFromCollection"
                convertedName = "RemoveFromCollection"
            Case "Rethrow"
                convertedName = "Rethrow"
            Case "Throw"
                convertedName = "Throw"
            Case "TryCatch"
                convertedName = "TryCatch"
            Case "Interop"
                convertedName = "Interop"
            Case "InvokeDelegate"
                convertedName = "InvokeDelegate"
            Case "NoPersistScope"
                convertedName = "NoPersistScope"
            Case Else
                convertedName = name
        End Select
        Return convertedName
    End Function
End Class

Public Class ToolboxItemConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Any value that is not a string, including Nothing, gives Nothing, so the bound element
        ' shows no icon.
        If Not TypeOf value Is String Then
            Return Nothing
        End If

        Dim resourceName = ToolboxIconExtraction.GetResourceName(value.ToString)
        ' The lookup falls back to the generic icon. TryCast still gives Nothing if that fallback
        ' is not a DrawingBrush either.
        Return TryCast(ToolboxIconExtraction.ExtractIconResource(resourceName), DrawingBrush)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Bindings using this converter must be one-way, because converting back throws.
        Throw New NotImplementedException()
    End Function
End Class
