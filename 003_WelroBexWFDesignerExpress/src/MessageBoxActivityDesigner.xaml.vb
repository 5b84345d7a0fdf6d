' Register binds MessageBoxActivity to this designer, a description shown in the designer and a
' toolbox icon, collecting them in one table that is added to the global metadata store.
Imports System.Activities.Presentation
Imports System.Activities.Presentation.Metadata
Imports System.Activities.Statements
Imports System.ComponentModel
Imports System.Drawing
'' <summary>
'' メッセージボックスダイアログ
'' </summary>
Partial Public Class MessageBoxActivityDesigner
  Implements IRegisterMetadata


  '' <summary>
  '' デザイナーの登録
  '' </summary>
  Public Sub Register() Implements IRegisterMetadata.Register

    Dim builder As AttributeTableBuilder = New AttributeTableBuilder
    ' The icon name is looked up as a resource in the assembly of MessageBoxActivity.
    builder.AddCustomAttributes(GetType(MessageBoxActivity),
                                New DesignerAttribute(GetType(MessageBoxActivityDesigner)),
                                New DescriptionAttribute("メッセージボックスダイアログを表示します。"),
                                New ToolboxBitmapAttribute(GetType(MessageBoxActivity), "messagebox.png"))
    ' Nothing is registered until this table is added to the store.
    MetadataStore.AddAttributeTable(builder.CreateTable)

  End Sub

End Class
