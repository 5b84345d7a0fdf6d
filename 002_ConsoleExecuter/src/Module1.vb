Imports System.IO
Imports System.Activities
Imports System.Activities.XamlIntegration

Module Module1
    Function Main(args() As [String]) As Integer
        If 0 < args.Length Then
            Dim workflowPath As String = args(0)

            If Not File.Exists(workflowPath) Then
                Console.WriteLine("実行対象となるファイルが存在しません。")
                Return 0
            End If

            '終了コードとして 0 を設定。
            Dim errorState = 0
            Try
                Dim workflow As Activity = ActivityXamlServices.Load(workflowPath)
                WorkflowInvoker.Invoke(workflow)

                ' Reached only when loading and running both return without throwing, so 1 means
                ' success, the reverse of the usual exit-code convention.
                errorState = 1
            Catch e As Exception
                Console.WriteLine(e.Message)

            Finally
            End Try
            Return errorState
        End If

        ' No path argument also gives 0, the same as failure.
        Return 0
    End Function

End Module
