' Register associates ReadKeyActivity with this designer, a description and a toolbox icon by
' building an attribute table and adding it to the workflow designer's metadata store.
Imports System.Activities.Presentation
Imports System.Activities.Presentation.Metadata
Imports System.Activities.Statements
Imports System.ComponentModel
Imports System.Drawing

'' <summary>
'' コンソールからの入力受取
'' </summary>
Partial Public Class ReadKeyActivityDesigner
  Implements IRegisterMetadata


  '' <summary>
  '' デザイナーの登録
  '' </summary>
  Public Sub Register() Implements IRegisterMetadata.Register

    Dim builder As AttributeTableBuilder = New AttributeTableBuilder
    ' The icon name is looked up as a resource in the assembly containing ReadKeyActivity.
    builder.AddCustomAttributes(GetType(ReadKeyActivity),
                                New DesignerAttribute(GetType(ReadKeyActivityDesigner)),
                                New DescriptionAttribute("コンソールから入力を受取ります。"),
                                New ToolboxBitmapAttribute(GetType(ReadKeyActivity), "console_readkey.png"))
    ' The attributes take effect only after the table is added to the store.
    MetadataStore.AddAttributeTable(builder.CreateTable)

  End Sub


End Class
