' Hosts a workflow designer inside a ribbon window, with a toolbox, a property inspector and a
' trace pane. It can load, save and run workflows while the designer highlights each activity as
' it executes. CreateNewDesigner rebuilds the designer, wallpaper grid and trace box whenever a
' workflow is created, opened, dropped or saved. ExecuteWorkflow writes the current model to a
' temporary file and either hands that file to an external console runner or loads it into a
' WorkflowApplication. In the second case the tracking callbacks map each tracked runtime activity
' back to a source location through _srcDict and _activityIdDict, which ExecuteWorkflow rebuilds
' before each run. Window settings, the wait time and the wallpaper choice go to My.Settings on
' close, and the temporary files from runs are deleted then.
Imports System.IO
Imports System.Activities
Imports System.Activities.Core.Presentation
Imports System.Activities.Debugger
Imports System.Activities.DurableInstancing
Imports System.Activities.Presentation
Imports System.Activities.Presentation.Model
Imports System.Activities.Presentation.Services
Imports System.Activities.Presentation.Toolbox
Imports System.Activities.Presentation.View
Imports System.Activities.Statements
Imports System.Activities.Tracking
Imports System.Activities.Validation
Imports System.Activities.XamlIntegration
Imports System.Activities.Presentation.Debug
Imports Microsoft.Win32
Imports System.Windows.Controls.Ribbon
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Xaml
Imports System.Text

