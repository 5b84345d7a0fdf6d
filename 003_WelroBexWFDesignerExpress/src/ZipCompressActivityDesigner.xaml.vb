' Register attaches this designer, a description and a toolbox icon to ZipCompressActivity,
' gathering them in an attribute table and publishing it to the workflow designer's global
' metadata store.
Imports System.Activities.Presentation
Imports System.Activities.Presentation.Metadata
Imports System.Activities.Statements
Imports System.ComponentModel
Imports System.Drawing

'' <summary>
'' Zip 圧縮処理
'' </summary>
Partial Public Class ZipCompressActivityDesigner
  Implements IRegisterMetadata


  '' <summary>
  '' デザイナーの登録
  '' </summary>
  Public Sub Register() Implements IRegisterMetadata.Register

    Dim builder As AttributeTableBuilder = New AttributeTableBuilder
    ' The icon name is looked up as a resource in the assembly of ZipCompressActivity.
    builder.AddCustomAttributes(GetType(ZipCompressActivity),
                                New DesignerAttribute(GetType(ZipCompressActivityDesigner)),
                                New DescriptionAttribute("指定されたファイルを Zip 圧縮します。"),
                                New ToolboxBitmapAttribute(GetType(ZipCompressActivity), "zippedfile.png"))
    ' The designer sees these attributes only after this table is added.
    MetadataStore.AddAttributeTable(builder.CreateTable)

  End Sub


End Class
