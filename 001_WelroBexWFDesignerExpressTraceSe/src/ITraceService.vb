Imports System
Imports System.ServiceModel

''' <summary>
''' サービスコントラクト(サービス契約書)
''' WCFサービス<br/>
''' End pointのクライアント<blockquote> 
''' 可視化プロセス(TraceVisualizer)(Receiver)</blockquote> 
''' End pointのサーバー<blockquote> 
''' 業務プロセス(WF Designer Express)(Sender)</blockquote>
''' </summary>
''' <remarks></remarks>
<ServiceContract()>
Public Interface ITraceService

    ''' <summary>
    ''' Request-reply, not one-way: a sender call waits until every TrackingRecordReceived handler
    ''' returns.
    ''' </summary>
    <OperationContract()>
    Sub SendTraceData(traceData As String)

End Interface
