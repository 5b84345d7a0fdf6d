' Pauses a workflow at a named bookmark and passes the value supplied on resumption to an output
' argument. Execute creates the bookmark with OnResume as its callback, so the activity stays
' running until the host resumes that name, and OnResume then stores the value. Register attaches
' the designer, the toolbox image and the property labels. Each label is read from application
' resources, with a built-in fallback.
Imports System.Activities
Imports System.Activities.Presentation.Metadata
Imports System.Activities.Core.Presentation
Imports System.Drawing
Imports System.Windows
Imports System.ComponentModel

Public Class BookmarkActivity
    Inherits NativeActivity
    Implements IRegisterMetadata

    <RequiredArgument> _
    Public Property BookmarkName As InArgument(Of String)
    Public Property HostedValue As OutArgument(Of String)

    Public Sub New()
        Me.DisplayName = GetResourceStrings("ActBMDisplayName", "ブックマーク作成")
    End Sub


    ''' <summary>
    ''' Must be True for Execute to create a bookmark, because the runtime refuses to create one
    ''' from an activity that cannot idle the workflow.
    ''' </summary>
    Protected Overrides ReadOnly Property CanInduceIdle() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub Execute(context As NativeActivityContext)
        'ブックマーク名のチェック
        Dim bmName = context.GetValue(Me.BookmarkName)
        ' A name that is empty after trimming creates no bookmark, so the activity completes at
        ' once and HostedValue is left unset.
        If (bmName.Trim() = "") Then
        Else
            'ブックマークを生成
            context.CreateBookmark(bmName, New BookmarkCallback(AddressOf Me.OnResume))
        End If

    End Sub
    'ブックマークの再開
    Private Sub OnResume(context As System.Activities.NativeActivityContext, bookmark As System.Activities.Bookmark, value As Object)
        'ブックマークへコールバックされた値を変数へ設定する
        context.SetValue(Me.HostedValue, value)
    End Sub

    Public Sub Register() Implements IRegisterMetadata.Register
        Dim dm = New DesignerMetadata()
        dm.Register()

        Dim builder = New AttributeTableBuilder()
        ' The designer and toolbox bitmap are attached to the whole type, and the calls that
        ' follow attach category, name and description labels to single properties by name.
        builder.AddCustomAttributes(GetType(BookmarkActivity), New DesignerAttribute(GetType(BookmarkActivityDesigner)), New ToolboxBitmapAttribute("Images\Activity\book_notebook.png"))

        builder.AddCustomAttributes(GetType(BookmarkActivity), "BookmarkName" _
                                    , New CategoryAttribute(GetResourceStrings("ACtBMPropertyCategory", "処理の設定")) _
                                    , New DisplayNameAttribute(GetResourceStrings("ACtBMBookmarknameProperty", "ブックマーク名")) _
                                    , New DescriptionAttribute(GetResourceStrings("ACtBMBookmarknameDescription", "作成するブックマーク名を設定します")))
        builder.AddCustomAttributes(GetType(BookmarkActivity), "HostedValue" _
                                    , New CategoryAttribute(GetResourceStrings("ACtBMPropertyCategory", "処理の設定")) _
                                    , New DisplayNameAttribute(GetResourceStrings("ACtBMHostedvalueProperty", "結果を受取る変数")) _
                                    , New DescriptionAttribute(GetResourceStrings("ACtBMHostedvalueDescription", "ブックマークに渡された値を設定する変数を指定します")))

        MetadataStore.AddAttributeTable(builder.CreateTable())
    End Sub

    ''' <summary>
    ''' Looks up a WPF application resource by key and returns the default text when the resource is
    ''' missing or holds only whitespace, so a blank resource value still yields a readable label.
    ''' </summary>
    Private Shared Function GetResourceStrings(resourceName As String, defaultStrings As String)
        'Resourceファイルがない場合はdefaultStringsで設定
        Dim s As String = Application.Current.TryFindResource(resourceName)

        If s Is Nothing OrElse s.Trim = "" Then
            s = defaultStrings
        End If

        Return s
    End Function

End Class