''' <summary>
''' Holds one WorkflowDesigner at a time in the designer field. Every member that reads designer
''' assumes CreateNewDesigner has already run, which first happens in MainWindow_Loaded.
''' </summary>
Public Class MainWindow
    Inherits System.Windows.Controls.Ribbon.RibbonWindow

    ''' <summary>
    ''' 全てを表す指定子
    ''' </summary>
    ''' <remarks></remarks>
    Private Const all As String = "*"

    ''' <summary>
    ''' 各アクティビティ実行時の既定の待機時間(ミリ秒)
    ''' </summary>
    ''' <remarks></remarks>
    Private Const VISUALTRACE_WAITTIME As Integer = 500

    ''' <summary>
    ''' ワークフローの操作を行うクラス
    ''' </summary>
    Private designer As WorkflowDesigner
    ''' <summary>
    ''' ステップ実行参加クラス
    ''' </summary>
    Dim debugger As System.Activities.Presentation.Debug.IDesignerDebugView

    ''' <summary>
    ''' 開かれているワークフローファイルを保持するフィールド
    ''' </summary>
    ''' <remarks></remarks>
    Private editingActivity As Sequence

    ''' <summary>
    ''' トラッキングクラス
    ''' </summary>
    ''' <remarks></remarks>
    Private customTracker As VisualTrackingParticipant


    ''' <summary>
    ''' 一時ファイル一覧
    ''' </summary>
    ''' <remarks></remarks>
    Private _tmpFileList As New List(Of String)

    ''' <summary>
    ''' 作成するワークフロー種別
    ''' </summary>
    ''' <remarks></remarks>
    Private _createType As Integer = enmCreateType.Sequential

    ''' <summary>
    ''' 編集中のワークフロー定義ファイル名
    ''' </summary>
    ''' <remarks></remarks>
    Private _editingFilename As String = ""

    ''' <summary>
    ''' 実行中のワークフロー定義ファイル名
    ''' </summary>
    ''' <remarks></remarks>
    Private _executingFilename As String = ""

    ''' <summary>
    ''' 保存処理を行ったかどうかを表すフラグ
    ''' </summary>
    ''' <remarks></remarks>
    Private _firstSaved As Boolean = False

    ''' <summary>
    ''' 同期用オブジェクト
    ''' </summary>
    ''' <remarks></remarks>
    Private _executingSynclock As New Object

    ''' <summary>
    ''' 実行中かどうかを表すフラグ
    ''' </summary>
    ''' <remarks></remarks>
    Private _executing As Boolean = False


    ''' <summary>
    ''' 実行時WFアプリケーション
    ''' </summary>
    ''' <remarks></remarks>
    Private _wfApps As WorkflowApplication

    ''' <summary>
    ''' 実行時WFのインスタンスID
    ''' </summary>
    ''' <remarks></remarks>
    Private _executionWorkflowId As Guid

    ''' <summary>
    ''' 実行時トレーシング情報を表すテキストボックス
    ''' </summary>
    ''' <remarks></remarks>
    Private _traceTextBox As TextBox


    ''' <summary>
    ''' ソース位置を保持するテーブル
    ''' </summary>
    ''' <remarks></remarks>
    Private _srcDict As New Dictionary(Of Object, System.Activities.Debugger.SourceLocation)

    ''' <summary>
    ''' ActivityのID情報と紐づけたデータを保持するテーブル
    ''' </summary>
    ''' <remarks></remarks>
    Private _activityIdDict As New Dictionary(Of String, Activity)

    ''' <summary>
    ''' 各アクティビティの待機時間(キー押下まで)
    ''' </summary>
    ''' <remarks></remarks>
    Private _waitTime As String = ""

    ''' <summary>
    ''' ワークフロー実行時の効果音を使用する場合にTrue
    ''' </summary>
    ''' <remarks></remarks>
    Private _useVoice As Boolean = False

    ''' <summary>
    ''' ワークフローの状態を示す列挙値
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum WorkflowEventEnum
        ''' <summary>
        ''' These values only select which sound PlayVoice plays for a run event.
        ''' </summary>
        Start
        Complete
        Abort
        UnHandledException
    End Enum

    ''' <summary>
    ''' 作成するワークフロー種類を示す列挙体
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enmCreateType
        ''' <summary>
        ''' _createType holds these values as an Integer, and CreateNewDesigner switches on them
        ''' when no file name is given.
        ''' </summary>
        Sequential = 0
        Flowchart = 1
        Statemachine = 2
        WorkflowService = 3
    End Enum

    ''' <summary>
    ''' WF実行中かどうかを示すプロパティ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Executing As Boolean
        Set(value As Boolean)
            ' Button states are updated together with the flag under one lock, so Execute and
            ' Pause are never enabled at the same time. The setter touches controls, so it must
            ' run on the UI thread, which is why the run callbacks marshal through
            ' SetExecutingProperty.
            SyncLock _executingSynclock
                _executing = value
                btnExecute.IsEnabled = Not value
                btnPause.IsEnabled = value
            End SyncLock
        End Set
        Get
            ' The getter reads the flag without taking the lock.
            Return _executing
        End Get
    End Property


    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    ''' <summary>
    ''' 初期化処理
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnInitialized(e As System.EventArgs)

        ' The base call runs first so that the XAML-defined content exists before the designer
        ' metadata and resources below are added.
        MyBase.OnInitialized(e)

        'メタデータの登録（アタッチトプロパティの登録をしてくれる）
        Dim m As DesignerMetadata = New DesignerMetadata
        ' Registering the designer metadata attaches the standard activity designers, and it must
        ' happen before any WorkflowDesigner is created in CreateNewDesigner.
        m.Register()
        ' This partial method has no body here, so the call does nothing unless another partial
        ' declaration supplies one.
        RegisterCustomActivities()

        'アイコンリソース追加
        '※ワークフローをただデザイン表示するだけならば不要
        Dim icons As New ResourceDictionary()
        ' The icon dictionary from the designer assembly is merged into the window resources so
        ' toolbox and designer items can show their icons.
        icons.Source = _
        New Uri("pack://application:,,,/System.Activities.Presentation;V4.0.0.0;31bf3856ad364e35;component/themes/icons.xaml")
        Resources.MergedDictionaries.Add(icons)

        ' Setting the property rather than the field also sets the initial state: Execute enabled
        ' and Pause disabled.
        Executing = False

    End Sub

    ''' <summary>
    ''' このウインドウ初期化後の処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MainWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)

        '壁紙設定
        Dim selectedWallpaper As String = My.Settings.Wallpaper
        ' The saved wallpaper name is matched against the item contents of the first category in
        ' the first gallery. If nothing matches, no wallpaper is selected, and a blank setting
        ' skips the search.
        If selectedWallpaper.Trim() <> "" Then
            For Each gitem As RibbonGalleryItem In _
                CType(CType(cmbWallpaper.Items(0), RibbonGallery).Items(0), RibbonGalleryCategory).Items
                If gitem.Content = selectedWallpaper Then
                    CType(cmbWallpaper.Items(0), RibbonGallery).SelectedValue = gitem
                    Exit For
                End If
            Next
        End If

        'デザイナー初期化処理
        CreateNewDesigner("")

        'アクティビティ設定
        LoadActivities()

        'Ribbon UIとワークフローデザイナーとの関連付け
        Dim mainDesignerView As DesignerView = designer.Context.Services.GetService(Of DesignerView)()
        ' The ribbon edit buttons route their commands to the DesignerView of the designer that
        ' CreateNewDesigner has just created, so that call must come first.
        btnUndo.CommandTarget = mainDesignerView
        btnRedo.CommandTarget = mainDesignerView
        btnCopy.CommandTarget = mainDesignerView
        btnPaste.CommandTarget = mainDesignerView
        btnCut.CommandTarget = mainDesignerView

        '最大化する
        If My.Settings.Maximized Then
            ' The window is maximized only after the designer and toolbox are in place.
            Me.WindowState = WindowState.Maximized
        End If
    End Sub

    ''' <summary>
    ''' ウィンドウ終了時の処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>終了時は設定保存</remarks>
    Private Sub RibbonWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)

        '設定の保存
        With My.Settings
            ' Every setting is read from the live controls at close time. For example, a window at
            ' Left 120.6 is stored as 121, because CInt rounds.
            .CurerntFolder = ""
            .UseConsole = chkExecuteOnConsole.IsChecked
            .UsePersist = chkSqlPersist.IsChecked
            Dim waitTimeValue As Integer
            ' A non-numeric wait time such as "abc" fails TryParse and is stored as 0, while "300"
            ' is stored as 300.
            If Integer.TryParse(txtWaitTime.Text, waitTimeValue) Then
                .WaitTime = waitTimeValue
            Else
                .WaitTime = 0
            End If
            .Height = CInt(Me.Height)
            .Width = CInt(Me.Width)
            .WindowX = CInt(Me.Left)
            .WindowY = CInt(Me.Top)
            .SplitX = CInt(ControlGrid.ActualWidth)
            .UseWallpaper = chkWallpaper.IsChecked
            ' The wallpaper name is kept only while the combo box is enabled; otherwise an empty
            ' name is stored, which MainWindow_Loaded treats as no wallpaper.
            If cmbWallpaper.IsEnabled Then
                .Wallpaper = cmbWallpaper.Text
            Else
                .Wallpaper = ""
            End If
            .UseVoice = False
            .Maximized = (Me.WindowState = WindowState.Maximized)

        End With
        ' Save persists the values assigned in the With block above.
        My.Settings.Save()

        '一時ファイルの削除
        For Each fName As String In _tmpFileList
            ' Each temporary file written by ExecuteWorkflow is deleted on its own, and any
            ' failure is swallowed so that one locked file does not stop the rest or the shutdown.
            Try
                If File.Exists(fName) Then
                    File.Delete(fName)
                End If
            Catch ex As Exception
                '何もしない
            End Try
        Next
    End Sub

    ''' <summary>
    ''' デザイナーエリアにドロップされた場合の処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DesignerArea_Drop(sender As Object, e As System.Windows.DragEventArgs) Handles DesignerArea.Drop

        ' Only file drops are handled, and any other drag data is ignored.
        If Not e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Exit Sub
        End If

        ' A null or empty file list ends the handler before the user is asked anything.
        Dim targetFiles As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
        If targetFiles Is Nothing Then
            Exit Sub
        End If
        If targetFiles.Length <= 0 Then
            Exit Sub
        End If

        '新しくワークフロー読み込むかの確認
        Dim msg As String = CStr(Application.Current.TryFindResource("MsgDropItemLoad"))
        ' An empty resource string falls back to the built-in Japanese prompt, and the same
        ' pattern is used for every message resource in this window.
        If msg.Trim() = "" Then
            msg = "新しくワークフローを読み込みますか？"
        End If
        ' No is the default button, so pressing Enter keeps the current workflow. If several files
        ' are dropped, only the first one is loaded.
        If MessageBox.Show(msg, My.Application.Info.Title, _
                           MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = Windows.MessageBoxResult.No Then
            '読み込まない
            Exit Sub
        End If

        'ひとまず1つめのものだけ読み込み
        CreateNewDesigner(targetFiles(0))
    End Sub

    ''' <summary>
    ''' アクティビティをToolboxに設定する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadActivities()
        ' DirectCast requires ToolboxArea to hold a ToolboxControl; any other child throws an
        ' InvalidCastException here.
        Dim tb As ToolboxControl = DirectCast(ToolboxArea.Child, System.Activities.Presentation.Toolbox.ToolboxControl)


        '制御
        tb.Categories.Add(New ToolboxCategory("フロー制御"))
        ' Each new category is the last one in the collection at this point, so the Count - 1
        ' index reaches the category just added. The same pattern repeats for every category
        ' below.
        With tb.Categories(tb.Categories.Count - 1)
            ' Generic activities are registered closed over String, and factory types such as
            ' ForEachWithBodyFactory make the toolbox create the activity together with its body.
            .Add(CreateToolboxItemWrapper(GetType(Core.Presentation.Factories.ForEachWithBodyFactory(Of String)), "ForEach"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.If), "If"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.Parallel), "Parallel"))
            .Add(CreateToolboxItemWrapper(GetType(Core.Presentation.Factories.ParallelForEachWithBodyFactory(Of String)), "ParallelForEach"))
            .Add(CreateToolboxItemWrapper(GetType(Core.Presentation.Factories.PickWithTwoBranchesFactory), "Pick"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.PickBranch), "PickBranch"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.Sequence), "Sequence"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.Switch(Of String)), "Switch"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.While), "While"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.DoWhile), "DoWhile"))
        End With

        'フロー
        tb.Categories.Add(New ToolboxCategory("フローチャート"))
        With tb.Categories(tb.Categories.Count - 1)
            .Add(CreateToolboxItemWrapper(GetType(Statements.Flowchart), "Flowchart"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.FlowDecision), "FlowDecision"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.FlowSwitch(Of String)), "FlowSwitch"))
        End With

        'メッセージング
        tb.Categories.Add(New ToolboxCategory("メッセージング"))
        With tb.Categories(tb.Categories.Count - 1)
            .Add(CreateToolboxItemWrapper(GetType(ServiceModel.Activities.CorrelationScope), "CorrelationScope"))
            .Add(CreateToolboxItemWrapper(GetType(ServiceModel.Activities.InitializeCorrelation), "InitializeCorrelation"))
            .Add(CreateToolboxItemWrapper(GetType(ServiceModel.Activities.Receive), "Receive"))
            .Add(CreateToolboxItemWrapper(GetType(ServiceModel.Activities.ReceiveReply), "ReceiveReply"))
            .Add(CreateToolboxItemWrapper(GetType(ServiceModel.Activities.Presentation.Factories.ReceiveAndSendReplyFactory), "ReceiveAndSendReply"))
            .Add(CreateToolboxItemWrapper(GetType(ServiceModel.Activities.Send), "Send"))
            .Add(CreateToolboxItemWrapper(GetType(ServiceModel.Activities.SendReply), "SendReply"))
            .Add(CreateToolboxItemWrapper(GetType(ServiceModel.Activities.Presentation.Factories.SendAndReceiveReplyFactory), "SendAndReceiveReply"))
            ' The empty display name is filled in by CreateToolboxItemWrapper.
            .Add(CreateToolboxItemWrapper(GetType(ServiceModel.Activities.TransactedReceiveScope), ""))
        End With

        'ランタイム
        tb.Categories.Add(New ToolboxCategory("ランタイム"))
        With tb.Categories(tb.Categories.Count - 1)
            .Add(CreateToolboxItemWrapper(GetType(Statements.Persist), "Persist"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.TerminateWorkflow), "TerminateWorkflow"))
        End With

        'プリミティブ
        tb.Categories.Add(New ToolboxCategory("プリミティブ"))
        With tb.Categories(tb.Categories.Count - 1)
            .Add(CreateToolboxItemWrapper(GetType(Statements.Assign), "Assign"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.Delay), "Delay"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.InvokeMethod), "InvokeMethod"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.WriteLine), "WriteLine"))
        End With

        'トランザクション
        tb.Categories.Add(New ToolboxCategory("トランザクション"))
        With tb.Categories(tb.Categories.Count - 1)
            .Add(CreateToolboxItemWrapper(GetType(Statements.CancellationScope), "CancellationScope"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.CompensableActivity), "CompensableActivity"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.Compensate), "Compensate"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.Confirm), "Confirm"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.TransactionScope), "TransactionScope"))
        End With

        'コレクション
        tb.Categories.Add(New ToolboxCategory("コレクション"))
        With tb.Categories(tb.Categories.Count - 1)
            .Add(CreateToolboxItemWrapper(GetType(Statements.AddToCollection(Of String)), "AddToCollection"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.ClearCollection(Of String)), "ClearCollection"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.ExistsInCollection(Of String)), "ExistsInCollection"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.RemoveFromCollection(Of String)), "RemoveFromCollection"))
        End With

        'エラー処理
        tb.Categories.Add(New ToolboxCategory("エラー処理"))
        With tb.Categories(tb.Categories.Count - 1)
            .Add(CreateToolboxItemWrapper(GetType(Statements.Rethrow), "Rethrow"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.Throw), "Throw"))
            .Add(CreateToolboxItemWrapper(GetType(Statements.TryCatch), "TryCatch"))
        End With

        '移行
        tb.Categories.Add(New ToolboxCategory("移行"))
        With tb.Categories(tb.Categories.Count - 1)
            .Add(CreateToolboxItemWrapper(GetType(System.Activities.Statements.Interop), "Interop"))
        End With

        ' This partial method has no body here, so custom toolbox items appear only when another
        ' partial declaration supplies one.
        LoadCustomActivities(tb)
    End Sub

    ''' <summary>
    ''' 独自アクティビティのメタデータを登録する(実装のないプログラムでは何もしない)
    ''' </summary>
    Partial Private Sub RegisterCustomActivities()
    End Sub

    ''' <summary>
    ''' 独自アクティビティをToolboxに設定する(実装のないプログラムでは何もしない)
    ''' </summary>
    Partial Private Sub LoadCustomActivities(tb As ToolboxControl)
    End Sub

    ''' <summary>
    ''' ToolboxItemWrapperオブジェクトを生成する
    ''' </summary>
    ''' <param name="targetType"></param>
    ''' <param name="dispName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateToolboxItemWrapper(targetType As Type, dispName As String) As ToolboxItemWrapper
        ' A blank name is derived from the type. A name given by the caller is used as it stands.
        If dispName.Trim() = "" Then
            If targetType.IsGenericType Then
                ' For a generic type, the name of the open definition is used, which keeps the
                ' arity suffix. For example, ForEachWithBodyFactory(Of String) would become
                ' "ForEachWithBodyFactory`1".
                dispName = targetType.GetGenericTypeDefinition().Name
            Else
                ' TransactedReceiveScope with a blank name is shown as "TransactionReceiveScope",
                ' and any other non-generic type shows its own Name.
                If targetType.Name.Contains("TransactedReceiveScope") Then
                    dispName = "TransactionReceiveScope"
                Else
                    dispName = targetType.Name

                End If
            End If
        End If
        ' ToolboxItemWrapper keeps the type, so the designer creates a new instance of it on each
        ' drop.
        Return New ToolboxItemWrapper(targetType, dispName)

    End Function

    ''' <summary>
    ''' 新しいワークフロー編集画面を作成する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateNewDesigner(targetFilename As String)

        ' A new WorkflowDesigner replaces the old one on every call. As a result, the designer
        ' field, the debug view and the views placed in the panes below all belong to the latest
        ' call.
        designer = New WorkflowDesigner

        Dim initialValue As Object = Nothing

        'デバッグマネージャへの参照を取得しておく
        Me.debugger = designer.DebugManagerView

        ' For the Sequential and Flowchart cases, the initial activity is wrapped in an
        ' ActivityBuilder so that the designer edits a named root that can take arguments.
        Dim builder As New ActivityBuilder

        Dim wallpaperUri As Uri

        '未保存状態に設定
        _firstSaved = False

        ' An empty name creates a new workflow of the type in _createType, and the title then gets
        ' a trailing "*". Any other name loads that file and marks it as saved.
        If String.IsNullOrEmpty(targetFilename) Then
            Select Case _createType
                Case enmCreateType.Sequential
                    initialValue = New Statements.Sequence
                    builder.Name = "Sequence"
                    _editingFilename = "sequence.xaml"
                Case enmCreateType.Flowchart
                    initialValue = New Statements.Flowchart
                    builder.Name = "Flowchart"
                    _editingFilename = "flowchart.xaml"
                Case enmCreateType.Statemachine
                    '今回は未対応
                Case enmCreateType.WorkflowService
                    ' A workflow service is loaded directly rather than through the builder, so
                    ' initialValue stays Nothing and the builder load below is skipped.
                    designer.Load(New ServiceModel.Activities.WorkflowService() With {.ConfigurationName = "Service1", .Name = "Service1"})
                    _editingFilename = "workflowService.xaml"
            End Select
        Else
            ' Load is given the file path, so the designer records it. GetSourceLocationMap later
            ' reads that path through WorkflowFileItem.
            designer.Load(targetFilename)
            _firstSaved = True
            _editingFilename = targetFilename
        End If

        ' This runs only when a Sequence or Flowchart was created above.
        If initialValue IsNot Nothing Then
            builder.Implementation = initialValue
            designer.Load(builder)
        End If

        'タイトルにファイル名を表示する(未保存の場合は*を付ける)
        Dim windowTitle As String = My.Application.Info.Title & "[" & _editingFilename & "]"
        ' Example: a new flowchart gives "<title>[flowchart.xaml]*", and an opened file gives
        ' "<title>[<path>]" with no asterisk.
        If Not _firstSaved Then
            windowTitle &= "*"
        End If
        Me.Title = windowTitle

        '壁紙を表示する場合はデザイナーを半透明にする
        Dim designerContent As UIElement = designer.View
        ' The wallpaper image is added first and the designer view second, so the designer draws
        ' on top. chkWallpaper_Click relies on the designer being at index 1.
        Dim designerGrid As Grid = New Grid
        Dim img As Image = New Image

        ' An opacity of 0.9 lets the wallpaper show faintly through the designer, and a null
        ' IsChecked counts as unchecked.
        If chkWallpaper.IsChecked.GetValueOrDefault() Then
            designerContent.Opacity = 0.9
        Else
            designerContent.Opacity = 1
        End If

        ' The image is given a source only when the gallery selection carries a Uri, and it is
        ' added to the grid in either case.
        wallpaperUri = GetSelectedWallpaperUri()
        If wallpaperUri IsNot Nothing Then
            SetWallpaper(img, wallpaperUri)
        End If

        ' The image is always the first child, which keeps the grid layout the same for the
        ' wallpaper handlers.
        designerGrid.Children.Add(img)
        designerGrid.Children.Add(designerContent)
        DesignerArea.Child = designerGrid

        ' The property inspector belongs to the new designer, so it must be replaced along with
        ' the view.
        PropertyArea.Child = designer.PropertyInspectorView

        'テキストボックスを追加する
        AddTrackingTextBox()

    End Sub

    ''' <summary>
    ''' 壁紙に設定する対象のURIを取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSelectedWallpaperUri() As Uri
        Dim ret As Uri
        ' The selected item's Tag must hold a Uri. A missing selection or any other Tag type gives
        ' Nothing, and then no wallpaper is drawn.
        Dim selItem As RibbonGalleryItem = CType(cmbWallpaper.Items(0), RibbonGallery).SelectedValue
        If selItem Is Nothing OrElse Not TypeOf selItem.Tag Is Uri Then
            ret = Nothing
        Else
            ret = DirectCast(selItem.Tag, Uri)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' グリッドの背景色にイメージを設定する
    ''' </summary>
    ''' <param name="targetControl">壁紙を設定する対象のコントロール</param>
    ''' <remarks></remarks>
    Private Sub SetWallpaper(targetControl As Image, gUri As Uri)
        ' A null Uri clears the picture while keeping the image element in the grid.
        If gUri Is Nothing Then
            targetControl.Source = Nothing
        Else
            targetControl.Source = New BitmapImage(gUri)
        End If
        ' Uniform stretch keeps the aspect ratio, and right alignment with right-to-left flow
        ' anchors the picture to the right edge of the designer area.
        targetControl.Stretch = Stretch.Uniform
        targetControl.HorizontalAlignment = Windows.HorizontalAlignment.Right
        targetControl.FlowDirection = Windows.FlowDirection.RightToLeft

    End Sub

#Region "Ribbon UI定義"
    ''' <summary>
    ''' アプリケーションの終了
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub QuitApplication(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Shutdown triggers the window's Closing handler, so settings are saved and temporary
        ' files are removed on this path too.
        My.Application.Shutdown()
    End Sub

    ''' <summary>
    ''' ワークフロー定義ファイル保存
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SaveWorkflow(sender As Object, e As System.Windows.RoutedEventArgs)

        'ファイル保存のためのダイアログを開く
        Dim sfdialog As New Microsoft.Win32.SaveFileDialog()
        ' The dialog suggests the current file name, for example "sequence.xaml" for a new
        ' sequence, and adds the extension when the user omits it.
        With sfdialog
            .AddExtension = True
            .CheckFileExists = False
            .Filter = "ワークフロー(*.xaml)|*.xaml|ワークフローサービス(*.xamlx) |*.xamlx|全てのファイル(*.*)|*.*"
            .FileName = _editingFilename
        End With

        'ダイアログのOKが選択されたかどうか
        If sfdialog.ShowDialog().GetValueOrDefault Then
            ' The wait cursor is restored in Finally, whether saving succeeds or fails.
            Me.Cursor = Cursors.Wait

            '定義ファイル作成はここ
            designer.Flush()

            ' Any exception from serializing or saving is shown in a message box, and the current
            ' designer is then left as it was.
            Try
                ' The model root is serialized as XAML into an in-memory string with the builder
                ' writer, which turns an ActivityBuilder root into an Activity definition.
                Dim modelServiceRoot As ModelItem = designer.Context.Services.GetService(Of ModelTreeManager)().Root
                Dim xamlBuilder As New StringBuilder
                Dim schema As New XamlSchemaContext
                Dim builderWriter As XamlWriter = ActivityXamlServices.CreateBuilderWriter( _
                                                    New IgnorableXamlXmlWriter(New StringWriter(xamlBuilder), schema))
                ' Flush has already pushed pending edits into the model, so the current value here
                ' matches what the user sees.
                XamlServices.Save(builderWriter, modelServiceRoot.GetCurrentValue)

                ' After the file is written, CreateNewDesigner reloads it from disk. That sets
                ' _firstSaved and drops the "*" from the title.
                designer.Save(sfdialog.FileName)

                '保存後にファイルを再度読み込む
                CreateNewDesigner(sfdialog.FileName)
            Catch ex As Exception
                MessageBox.Show(ex.Message, My.Application.Info.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Finally
                Me.Cursor = Cursors.Arrow
            End Try
        End If
    End Sub

    ''' <summary>
    ''' ワークフロー定義ファイルを開く
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OpenWorkflow(sender As Object, e As System.Windows.RoutedEventArgs)

        ' CheckFileExists rejects names that do not exist, so CreateNewDesigner is only given an
        ' existing path.
        Dim ofdialog As New Microsoft.Win32.OpenFileDialog()
        With ofdialog
            .AddExtension = True
            ' Cancelling the dialog leaves the current designer untouched.
            .CheckFileExists = True
            .Filter = "ワークフロー(*.xaml)|*.xaml|ワークフローサービス(*.xamlx) |*.xamlx|全てのファイル(*.*)|*.*"
        End With

        'ダイアログのOKが選択されたかどうか
        If ofdialog.ShowDialog().GetValueOrDefault Then
            'ワークフロー再作成
            CreateNewDesigner(ofdialog.FileName)
        End If


    End Sub

    ''' <summary>
    ''' 新規ワークフロー作成時
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>ワークフロー作成ボタンクリック時の処理</remarks>
    Private Sub CreateNewWorkflowClick(sender As Object, e As System.Windows.RoutedEventArgs)
        '作成対象のワークフロー種類を取得する
        Dim selectedItemName As String = CType(sender, System.Windows.Controls.Control).Name

        ' The sender's Name is compared against both the menu item and the ribbon item for each
        ' type. Any name that matches none of them selects WorkflowService.
        If selectedItemName = mnuNewSequence.Name OrElse selectedItemName = mniNewSequence.Name Then
            '特になしシーケンシャル　
            _createType = enmCreateType.Sequential
        ElseIf selectedItemName = mnuNewFlowchart.Name OrElse selectedItemName = mniNewFlowchart.Name Then
            'フローチャート
            _createType = enmCreateType.Flowchart
        ElseIf selectedItemName = mnuNewStatemachine.Name OrElse selectedItemName = mniNewStateMachine.Name Then
            'ステートマシン
            _createType = enmCreateType.Statemachine
        Else
            'ワークフローサービス
            _createType = enmCreateType.WorkflowService
        End If

        ' The chosen type is stored in _createType first, because CreateNewDesigner reads it when
        ' no file name is given.
        CreateNewDesigner("")

    End Sub

    ''' <summary>
    ''' ワークフロー実行開始
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ExecuteWorkflow(sender As Object, e As System.Windows.RoutedEventArgs)
        '実行前チェック
        '今回はエラー状態かどうかのみ
        If designer.IsInErrorState Then
            'エラーがある場合は終了する
            Dim msg As String = CStr(Application.Current.TryFindResource("MsgCheckExceptionInFlow"))
            ' A designer with validation errors is never run. The message comes from resources,
            ' with a built-in fallback.
            If msg.Trim() = "" Then
                msg = "ワークフロー中にエラーがあります。"
            End If
            MessageBox.Show(msg, My.Application.Info.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        '一時ファイル作成
        Me.Cursor = Cursors.Wait
        ' Execute is disabled from here on. Each failure path below sets the flag back to False
        ' before leaving.
        Executing = True

        ' The trace box is cleared at the start of each run, so it only shows records from this
        ' run.
        _traceTextBox.Clear()

        ' Flush commits pending edits in the designer so that the file saved below matches the
        ' canvas.
        designer.Flush()

        ' The temporary file is tracked in _tmpFileList and deleted when the window closes, not
        ' after the run.
        Dim fName As String = My.Computer.FileSystem.GetTempFileName()
        Try
            Dim modelServiceRoot As ModelItem = designer.Context.Services.GetService(Of ModelTreeManager)().Root
            Dim xamlBuilder As New StringBuilder
            Dim schema As New XamlSchemaContext
            Dim builderWriter As XamlWriter = ActivityXamlServices.CreateBuilderWriter( _
                                                    New IgnorableXamlXmlWriter(New StringWriter(xamlBuilder), schema))
            XamlServices.Save(builderWriter, modelServiceRoot.GetCurrentValue)

            designer.Save(fName)
            ' The path is recorded only after Save succeeds. The catch blocks restore the cursor
            ' and the Executing state before returning.
            _tmpFileList.Add(fName)
            _executingFilename = fName
        Catch nex As NullReferenceException
            MessageBox.Show(nex.Message, My.Application.Info.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Me.Cursor = Cursors.Arrow
            Executing = False
            Exit Sub
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Application.Info.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Me.Cursor = Cursors.Arrow
            Executing = False
            Exit Sub
        End Try

        ' The SQL instance store is created only when persistence is checked and is attached only
        ' to an in-designer run. The console path below does not use it.
        Dim store As SqlWorkflowInstanceStore = Nothing
        If chkSqlPersist.IsChecked Then
            Dim conStrBuilder As New SqlClient.SqlConnectionStringBuilder
            conStrBuilder.DataSource = "127.0.0.1\SQLEXPRESS"
            conStrBuilder.InitialCatalog = "WF4"
            conStrBuilder.IntegratedSecurity = True
            store = New SqlWorkflowInstanceStore(conStrBuilder.ToString())
        End If

        'コンソールアプリケーションで実行する
        If chkExecuteOnConsole.IsChecked Then
            PlayVoice(WorkflowEventEnum.Start)
            ' The path is wrapped in quotes so that a temporary path with spaces reaches the
            ' external runner as one /wfile: argument.
            System.Diagnostics.Process.Start("ConsoleExecuter.exe", "/wfile:" & """" & fName & """")
            Me.Cursor = Cursors.Arrow
            ' The run happens in another process, so the window returns to the idle state at once
            ' and receives no callbacks from that run.
            Executing = False

            Exit Sub
        End If

        'このデザイナー上で実行する
        Dim targetActivity As Activity = ActivityXamlServices.Load(fName)
        ' The activity is loaded back from the temporary file, so the objects that run are
        ' separate from the designer's model objects. The source-location maps below bridge the
        ' two.
        Try
            Me.Cursor = Cursors.Arrow

            ' インストルメントする
            'Activity自体をインストルメントする場合は、実行前にこれを呼び出しておく
            WorkflowInspectionServices.CacheMetadata(targetActivity)

            'ソースコード位置情報を取得するためのデータを作成する
            _srcDict = GetSourceLocationMap(targetActivity)

            'アクティビティIDきーの情報
            _activityIdDict = GetIdActivityMap()

            'トレーシング設定
            customTracker = New VisualTrackingParticipant
            ' The profile decides which records reach OnTrackingRecordReceived, and the id map
            ' lets the participant resolve activity ids.
            customTracker.TrackingProfile = CreateTrackingProfile()
            ' The source-location map must be built before the id map, because GetIdActivityMap
            ' reads the keys of _srcDict.
            customTracker.ActivityIdToWorkflowElementMap = _activityIdDict
            AddHandler customTracker.TrackingRecordReceived, AddressOf OnTrackingRecordReceived

            '実行準備する
            _wfApps = New WorkflowApplication(targetActivity)
            ' Passing the UI SynchronizationContext means the workflow application dispatches its
            ' work through the UI thread's context.
            _wfApps.SynchronizationContext = SynchronizationContext.Current
            If store IsNot Nothing Then
                _wfApps.InstanceStore = store
            End If

            'イベント設定
            _wfApps.Completed = AddressOf Completed
            ' The handlers below each reset Executing and clear the highlight in the designer.
            _wfApps.Aborted = AddressOf Aborted
            _wfApps.OnUnhandledException = AddressOf OnUnhandledException
            _wfApps.PersistableIdle = AddressOf PersistableIdle

            '拡張情報設定
            _wfApps.Extensions.Add(customTracker)

            '効果音設定
            _useVoice = False

            '実行時パラメータ設定
            _waitTime = txtWaitTime.Text

            '実行開始
            PlayVoice(WorkflowEventEnum.Start)
            ' Run starts the instance and returns without waiting for it to finish. The end of the
            ' run is reported through the handlers set above.
            _wfApps.Run()
            ' The instance id is read after Run and kept in _executionWorkflowId.
            _executionWorkflowId = _wfApps.Id
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Application.Info.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ' If setup or start fails, the flag is reset so that Execute becomes usable again.
            Executing = False
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' ワークフロー実行停止
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub PauseWorkflow(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Before any in-designer run, there is no application to cancel.
        If _wfApps Is Nothing Then
            Exit Sub
        End If

        '一応キャンセル
        _wfApps.Cancel()
    End Sub
#End Region

#Region "ワークフロー実行時イベントハンドラ"
    ''' <summary>
    ''' 完了時の処理
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Completed(e As System.Activities.WorkflowApplicationCompletedEventArgs)

        ' All three end handlers share one order: sound, message box, clearing the highlight, and
        ' then resetting Executing.
        PlayVoice(WorkflowEventEnum.Complete)

        '実行状態を終了状態に変更する
        Dim msg As String = CStr(Application.Current.TryFindResource("MsgComplete"))
        If msg.Trim() = "" Then
            msg = "ワークフローの実行が終了しました。"
        End If
        ' The message box blocks this callback until the user closes it, so the highlight and
        ' buttons change only afterwards.
        MessageBox.Show(msg, My.Application.Info.Title, MessageBoxButton.OK, MessageBoxImage.Information)

        ' Setting CurrentLocation to Nothing removes the highlight left on the last executed
        ' activity.
        designer.DebugManagerView.CurrentLocation = Nothing

        ' When called off the UI thread, the reset is posted to the dispatcher, because the
        ' Executing setter touches buttons.
        If CheckAccess() Then
            Executing = False
        Else
            ' BeginInvoke queues the call and does not wait for it.
            Me.Dispatcher.BeginInvoke(New Action(Of Boolean)(AddressOf SetExecutingProperty), False)
        End If

    End Sub

    ''' <summary>
    ''' 停止時の処理
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Aborted(e As System.Activities.WorkflowApplicationAbortedEventArgs)

        ' The Abort sound is played, and the rest of the handler follows the same steps as
        ' Completed.
        PlayVoice(WorkflowEventEnum.Abort)

        '実行状態を終了状態に変更する
        Dim msg As String = CStr(Application.Current.TryFindResource("MsgAbort"))
        If msg.Trim() = "" Then
            msg = "ワークフローの実行を中止しました。"
        End If
        MessageBox.Show(msg, My.Application.Info.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        designer.DebugManagerView.CurrentLocation = Nothing
        If CheckAccess() Then
            Executing = False
        Else
            Me.Dispatcher.BeginInvoke(New Action(Of Boolean)(AddressOf SetExecutingProperty), False)
        End If

    End Sub

    ''' <summary>
    ''' 例外発生時の処理
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns>UnhandledExceptionAction</returns>
    ''' <remarks></remarks>
    Private Function OnUnhandledException(e As System.Activities.WorkflowApplicationUnhandledExceptionEventArgs) As UnhandledExceptionAction

        PlayVoice(WorkflowEventEnum.UnHandledException)

        ' The fallback message is built in three lines that name the activity that failed and the
        ' exception message.
        Dim displayMsg As New StringBuilder()

        '実行状態を終了状態に変更する
        Dim msg As String = CStr(Application.Current.TryFindResource("MsgUnhandled"))
        ' A resource message is used as a format string: {0} receives the failing activity's
        ' display name and {1} receives the exception message.
        If msg.Trim() = "" Then
            displayMsg.Append("ワークフローの実行中にエラーが発生しました。" & vbNewLine)
            displayMsg.Append("エラー発生アクティビティ : " & e.ExceptionSource.DisplayName & vbNewLine)
            displayMsg.Append("発生内容 : " & e.UnhandledException.Message)
            msg = displayMsg.ToString()
        Else
            ' String.Format throws if the resource uses an index above {1}.
            msg = String.Format(msg, e.ExceptionSource.DisplayName, e.UnhandledException.Message)
        End If
        MessageBox.Show(msg, My.Application.Info.Title, MessageBoxButton.OK, MessageBoxImage.Information)

        designer.DebugManagerView.CurrentLocation = Nothing
        If CheckAccess() Then
            Executing = False
        Else
            Me.Dispatcher.BeginInvoke(New Action(Of Boolean)(AddressOf SetExecutingProperty), False)
        End If

        ' Terminate ends the instance instead of cancelling or aborting it.
        Return UnhandledExceptionAction.Terminate

    End Function

    ''' <summary>
    ''' Whenever the instance becomes idle in a state that can be persisted, Persist asks the
    ''' runtime to save it to the instance store, if one is set, and keep it loaded.
    ''' </summary>
    Private Function PersistableIdle(e As System.Activities.WorkflowApplicationIdleEventArgs) As System.Activities.PersistableIdleAction
        ' Without an instance store, there is nowhere to save the instance.
        Return PersistableIdleAction.Persist
    End Function

    ''' <summary>
    ''' 実行中止時にStopボタン状態を変更するため、Dispatcherからコールするプロシージャ
    ''' </summary>
    ''' <param name="value">プロパティにセットする値</param>
    ''' <remarks></remarks>
    Private Sub SetExecutingProperty(value As Boolean)
        ' This method has the Action(Of Boolean) shape, so the run callbacks can post the
        ' Executing reset to the dispatcher.
        Me.Executing = value
    End Sub

    ''' <summary>
    ''' 効果音再生
    ''' </summary>
    ''' <param name="mode">事象モード</param>
    ''' <remarks></remarks>
    Private Sub PlayVoice(mode As WorkflowEventEnum)
        ' Unless _useVoice is True, the method returns at once, and nothing below runs.
        If Not _useVoice Then
            Exit Sub
        End If

        Const voicePath As String = ".\images\cloudia\voice\"
        Dim fPath As String = ""

        Select Case mode
            Case WorkflowEventEnum.Start
                ' Random is seeded with the current second, so calls within the same second choose
                ' the same file. Next(2) returns 0 or 1, and Next(3) returns 0, 1 or 2.
                Dim sw As Integer = New Random(Now.Second).Next(2)
                If sw = 0 Then
                    fPath = "01sahajimeru.wav"
                Else
                    fPath = "30start.wav"
                End If


            Case WorkflowEventEnum.Complete
                Dim sw As Integer = New Random(Now.Second).Next(3)
                Select Case sw
                    Case 0
                        fPath = "03syuuryou.wav"
                    Case 1
                        fPath = "16finiiish.wav"
                    Case 2
                        fPath = "35daiseikou.wav"
                End Select
            Case WorkflowEventEnum.Abort
                fPath = "40chui.wav"
            Case WorkflowEventEnum.UnHandledException
                Dim sw As Integer = New Random(Now.Second).Next(2)

                If sw = 0 Then
                    fPath = "34sippai.wav"
                Else
                    fPath = "37ah.wav"
                End If
        End Select

        ' The file name is joined to a relative folder, so it resolves against the current working
        ' directory.
        fPath = voicePath & fPath

        ' Playback runs in the background, and a missing or unreadable file is ignored so that it
        ' cannot break a workflow event.
        Try
            My.Computer.Audio.Play(fPath, AudioPlayMode.Background)
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "トレーシング関連"

    ''' <summary>
    ''' テキストボックスをデザイナー領域に追加する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddTrackingTextBox()
        ' A fresh trace box is created for each designer and placed in TraceArea. ExecuteWorkflow
        ' and OnTrackingRecordReceived always write to the latest box.
        _traceTextBox = New TextBox

        ' The previous box is detached before the new one is attached.
        If TraceArea.Child IsNot Nothing Then
            TraceArea.Child = Nothing
        End If
        TraceArea.Child = _traceTextBox

        ' The handler is attached to this box only, and earlier boxes are dropped with their
        ' handlers.
        AddHandler _traceTextBox.SelectionChanged, AddressOf traceTextBoxSelectionChanged
    End Sub

    ''' <summary>
    ''' テキストボックスの選択イベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub traceTextBoxSelectionChanged(sender As Object, e As RoutedEventArgs)

        ' The loop counts line feeds until it reaches the caret position. For text "a\nb\nc" with
        ' the caret at 3, the loop stops at index 3 with lineIndex 1.
        Dim txtLine As String = _traceTextBox.Text
        Dim lineIndex As Integer = 0

        For i As Integer = 0 To txtLine.Length - 1
            If txtLine(i) = ControlChars.Lf Then
                lineIndex += 1
            End If
            If _traceTextBox.SelectionStart <= i Then
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' トラックイベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Function OnTrackingRecordReceived(sender As TrackingParticipant, e As TrackingEventArgs) As Object
        ' Only activity state records are handled. Instance records and custom tracking records
        ' return at once.
        Dim ar As ActivityStateRecord = TryCast(e.Record, ActivityStateRecord)
        Dim waitTime As Integer

        ' The participant's return value is ignored, so Nothing is returned on every path.
        If ar Is Nothing Then
            Return Nothing
        End If

        '現在実行しているアクティビティをデバッグ表示する
        If _activityIdDict.ContainsKey(ar.Activity.Id) Then
            ' _activityIdDict was built from the keys of _srcDict, so an id found here always has
            ' a source location in _srcDict.
            Dim targetActivity As Activity = _activityIdDict(ar.Activity.Id)
            ShowDebug(_srcDict(targetActivity))
        End If
        'グラフィカルに実行状況を確認するため、スリープ

        waitTime = VISUALTRACE_WAITTIME
        ' An empty wait time keeps the 500 ms default. "200" waits 200 ms, while a non-numeric
        ' value such as "x" fails TryParse, which sets waitTime to 0.
        If _waitTime.Trim() <> "" Then
            Integer.TryParse(_waitTime, waitTime)
        End If

        ' Invoke blocks the tracking callback until the UI has appended the line and slept, so
        ' each record holds back the workflow by the wait time and the highlight stays visible.
        Me.Dispatcher.Invoke(DispatcherPriority.SystemIdle, _
                                  New Action(Sub()
                                                 _traceTextBox.AppendText(ar.Activity.Name & " " & ar.State & vbNewLine)
                                                 _traceTextBox.AppendText("--------------------------" & vbNewLine)
                                                 ' The sleep runs on the UI thread at SystemIdle
                                                 ' priority, so the window is unresponsive for each
                                                 ' wait.
                                                 Thread.Sleep(waitTime)
                                             End Sub))

        Return Nothing
    End Function

    ''' <summary>
    ''' SourceLocation情報出力
    ''' </summary>
    ''' <param name="srcLoc"></param>
    ''' <remarks></remarks>
    Private Sub ShowDebug(srcLoc As System.Activities.Debugger.SourceLocation)
        ' The highlight is set synchronously at Render priority, so it is redrawn before the
        ' tracking callback goes on to the wait.
        Me.Dispatcher.Invoke(DispatcherPriority.Render, New Action(Sub() designer.DebugManagerView.CurrentLocation = srcLoc))
    End Sub


#End Region

#Region "トラッキング関連"
    ''' <summary>
    ''' トラッキングプロファイル生成
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateTrackingProfile() As TrackingProfile
        ' The profile decides which records the participant receives.
        Dim tProfile As New TrackingProfile With {.Name = "CustomTrackingProfile"}
        ' The "*" name and activity name match every custom tracking record.
        Dim cq As New CustomTrackingQuery With {.Name = all, .ActivityName = all}

        tProfile.Queries.Add(cq)

        '全てのワークフローイベントをトラッキング
        Dim wq As New WorkflowInstanceQuery
        ' These twelve instance states cover every workflow instance event, and they arrive as
        ' records that OnTrackingRecordReceived does not handle.
        With wq
            .States.Add("Started")
            .States.Add("Aborted")
            .States.Add("Canceled")
            .States.Add("Completed")
            .States.Add("Idle")
            .States.Add("Persisted")
            .States.Add("Resumed")
            .States.Add("Suspended")
            .States.Add("Terminated")
            .States.Add("UnhandledException")
            .States.Add("Unloaded")
            .States.Add("Unsuspended")
        End With

        '全てのアクティビティのイベントをトラッキング
        Dim aq As New ActivityStateQuery
        With aq
            .States.Add("Closed")
            .Variables.Add(all)
            .Arguments.Add(all)
        End With

        '全てのActivityの状態をトラッキング
        tProfile.Queries.Add(wq)
        ' This query matches every activity in every state, along with all its variables, so every
        ' state change produces an ActivityStateRecord.
        Dim aq2 As New ActivityStateQuery With {.ActivityName = all}

        With aq2
            ' The "*" state includes Executing as well as Closed, so each activity is usually
            ' reported at least twice and waited on twice.
            .States.Add(all)
            .Variables.Add(all)
        End With
        tProfile.Queries.Add(aq2)

        Return tProfile

    End Function

    ''' <summary>
    ''' SourceLocation検索用のDictionary(実行文固有のインスタンス)を作成する
    ''' </summary>
    ''' <param name="root">ルートアクティビティ</param>
    ''' <returns>Id別オブジェクトMapping情報</returns>
    ''' <remarks></remarks>
    Private Function GetSourceLocationMap(root As Activity) As Dictionary(Of Object, System.Activities.Debugger.SourceLocation)

        ' ret maps runtime activity objects to source locations for use in tracking. mappedMap
        ' maps the designer's own activities, and only the debugger view receives it.
        Dim ret As New Dictionary(Of Object, System.Activities.Debugger.SourceLocation)

        Dim mappedMap As New Dictionary(Of Object, System.Activities.Debugger.SourceLocation)

        ' The file loaded by CreateNewDesigner is read from the context as WorkflowFileItem. Its
        ' LoadedFile gives the file name that the source locations refer to.
        Dim loadedFile As WorkflowFileItem = TryCast(designer.Context.Items.GetValue(GetType(WorkflowFileItem)), WorkflowFileItem)
        Dim designerActivity As Activity = GetDebugActivity()
        ' The runtime activity is taken from the tree loaded out of the temporary file, so keys in
        ' ret are the objects that tracking reports.
        Dim runnableActivity As Activity = GetRuntimeActivity(root)

        'オブジェクトの型を、指定アクティビティに置き換える ※未だによくわからないが…
        System.Activities.Debugger.SourceLocationProvider.CollectMapping(runnableActivity, designerActivity, ret, loadedFile.LoadedFile)
        ' Mapping the designer tree onto itself gives locations keyed by designer objects.
        ' UpdateSourceLocations needs these before CurrentLocation can highlight anything.
        System.Activities.Debugger.SourceLocationProvider.CollectMapping(designerActivity, designerActivity, mappedMap, loadedFile.LoadedFile)

        '"CollectMapping"した結果から逆引きでアクティビティを登録する必要があるらしい
        CType(designer.DebugManagerView, DebuggerService).UpdateSourceLocations(mappedMap)

        ' The result becomes _srcDict, and GetIdActivityMap builds the id lookup from its keys.
        Return ret

    End Function

    ''' <summary>
    ''' Activity別IDをキーにした内容の取得
    ''' </summary>
    ''' <returns>ID検索用Dictionary</returns>
    ''' <remarks></remarks>
    Private Function GetIdActivityMap() As Dictionary(Of String, Activity)

        'Idをキーにアクティビティオブジェクトを取得できる形にする
        Dim idMap As New Dictionary(Of String, Activity)

        ' The keys are typed As Object, so obj.Id is bound late at run time. Each key is expected
        ' to be an Activity.
        For Each obj As Object In _srcDict.Keys
            ' Dictionary.Add throws on a duplicate id, so every activity id in one tree must be
            ' unique.
            idMap.Add(obj.Id, obj)
        Next

        Return idMap

    End Function

    ''' <summary>
    ''' デバッグマネージャ用Activityを取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDebugActivity() As Activity
        ' The model root may be an ActivityBuilder or another wrapper. IDebuggableWorkflowTree is
        ' used to reach the real workflow root for debugging.
        Dim modelSvc As ModelService = designer.Context.Services.GetService(Of ModelService)()
        Dim debuggableTree As System.Activities.Debugger.IDebuggableWorkflowTree = _
            TryCast(modelSvc.Root.GetCurrentValue(), System.Activities.Debugger.IDebuggableWorkflowTree)
        ' A root without that interface is used directly, and DirectCast throws if it is not an
        ' Activity.
        If debuggableTree IsNot Nothing Then
            Return debuggableTree.GetWorkflowRoot()
        End If
        ' This is the path for roots that are plain activities.
        Return DirectCast(modelSvc.Root.GetCurrentValue(), Activity)

    End Function

    ''' <summary>
    ''' 実行時Activityを取得する
    ''' </summary>
    ''' <param name="root">ルートアクティビティ</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRuntimeActivity(root As Activity) As Activity
        ' GetActivities lists the children of the loaded root, and this method returns the first
        ' one.
        Dim activityList As IEnumerable(Of Activity) = WorkflowInspectionServices.GetActivities(root)

        Dim enumerator As IEnumerator(Of Activity) = activityList.GetEnumerator()
        ' MoveNext moves to the first element. Current then holds that activity, which is passed
        ' to CollectMapping as the runtime root.
        enumerator.MoveNext() '1個目(Workflow見えてる)

        Return enumerator.Current
    End Function


