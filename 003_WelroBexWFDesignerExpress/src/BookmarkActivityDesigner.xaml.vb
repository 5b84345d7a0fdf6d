' Register attaches design-time metadata to BookmarkActivity, pairing it with this designer, a
' description and a toolbox icon through the workflow designer's global metadata store.
Imports System.Activities.Presentation
Imports System.Activities.Presentation.Metadata
Imports System.Activities.Statements
Imports System.ComponentModel
Imports System.Drawing

'' <summary>
'' ブックマークデザイナー
'' </summary>
Partial Public Class BookmarkActivityDesigner
  Implements IRegisterMetadata


  '' <summary>
  '' デザイナーの登録
  '' </summary>
  Public Sub Register() Implements IRegisterMetadata.Register

    Dim builder As AttributeTableBuilder = New AttributeTableBuilder()
    ' The icon name is looked up as a resource in the assembly that holds BookmarkActivity.
    builder.AddCustomAttributes(GetType(BookmarkActivity),
                                New DesignerAttribute(GetType(BookmarkActivityDesigner)),
                                New DescriptionAttribute("外部とやり取りを行うためのブックマークを作成します"),
                                New System.Drawing.ToolboxBitmapAttribute(GetType(BookmarkActivity), "book_notebook.png"))
    ' The attributes apply only once the finished table is added here.
    MetadataStore.AddAttributeTable(builder.CreateTable())

  End Sub


End Class
