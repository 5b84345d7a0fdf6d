' A workflow activity that shows a WPF message box and stores the button the user pressed in
' Results. It also carries the designer metadata that supplies its designer, toolbox icon and
' localized property-grid labels. BeginExecute evaluates Title and Messages, keeps the delegate in
' context.UserState and starts DisplayDialog asynchronously. EndExecute takes that same delegate
' back from UserState to finish the call, so UserState must hold it between the two calls. The
' attributes only reach the designer once Register has added them to MetadataStore.
Imports System.Activities
Imports System.Activities.Presentation.Metadata
Imports System.Activities.Core.Presentation
Imports System.ComponentModel
Imports System.Activities.Statements
Imports System.Windows
Imports System.Drawing

Public Class MessageBoxActivity
    Inherits AsyncCodeActivity
    Implements IRegisterMetadata

    ''' <summary>
    ''' Matches DisplayDialog's signature so that BeginInvoke and EndInvoke can run the dialog on a
    ''' thread-pool thread.
    ''' </summary>
    Private Delegate Function AsyncMessageBoxDelegate(ByVal titleString As String, ByVal dialogIcon As MessageBoxImage,
                                                      ByVal dialogButtons As MessageBoxButton, ByVal message As String) As MessageBoxResult

    ''' <summary>
    ''' The String converts implicitly to a literal InArgument, so the default title is the assembly
    ''' title unless a workflow binds something else.
    ''' </summary>
    Public Property Title As InArgument(Of String) = My.Application.Info.Title
    ''' <summary>
    ''' Icon and Buttons are plain properties rather than arguments, so they are fixed at design
    ''' time and read directly in BeginExecute.
    ''' </summary>
    Public Property Icon As MessageBoxImage = MessageBoxImage.Information
    Public Property Buttons As MessageBoxButton = MessageBoxButton.OK
    Public Property Messages As InArgument(Of String)
    Public Property Results As OutArgument(Of MessageBoxResult)

    Public Sub New()
        ' Runs for each new instance, so the display name reflects the resources available when
        ' the activity is created.
        MyBase.DisplayName = GetResourceStrings("ActMBDisplayName", "メッセージボックス表示")
    End Sub

    Protected Overrides Function BeginExecute(context As AsyncCodeActivityContext, callback As AsyncCallback, state As Object) As IAsyncResult
        Dim callDialog As AsyncMessageBoxDelegate = AddressOf DisplayDialog
        context.UserState = callDialog
        ' Argument values are read here, before the hand-off, so the background call receives
        ' plain strings instead of touching the activity context.
        Return callDialog.BeginInvoke(context.GetValue(Of String)(Title), Icon, Buttons, context.GetValue(Of String)(Messages), callback, state)
    End Function

    Protected Overrides Sub EndExecute(context As AsyncCodeActivityContext, result As IAsyncResult)
        Dim callDialog As AsyncMessageBoxDelegate = TryCast(context.UserState, AsyncMessageBoxDelegate)
        ' EndInvoke returns the button result and also rethrows any exception raised inside
        ' DisplayDialog.
        Dim dialogResult As MessageBoxResult = callDialog.EndInvoke(result)
        context.SetValue(Of MessageBoxResult)(Me.Results, dialogResult)
    End Sub

    Private Function DisplayDialog(ByVal titleString As String, ByVal dialogIcon As MessageBoxImage, ByVal dialogButtons As MessageBoxButton,
                                   ByVal message As String) As MessageBoxResult
        ' MessageBox.Show takes the message before the caption, which is the reverse of the
        ' delegate's parameter order.
        Return MessageBox.Show(message, titleString, dialogButtons, dialogIcon)
    End Function

    Public Sub Register() Implements IRegisterMetadata.Register
        Dim metadata As New DesignerMetadata()
        ' Registers the standard designers for the built-in activities before this activity's own
        ' attributes are added.
        metadata.Register()
        Dim builder = New AttributeTableBuilder()
        builder.AddCustomAttributes(GetType(MessageBoxActivity), New DesignerAttribute(GetType(MessageBoxActivityDesigner)))
        builder.AddCustomAttributes(GetType(MessageBoxActivity), New ToolboxBitmapAttribute("Images/Activity/messagebox.png"))

        ' Every property uses the same category resource, so all five appear together in one
        ' property-grid group.
        builder.AddCustomAttributes(GetType(MessageBoxActivity), "Title",
                                    New CategoryAttribute(GetResourceStrings("ACtMBPropertyCategory", "処理の設定")),
                                    New DisplayNameAttribute(GetResourceStrings("ACtMBTitleProperty", "タイトル")),
                                    New DescriptionAttribute(GetResourceStrings("ACtMBTitleDescription", "ダイアログのタイトルを設定します。")))
        builder.AddCustomAttributes(GetType(MessageBoxActivity), "Icon",
                                    New CategoryAttribute(GetResourceStrings("ACtMBPropertyCategory", "処理の設定")),
                                    New DisplayNameAttribute(GetResourceStrings("ACtMBIconProperty", "アイコン")),
                                    New DescriptionAttribute(GetResourceStrings("ACtMBIconDescription", "ダイアログで表示するアイコンを設定します。")))
        builder.AddCustomAttributes(GetType(MessageBoxActivity), "Buttons",
                                    New CategoryAttribute(GetResourceStrings("ACtMBPropertyCategory", "処理の設定")),
                                    New DisplayNameAttribute(GetResourceStrings("ACtMBButtonsProperty", "ボタン")),
                                    New DescriptionAttribute(GetResourceStrings("ACtMBButtonsDescription", "ダイアログで表示するボタンを設定します。")))
        builder.AddCustomAttributes(GetType(MessageBoxActivity), "Messages",
                                    New CategoryAttribute(GetResourceStrings("ACtMBPropertyCategory", "処理の設定")),
                                    New DisplayNameAttribute(GetResourceStrings("ACtMBMessagesProperty", "メッセージ")),
                                    New DescriptionAttribute(GetResourceStrings("ACtMBMessagesDescription", "ダイアログで表示するメッセージを設定します。")))
        builder.AddCustomAttributes(GetType(MessageBoxActivity), "Results",
                                    New CategoryAttribute(GetResourceStrings("ACtMBPropertyCategory", "処理の設定")),
                                    New DisplayNameAttribute(GetResourceStrings("ACtMBResultsProperty", "結果を受取る変数")),
                                    New DescriptionAttribute(GetResourceStrings("ACtMBResultsDescription", "押下されたボタンが戻り値として返却されます。")))

        ' Builds the attribute table and publishes it, and only then does the designer see the
        ' attributes above.
        MetadataStore.AddAttributeTable(builder.CreateTable())
    End Sub

    Private Shared Function GetResourceStrings(ByVal resourceName As String, ByVal defaultStrings As String) As Object
        ' TryFindResource returns Nothing when no resource with this key exists in the
        ' application's resources.
        Dim strResource As String = Application.Current.TryFindResource(resourceName)
        ' A missing resource, or one that is only whitespace such as "  ", falls back to the
        ' built-in default text.
        If strResource Is Nothing = True OrElse strResource.Trim() = "" Then strResource = defaultStrings
        Return strResource
    End Function

End Class
