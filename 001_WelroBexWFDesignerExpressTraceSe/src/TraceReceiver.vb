' Hosts a WCF service on a local named pipe that receives trace strings from another process and
' re-raises each one unchanged as the TrackingRecordReceived event. OpenService must run before
' any client can reach SendTraceData, and CloseService or Dispose shuts the host down again. The
' same object also builds a workflow tracking profile that subscribes to all records. It also
' turns the activities held as keys of SrcDict into a lookup keyed by their Id.
Imports System
Imports System.ServiceModel
Imports System.ServiceModel.Description

''' <summary>
''' Single is required because OpenService passes this very instance to ServiceHost, and WCF refuses
''' an instance-based host under any other mode; it also means every incoming call reaches this one
''' object and its event subscribers.
''' </summary>
<ServiceBehaviorAttribute(InstanceContextMode:=InstanceContextMode.[Single])>
Public Class TraceReceiver
    Implements ITraceService
    Implements IDisposable
#Region " Const "
    ''' <summary>
    ''' TraceSendServices.svc接続先アドレス
    ''' </summary>
    ''' <remarks></remarks>
    Public Const NAMEDPIPE_ADDRESS As String = "net.pipe://localhost/TraceSendServices.svc"
    ''' <summary>
    ''' TraceSendServices.svcのネームスペース
    ''' </summary>
    ''' <remarks></remarks>
    Public Const NAMEDPIPE_NAMESPACE As String = "http://schemas.tracing.example/TraceSendService"

    ''' <summary>
    ''' トレース受信から可視化プロセスに反映するまでの待ち時間
    ''' </summary>
    ''' <remarks></remarks>
    Public Const VISUALTRACE_WAITTIME As Integer = 500
#End Region

#Region " Delegates "
    ''' <summary>
    ''' TracingRecord(トレース記録)のデリゲート
    ''' </summary>
    ''' <param name="traceStrings">トレース情報(XML形式文字列)</param>
    ''' <remarks></remarks>
    Public Event TrackingRecordReceived(ByVal traceStrings As String)
#End Region

#Region " Private Fields "
    ''' <summary>
    ''' Stays Nothing until OpenService runs, which is why CloseService checks it before closing.
    ''' </summary>
    Private _service As ServiceHost = Nothing
#End Region

#Region " Public Properties "
    ''' <summary>
    ''' Keys are typed Object, but GetIdActivityMap reads an Id from each key and stores the key as
    ''' an Activity, so every key has to be an Activity.
    ''' </summary>
    Public Property SrcDict As Dictionary(Of Object, System.Activities.Debugger.SourceLocation) = New Dictionary(Of Object, System.Activities.Debugger.SourceLocation)
    Public Property ActivityIdDict As Dictionary(Of String, System.Activities.Activity) = New Dictionary(Of String, System.Activities.Activity)
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' ServiceHostを開き、トレース受信の準備を行う
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OpenService()
        '接続先アドレス
        Dim baseAddresses() _
            As System.Uri = _
                {New Uri(NAMEDPIPE_ADDRESS)}

        _service = New ServiceHost(Me, baseAddresses)
        ' Security mode None applies no transport security, so the sending side needs a binding
        ' with the same setting to connect.
        Dim binding As New NetNamedPipeBinding(NetNamedPipeSecurityMode.None)
        binding.Namespace = NAMEDPIPE_NAMESPACE

        Dim behavior As ServiceMetadataBehavior = New ServiceMetadataBehavior()

        ' The empty relative address puts the endpoint directly at NAMEDPIPE_ADDRESS.
        _service.AddServiceEndpoint(GetType(ITraceService), _
                                        binding, String.Empty)
        _service.Description.Behaviors.Add(behavior)
        ' Once Open returns, clients connecting to the pipe address can call SendTraceData.
        _service.Open()
    End Sub
    ''' <summary>
    ''' ServiceHostを閉じる
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CloseService()
        ' Only an Opened host is closed, so calling this before OpenService, a second time, or
        ' while the host is Faulted does nothing.
        If _service Is Nothing OrElse Not _service.State = CommunicationState.Opened Then
            Exit Sub
        End If
        _service.Close()
    End Sub
    ''' <summary>
    ''' トレース情報の送信
    ''' </summary>
    ''' <param name="traceData"></param>
    ''' <remarks></remarks>
    Public Sub SendTraceData(traceData As String) Implements ITraceService.SendTraceData
        'TracingRecord(トレース記録)デリゲートの呼び出し
        RaiseEvent TrackingRecordReceived(traceData)
    End Sub

    ''' <summary>
    ''' Builds a profile that subscribes to custom records, each workflow instance state listed
    ''' below, and every activity state.
    ''' </summary>
    Public Function CreateTrackingProfile() As System.Activities.Tracking.TrackingProfile
        Dim profile As New System.Activities.Tracking.TrackingProfile()
        profile.Name = "CustomTrackingProfile"

        Dim ctq As New System.Activities.Tracking.CustomTrackingQuery()
        ' Wildcards in both names match custom records of any name from any activity.
        ctq.Name = "*"
        ctq.ActivityName = "*"
        profile.Queries.Add(ctq)

        Dim wfq As New System.Activities.Tracking.WorkflowInstanceQuery()
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.Started)
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.Aborted)
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.Canceled)
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.Completed)
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.Idle)
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.Persisted)
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.Resumed)
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.Suspended)
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.Terminated)
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.UnhandledException)
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.Unloaded)
        wfq.States.Add(System.Activities.Tracking.WorkflowInstanceStates.Unsuspended)

        Dim asq_Closed As New System.Activities.Tracking.ActivityStateQuery()
        asq_Closed.States.Add(System.Activities.Tracking.ActivityStates.Closed)
        asq_Closed.Variables.Add("*")
        asq_Closed.Arguments.Add("*")

        profile.Queries.Add(wfq)

        ' Matches any activity in any state and extracts all of its variables into each record.
        Dim asq As New System.Activities.Tracking.ActivityStateQuery()
        asq.ActivityName = "*"
        asq.States.Add("*")
        asq.Variables.Add("*")
        profile.Queries.Add(asq)

        Return profile
    End Function

    ''' <summary>
    ''' Walks SrcDict's keys and indexes each one by its Id, which is read through late binding; an
    ''' empty SrcDict yields an empty map, and two keys sharing an Id make Add throw.
    ''' </summary>
    Public Function GetIdActivityMap() As Dictionary(Of String, System.Activities.Activity)
        Dim idMap As New Dictionary(Of String, System.Activities.Activity)()

        For Each key In SrcDict.Keys
            idMap.Add(key.Id, key)
        Next
        Return idMap
    End Function

    ''' <summary>
    ''' 破棄
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag turns a second Dispose call into a no-op; the host is closed only when Dispose
        ' is called explicitly, not from a finalizer.
        If Not Me.disposedValue Then
            If disposing Then
                Me.CloseService()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' trueの場合、破棄済み
    ''' </summary>
    Private disposedValue As Boolean

#Region " IDisposable Support "

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上記の Dispose(disposing As Boolean) に入れます。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region
End Class
