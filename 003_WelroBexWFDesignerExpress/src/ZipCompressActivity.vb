' Adds one file to a zip archive through the Windows Shell's Shell.Application COM object,
' creating an empty archive first when none exists, and reports success in Results. BeginExecute
' resolves both paths to full paths and starts CompressFile asynchronously, keeping the delegate
' in context.UserState. EndExecute retrieves that delegate to collect the result. The shell copy
' returns before it finishes, so CompressFile polls the archive's item count until the new entry
' appears. Register supplies the designer, toolbox icon and localized property labels.
Imports System.Activities
Imports System.Activities.Presentation.Metadata
Imports System.Activities.Core.Presentation
Imports System.ComponentModel
Imports System.IO
Imports System.Drawing

Public Class ZipCompressActivity
    Inherits AsyncCodeActivity
    Implements IRegisterMetadata

    Private Delegate Function asyncCompress(ByVal archive As String, ByVal target As String) As Boolean

    ''' <summary>
    ''' This fixed content is written to a new archive file, because the Shell NameSpace call below
    ''' needs an existing archive to open.
    ''' </summary>
    Private EMPTYZIP_ARRAY As Byte() = New Byte() {&H50, &H4B, &H5, &H6, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0,
                                                   &H0, &H0, &H0, &H0}

    ''' <summary>
    ''' The workflow fails validation unless both file names are bound.
    ''' </summary>
    <RequiredArgument>
    Public Property ArchiveFileName As InArgument(Of String)
    <RequiredArgument>
    Public Property TargetFileName As InArgument(Of String)
    Public Property Results As OutArgument(Of Boolean)

    Public Sub New()
        MyBase.DisplayName = GetResourceStrings("ActZCDisplayName", "Zip ファイル圧縮")
    End Sub

    Protected Overrides Function BeginExecute(ByVal context As System.Activities.AsyncCodeActivityContext,
                                              ByVal callback As System.AsyncCallback,
                                              ByVal state As Object) As System.IAsyncResult
        Dim archive As String = context.GetValue(Of String)(ArchiveFileName)
        Dim target As String = context.GetValue(Of String)(TargetFileName)
        ' Paths are resolved here, on the workflow side, against the current directory before the
        ' background call runs.
        archive = Path.GetFullPath(archive)
        target = Path.GetFullPath(target)
        Dim asyncCompressProc As New asyncCompress(AddressOf CompressFile)
        context.UserState = asyncCompressProc

        Return asyncCompressProc.BeginInvoke(archive, target, callback, state)
    End Function

    Protected Overrides Sub EndExecute(ByVal context As System.Activities.AsyncCodeActivityContext, ByVal result As System.IAsyncResult)
        Dim asyncCompressProc As asyncCompress = TryCast(context.UserState, asyncCompress)
        Dim compressResult As Boolean = asyncCompressProc.EndInvoke(result)

        context.SetValue(Of Boolean)(Me.Results, compressResult)
    End Sub

    Private Function CompressFile(ByVal archive As String, ByVal target As String) As Boolean

        ' Stays False unless every shell step, including the wait loop, completes without an
        ' exception.
        Dim compressResult As Boolean = False

        ' An existing archive is added to rather than replaced.
        If File.Exists(archive) = False Then
            CreateEmptyZip(archive)
        End If

        Dim shellAppObject As Object = Nothing
        Dim archiveObject As Object = Nothing
        ' These are untyped Objects because every Shell call below is late-bound COM.
        Dim archiveItemsCount As Object = Nothing
        Dim copyTargetObject As Object = Nothing

        Try
            shellAppObject = CreateObject("Shell.Application")
            archiveObject = shellAppObject.NameSpace(Path.GetFullPath(archive))
            ' Taken before copying so the loop can detect the new entry; for example, an archive
            ' holding 2 items is waited on until Items.Count reaches 3.
            archiveItemsCount = archiveObject.Items.Count

            ' For C:\data\report.txt, the parent folder C:\data is opened as a namespace and
            ' ParseName returns its item named report.txt.
            copyTargetObject = shellAppObject.NameSpace(Path.GetFullPath(target + "\..")).ParseName(Path.GetFileName(target))
            archiveObject.CopyHere(copyTargetObject)

            ' Checks every 500 ms, which blocks only the background thread.
            While archiveObject.Items.Count <= archiveItemsCount
                System.Threading.Thread.Sleep(500)
            End While

            compressResult = True
        Catch ex As Exception

        Finally
            ' Drops the references to the COM objects whether or not the copy succeeded.
            copyTargetObject = Nothing
            archiveItemsCount = Nothing
            archiveObject = Nothing
            shellAppObject = Nothing

        End Try

        Return compressResult

    End Function

    Private Sub CreateEmptyZip(ByVal archive As String)
        ' FileMode.Create would overwrite a file, but this runs only when the archive is missing.
        Using fs As New FileStream(archive, FileMode.Create)
            fs.Write(EMPTYZIP_ARRAY, 0, EMPTYZIP_ARRAY.Length)
        End Using
    End Sub

    Public Sub Register() Implements IRegisterMetadata.Register
        Dim metadata As New DesignerMetadata()
        ' Registers the standard designers for the built-in activities first.
        metadata.Register()
        Dim builder = New AttributeTableBuilder()
        builder.AddCustomAttributes(GetType(ZipCompressActivity), New DesignerAttribute(GetType(ZipCompressActivityDesigner)))
        builder.AddCustomAttributes(GetType(ZipCompressActivity), New ToolboxBitmapAttribute("Images/Activity/zippedfile.png"))

        builder.AddCustomAttributes(GetType(ZipCompressActivity), "ArchiveFileName",
                                    New CategoryAttribute(GetResourceStrings("ACtZCPropertyCategory", "処理の設定")),
                                    New DisplayNameAttribute(GetResourceStrings("ACtZCArchiveFileNameProperty", "圧縮ファイル名")),
                                    New DescriptionAttribute(GetResourceStrings("ACtZCArchiveFileNameDescription", "出力する圧縮ファイル名を設定します。")))
        builder.AddCustomAttributes(GetType(ZipCompressActivity), "TargetFileName",
                                    New CategoryAttribute(GetResourceStrings("ACtZCPropertyCategory", "処理の設定")),
                                    New DisplayNameAttribute(GetResourceStrings("ACtZCTargetFileNameProperty", "圧縮するファイル")),
                                    New DescriptionAttribute(GetResourceStrings("ACtZCTargetFileNameDescription", "圧縮するファイル名を設定します。")))
        builder.AddCustomAttributes(GetType(ZipCompressActivity), "Results",
                                    New CategoryAttribute(GetResourceStrings("ACtZCPropertyCategory", "処理の設定")),
                                    New DisplayNameAttribute(GetResourceStrings("ACtZCResultsProperty", "結果を受取る変数")),
                                    New DescriptionAttribute(GetResourceStrings("ACtZCResultsDescription", "圧縮が正しく行えたか結果を返却します。")))

        ' Publishes the table so the designer picks up the attributes.
        MetadataStore.AddAttributeTable(builder.CreateTable())
    End Sub

    Private Shared Function GetResourceStrings(ByVal resourceName As String, ByVal defaultStrings As String) As Object
        ' Returns the default text when the resource is missing or blank.
        Dim strResource As String = Application.Current.TryFindResource(resourceName)
        If strResource Is Nothing = True OrElse strResource.Trim() = "" Then strResource = defaultStrings
        Return strResource
    End Function

End Class
