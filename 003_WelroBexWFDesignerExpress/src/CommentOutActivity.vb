' Holds child activities in the designer while keeping them from running: Execute is empty, so
' Body is never scheduled. Body is the XAML content property and starts as an empty Sequence. The
' constructor adds two warning constraints that the validator checks against the activity itself.
' Register attaches the designer and toolbox image, and the messages and display name come from
' application resources or a fallback.
Imports System.Activities
Imports System.Activities.Statements
Imports System.Activities.Validation
Imports System.Linq.Expressions
Imports System.Windows.Markup
Imports System.Drawing
Imports System.Activities.Presentation.Metadata
Imports System.Activities.Core.Presentation
Imports System.ComponentModel


<ContentProperty("Body")> _
Public Class CommentOutActivity
    Inherits CodeActivity
    Implements IRegisterMetadata

    <Browsable(False)> _
    Public Property Body As Activity

    Public Sub New()
        Me.DisplayName = GetResourceStrings("ActCODisplayName", "コメントアウト")
        Me.Body = New Sequence()
        ' Both constraints are warnings, so a workflow whose Body is empty or not a Sequence still
        ' validates and can run.
        Me.Constraints.Add(ValidateChildActivityIsNothing)
        Me.Constraints.Add(ValidateBodyIsSequence)
    End Sub

    Public Shared Function ValidateChildActivityIsNothing() As Constraint
        Dim parameter = New DelegateInArgument(Of CommentOutActivity)()
        ' The assertion holds only for a non-null Sequence with at least one child, so the default
        ' empty Sequence fails it and shows the delete-this-activity warning. For example, a
        ' Sequence with 0 activities warns here, while one with 2 does not.
        Dim validationAction As Expression(Of Func(Of ActivityContext, Boolean)) = Function(env) parameter.[Get](env).Body IsNot Nothing AndAlso TypeOf parameter.[Get](env).Body Is Sequence AndAlso DirectCast(parameter.[Get](env).Body, Sequence).Activities.Count > 0

        Dim assertActivity = New AssertValidation() With { _
             .IsWarning = True, _
             .Assertion = New InArgument(Of Boolean)(validationAction), _
             .Message = GetResourceStrings("ActCONoNeed", "必要がない場合はアクティビティを削除してください").ToString _
         }

        ' Argument1 receives the CommentOutActivity under validation, and parameter.Get(env) reads
        ' it inside the assertion.
        Return New Constraint(Of CommentOutActivity) With {
                .Body = New ActivityAction(Of CommentOutActivity, ValidationContext) With {
                    .Argument1 = parameter,
                    .Handler = assertActivity
                }
        }
    End Function

    Public Shared Function ValidateBodyIsSequence() As Constraint
        Dim parameter = New DelegateInArgument(Of CommentOutActivity)()

        ' Fails when Body is null or any other activity type, so replacing the Sequence with a
        ' single activity triggers this warning and the previous one too.
        Dim validationAction As Expression(Of Func(Of ActivityContext, Boolean)) = Function(env) parameter.[Get](env).Body IsNot Nothing AndAlso TypeOf parameter.[Get](env).Body Is Sequence

        Dim assertActivity = New AssertValidation() With { _
             .IsWarning = True, _
             .Assertion = New InArgument(Of Boolean)(validationAction), _
             .Message = GetResourceStrings("ActCONeedSequence", "Sequence アクティビティを必ず設置してください").ToString _
         }

        Return New Constraint(Of CommentOutActivity) With {
                       .Body = New ActivityAction(Of CommentOutActivity, ValidationContext) With {
                           .Argument1 = parameter,
                           .Handler = assertActivity
                       }
               }
    End Function

    ''' <summary>
    ''' Completes immediately without touching Body, which is what keeps the enclosed activities
    ''' from running.
    ''' </summary>
    Protected Overrides Sub Execute(context As CodeActivityContext)

    End Sub

    Public Sub Register() Implements System.Activities.Presentation.Metadata.IRegisterMetadata.Register
        Dim dm = New DesignerMetadata()
        dm.Register()

        Dim builder = New AttributeTableBuilder()

        builder.AddCustomAttributes(GetType(CommentOutActivity), New DesignerAttribute(GetType(CommentOutActivityDesigner)), New System.Drawing.ToolboxBitmapAttribute("Images/Activity/commentout.png"))

        MetadataStore.AddAttributeTable(builder.CreateTable())
    End Sub

    Private Shared Function GetResourceStrings(resourceName As String, defaultStrings As String)
        'Resourceファイルがない場合はdefaultStringsで設定
        Dim s As String = System.Windows.Application.Current.TryFindResource(resourceName)

        If s Is Nothing OrElse s.Trim = "" Then
            s = defaultStrings
        End If

        Return s
    End Function

End Class
