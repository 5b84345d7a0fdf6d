Imports System.IO
Imports System.Activities
Imports System.Activities.XamlIntegration

Module Module1
    Function Main(args() As [String]) As Integer
        If 0 < args.Length Then
            Dim workflowPath As String = args(0)

            If Not File.Exists(workflowPath) Then
                Console.WriteLine("実行対象となるファイルが存在しません。")
                Return 1
            End If

            '終了コードとして 1 を設定。
            Dim errorState = 1
            Try
                Dim workflow As Activity = ActivityXamlServices.Load(workflowPath)
                WorkflowInvoker.Invoke(workflow)

                ' Reached only when loading and running both return without throwing, so 0 means
                ' success.
                errorState = 0
            Catch e As Exception
                Console.WriteLine(e.Message)

            Finally
            End Try
            Return errorState
        End If

        ' No path argument also gives 1, the same as failure.
        Return 1
    End Function

End Module
