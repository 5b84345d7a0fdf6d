' Runs a workflow loaded from a XAML file named on the command line and returns its outcome as the
' process exit code. Main first rewrites "-" options to "/" form, takes the file from the first
' "/wfile:" argument and checks that it exists, then loads it. Other "/name:value" arguments
' become string inputs, but only for names that the loaded DynamicActivity declares as properties.
' The workflow then runs through WorkflowApplication while Main blocks on an AutoResetEvent set by
' the completion or abort handlers. The exit code is 0 only if no abort or unhandled exception was
' reported, and 1 on every other path.
Imports System.Activities.XamlIntegration
Imports System.Activities

Module ConsoleExecuter
    <STAThread()>
    Function Main(args As String()) As Integer

        If args Is Nothing OrElse args.Length <= 0 Then
            Return 1
        End If

        ' 引数を置換する
        args = ReplaceArguments(args)

        ' ワークフローのファイル名を取り出す
        Dim wfName As String = GetWorkflowFilename(args)

        ' チェック
        If CheckWorkflowFile(wfName) = False Then
            Console.WriteLine("実行対象となるファイル名が指定されていないか、指定したファイルが不正です。")
            Return 1
        End If

        ' ワークフローを取り出す
        Dim wf As Activity = Nothing
        ' Stays Nothing when no argument names a declared property, so the workflow is then
        ' created without inputs.
        Dim wfArgs As Dictionary(Of String, Object) = Nothing

        Try
            wf = ActivityXamlServices.Load(wfName)

            ' 引数をセットする
            Dim wfWithArgs As DynamicActivity = TryCast(wf, System.Activities.DynamicActivity)

            If wfWithArgs IsNot Nothing Then

                ' The key list comes from SetWorkflowArgument, but each value is read again from
                ' args by GetArgumentValue. A name given twice makes SetWorkflowArgument's Add
                ' throw, which lands in the Catch below.
                For Each argName As String In SetWorkflowArgument(args).Keys

                    ' 引数がワークフローのプロパティに存在しない場合、無視する
                    If CheckWorkflowArgument(wfWithArgs, argName) = False Then
                        Continue For
                    End If

                    ' 辞書を作成する
                    If wfArgs Is Nothing Then
                        wfArgs = New Dictionary(Of String, Object)
                    End If

                    ' 辞書に値を追加する
                    wfArgs.Add(argName, GetArgumentValue(args, argName))
                Next
            End If

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            wf = Nothing
        End Try

        ' wf is Nothing when Load threw or the arguments could not be collected, for example when
        ' one name is given twice.
        If wf Is Nothing Then
            Console.WriteLine("ワークフローの読取中にエラーが発生しました。")
            Return 1
        End If

        ' ワークフローを実行する
        Dim result As Integer = 1
        Dim failed As Boolean = False
        ' The handlers below are called back by the workflow runtime, and the main thread waits on
        ' this event. Each handler writes failed before setting the event, and Main reads it only
        ' after WaitOne returns.
        Dim are As System.Threading.AutoResetEvent
        are = New System.Threading.AutoResetEvent(False)

        Try
            Dim wfa As WorkflowApplication = Nothing

            If wfArgs Is Nothing Then
                wfa = New WorkflowApplication(wf)
            Else
                wfa = New WorkflowApplication(wf, wfArgs)
            End If

            ' 同期コンテキストの登録
            wfa.SynchronizationContext = System.Threading.SynchronizationContext.Current

            ' イベントのセット
            wfa.Completed = (Sub(e) are.Set())
            ' The event is also set on abort; an abort or an unhandled exception makes the run fail.
            wfa.Aborted = Sub(e)
                              Console.WriteLine(e.Reason)
                              failed = True
                              are.Set()
                          End Sub
            ' Returning Terminate ends the workflow, and the runtime then raises Completed, which
            ' sets the event. Because failed is already set here, the exit code stays 1.
            wfa.OnUnhandledException = Function(c)
                                           Console.WriteLine(c.UnhandledException)
                                           failed = True
                                           Return UnhandledExceptionAction.Terminate
                                       End Function

            ' 実行
            wfa.Run()

            ' 終了待機
            are.WaitOne()

            ' 正常終了
            If Not failed Then result = 0

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Exit Try
        Finally
        End Try

        ' Stays 1 if creating the WorkflowApplication or Run threw, or if a handler reported
        ' failure.
        Return result

    End Function


    ''' <summary>
    ''' 渡されたコマンドライン引数の中から
    ''' "/wfile:"で始まる文字列を全て抜き出し，
    ''' 先頭から見て最初に見つかる文字列を返す
    ''' </summary>
    ''' <param name="args">コマンドライン引数</param>
    ''' <returns>抜き出された文字列の先頭(デフォルト値は空文字)</returns>
    Private Function GetWorkflowFilename(ByVal args() As String) As String

        Dim result As String = ""

        ' "/wfile"を含む引数を全て取り出し，文頭から順に見ていく
        ' 見つかった場合，取り上げられた文字列を返す
        Dim matches = (From x In args Where x.StartsWith("/wfile:")
                       Select x.Replace("/wfile:", ""))

        ' FirstOrDefault gives Nothing when nothing matches, and VB compares Nothing as equal to
        ' "", so the default is kept. Only the first match counts: given "/wfile:" and then
        ' "/wfile:a.xaml", the result is "".
        If matches IsNot Nothing AndAlso matches.FirstOrDefault <> "" Then
            result = matches.First
        End If

        Return result

    End Function


    ''' <summary>
    ''' コマンドライン引数をリプレースする
    ''' </summary>
    ''' <param name="args">置換元のコマンドライン引数</param>
    ''' <returns>置換されたコマンドライン引数</returns>
    Private Function ReplaceArguments(ByVal args As String()) As String()

        ' result refers to the same array as args, so the caller's array is changed in place.
        Dim result As String() = args

        For Index As Integer = 0 To args.Length - 1

            Dim arg As String = args(Index)

            If arg.StartsWith("-") = False Then
                Continue For
            End If

            arg = "/" + arg.Substring(1)
            ' This makes the name case-insensitive for dash options only. "-WFile:a.xaml" becomes
            ' "/wfile:a.xaml", while "/WFILE:a.xaml" is left as it is and is not found by
            ' GetWorkflowFilename. The length check keeps Substring(1, 5) in range.
            If arg.Length >= 6 AndAlso arg.Substring(1, 5).ToLower = "wfile" Then
                arg = arg.Substring(0, 1) + "wfile" + arg.Substring(6)
            End If
            result(Index) = arg
        Next

        Return result

    End Function


    ''' <summary>
    ''' 引数値を取得する
    ''' </summary>
    ''' <param name="args">コマンドライン引数</param>
    ''' <param name="argsName">ワークフロー引数名</param>
    ''' <returns>コマンドライン引数の値</returns>
    Private Function GetArgumentValue(ByVal args As String(), ByVal argsName As String) As Object

        ' The name must be followed by ":", so for name "a" the argument "/ab:1" does not match. The
        ' first match in argument order wins.
        Dim funcMatchArgsName = (Function(x) x.StartsWith("/" + argsName + ":"))

        Dim matches = (From x In args Where funcMatchArgsName(x) _
                           Select x.Replace("/" + argsName + ":", ""))

        ' First throws InvalidOperationException when no argument starts with "/name:", and Main's
        ' Catch reports this as a load failure.
        Return matches.First

    End Function


    ''' <summary>
    ''' "/wfile"を含まない引数がコマンドライン引数中に含まれる場合，連想配列に要素を追加します
    ''' </summary>
    ''' <param name="args">コマンドライン引数</param>
    ''' <returns>実行するワークフローに渡す引数名と引数値の連想配列</returns>
    Private Function SetWorkflowArgument(ByVal args As String()) As Dictionary(Of String, Object)

        ' 戻り値を設定
        Dim result As New Dictionary(Of String, Object)

        Dim matches = (From x In args Where x.StartsWith("/") _
                           Select x.Replace("/", ""))

        ' The key is the text before the first ":", so "/t:12:30" gives key "t" and value "12:30".
        For Each arg As String In matches

            ' 「:」を含まない要素は無視
            If arg.Contains(":") = False Then
                Continue For
            End If

            ' ファイル名指定の要素は無視
            If arg.Contains("wfile:") = True Then
                ' Any entry containing "wfile:" anywhere is skipped, including one such as
                ' "/note:xwfile:y".
                Continue For
            End If

            ' 「:」の位置を特定
            Dim pos As Integer = arg.IndexOf(":")

            ' 連想配列にキーと値を追加
            result.Add(arg.Substring(0, pos), arg.Substring(pos + 1))

        Next

        Return result

    End Function

    ''' <summary>
    ''' ワークフローに引数が存在するかどうかを返す
    ''' </summary>
    ''' <param name="wf">ワークフロー</param>
    ''' <param name="argsName">引数の名前</param>
    ''' <returns>判定結果</returns>
    Private Function CheckWorkflowArgument(ByVal wf As DynamicActivity, ByVal argsName As String) As Boolean
        ' Looks the name up among the property names in the workflow's Properties collection.
        Return wf.Properties.Contains(argsName)
    End Function


    ''' <summary>
    ''' ワークフローの検査を行う
    ''' </summary>
    ''' <param name="filename">ワークフローのファイル名</param>
    ''' <returns>ワークフローの検査結果</returns>
    Private Function CheckWorkflowFile(ByVal filename As String) As Boolean

        Dim result As Boolean

        ' A name made only of whitespace counts as missing. Trim would throw on Nothing, but
        ' GetWorkflowFilename returns "" rather than Nothing.
        If filename.Trim = "" OrElse IO.File.Exists(filename) = False Then
            result = False
        Else
            result = True
        End If

        Return result

    End Function

End Module
