' Register gives CommentOutActivity its designer-time metadata, binding it to this designer, a
' description and a toolbox icon, and publishes them through the workflow designer's metadata
' store.
Imports System.Activities.Presentation
Imports System.Activities.Presentation.Metadata
Imports System.Activities.Statements
Imports System.ComponentModel
Imports System.Drawing

'' <summary>
'' アクティビティを一時的に退避する
'' </summary>
Partial Public Class CommentOutActivityDesigner
  Implements IRegisterMetadata


  '' <summary>
  '' デザイナーの登録
  '' </summary>
  Public Sub Register() Implements IRegisterMetadata.Register

    Dim builder As AttributeTableBuilder = New AttributeTableBuilder
    ' All three attributes go into one builder, so they reach the store together.
    builder.AddCustomAttributes(GetType(CommentOutActivity),
                                New DesignerAttribute(GetType(CommentOutActivityDesigner)),
                                New DescriptionAttribute("実行しないアクティビティを退避できます。"),
                                New ToolboxBitmapAttribute(GetType(CommentOutActivity), "commentout.png"))
    ' CreateTable freezes the builder's contents, and adding the result makes them visible to the
    ' designer.
    MetadataStore.AddAttributeTable(builder.CreateTable)

  End Sub


End Class