#End Region

#Region "壁紙・チェック関連イベント"
    ''' <summary>
    ''' 壁紙選択時の処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub RibbonGallery1_SelectionChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles RibbonGallery1.SelectionChanged

        ' 壁紙が有効な場合にデザイナー部分が Grid であれば書き換える
        Dim desGrid As Grid = TryCast(DesignerArea.Child, Grid)
        ' The designer area must hold the grid built by CreateNewDesigner; anything else leaves
        ' the wallpaper alone.
        If desGrid Is Nothing Then
            Exit Sub
        End If

        If desGrid.Children.Count <= 0 Then
            Exit Sub
        End If

        ' Only Image children are updated, so the designer view in the same grid is left as it is.
        For Each it In desGrid.Children
            If TypeOf it Is Image Then
                ' A selected item whose Tag is not a Uri clears the picture rather than keeping
                ' the old one.
                Dim targetUri As Object = CType(e.NewValue, RibbonGalleryItem).Tag
                If TypeOf targetUri Is Uri Then
                    SetWallpaper(DirectCast(it, Image), DirectCast(targetUri, Uri))
                Else
                    SetWallpaper(DirectCast(it, Image), Nothing)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' 壁紙チェックボックスクリック時の処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub chkWallpaper_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkWallpaper.Click
        ' 壁紙が有効な場合にデザイナー部分が Grid であれば書き換える
        Dim desGrid As Grid = TryCast(DesignerArea.Child, Grid)
        ' As with the gallery handler, the grid from CreateNewDesigner must be present and
        ' non-empty.
        If desGrid Is Nothing Then
            Exit Sub
        End If

        If desGrid.Children.Count <= 0 Then
            Exit Sub
        End If

        ' Index 1 is the designer view, because CreateNewDesigner adds the image first and the
        ' view second.
        Dim designerContent As UIElement = desGrid.Children(1)

        ' CBool turns a null IsChecked into False, so an indeterminate box restores full opacity.
        ' Checked gives 0.9, matching what CreateNewDesigner sets for a new designer.
        If CBool(chkWallpaper.IsChecked) Then
            designerContent.Opacity = 0.9
        Else
            designerContent.Opacity = 1
        End If

    End Sub


#End Region

End Class
