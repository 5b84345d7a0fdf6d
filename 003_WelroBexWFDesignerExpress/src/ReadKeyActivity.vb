' A workflow activity that waits for one console key press on a background delegate call and
' writes the typed character, as a string, to InputKey. BeginExecute keeps the delegate in
' context.UserState, and EndExecute retrieves it from there to finish the call and set the output.
' Register supplies the designer, toolbox icon and localized label for the single property.
Imports System.Activities
Imports System.Activities.Presentation.Metadata
Imports System.Activities.Core.Presentation
Imports System.ComponentModel
Imports System.Drawing

Public Class ReadKeyActivity
    Inherits AsyncCodeActivity
    Implements IRegisterMetadata

    Private Delegate Function asyncReadKeyDelegate() As String

    Public Property InputKey As OutArgument(Of String)

    Public Sub New()
        MyBase.DisplayName = GetResourceStrings("ActRKDisplayName", "コンソールキー入力")
    End Sub

    Protected Overrides Function BeginExecute(context As AsyncCodeActivityContext, callback As AsyncCallback, state As Object) As IAsyncResult
        Dim asyncReadKey As asyncReadKeyDelegate = AddressOf ExecuteReadKey
        context.UserState = asyncReadKey
        ' There are no input arguments to evaluate, so only the callback and state are passed.
        Return asyncReadKey.BeginInvoke(callback, state)
    End Function

    Protected Overrides Sub EndExecute(context As AsyncCodeActivityContext, result As IAsyncResult)
        Dim asyncReadKey As asyncReadKeyDelegate = TryCast(context.UserState, asyncReadKeyDelegate)
        Dim key As String = asyncReadKey.EndInvoke(result)

        ' The key is written only after the background read completes, because the activity
        ' context belongs to the workflow side.
        context.SetValue(Of String)(InputKey, key)
    End Sub

    Private Function ExecuteReadKey() As String
        ' Passing True keeps the pressed key from being echoed to the console, and KeyChar is the
        ' null character for keys such as arrows that produce no character.
        Dim keyChar As Char = Console.ReadKey(True).KeyChar
        ' The Char converts implicitly to a one-character String.
        Return keyChar
    End Function


    Public Sub Register() Implements IRegisterMetadata.Register
        Dim metadata As New DesignerMetadata()
        ' Registers the standard designers for the built-in activities first.
        metadata.Register()
        Dim builder = New AttributeTableBuilder()
        builder.AddCustomAttributes(GetType(ReadKeyActivity), New DesignerAttribute(GetType(ReadKeyActivityDesigner)))
        builder.AddCustomAttributes(GetType(ReadKeyActivity), New ToolboxBitmapAttribute("Images/Activity/console_readkey.png"))

        builder.AddCustomAttributes(GetType(ReadKeyActivity), "InputKey",
                                    New CategoryAttribute(GetResourceStrings("ACtRKPropertyCategory", "処理の設定")),
                                    New DisplayNameAttribute(GetResourceStrings("ACtRKInputKeyProperty", "結果を受取る変数")),
                                    New DescriptionAttribute(GetResourceStrings("ACtRKInputKeyDescription", "入力されたキーを受取る変数を設定します。")))

        MetadataStore.AddAttributeTable(builder.CreateTable())
    End Sub

    Private Shared Function GetResourceStrings(ByVal resourceName As String, ByVal defaultStrings As String) As Object
        ' Returns the default text when the resource is missing or blank.
        Dim strResource As String = Application.Current.TryFindResource(resourceName)
        If strResource Is Nothing = True OrElse strResource.Trim() = "" Then strResource = defaultStrings
        Return strResource
    End Function

End Class
