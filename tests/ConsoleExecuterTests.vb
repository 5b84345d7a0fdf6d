Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Runs ConsoleExecuter.exe as its users do, in a process of its own (under Mono where the tests
''' run on Mono).
''' </summary>
Public Class ConsoleExecuterTests

    ''' <summary>
    ''' Returns the child's whole standard output with its exit code; output is read to the end
    ''' before WaitForExit, so a full pipe cannot hold the child up.
    ''' </summary>
    Private Shared Function Run(ParamArray args As String()) As Tuple(Of String, Integer)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConsoleExecuter.exe")
        ' Each argument is wrapped in double quotes so a path with spaces stays one argument.
        Dim arguments As String = String.Join(" ", args.Select(Function(a) """" & a & """"))
        Dim info As New ProcessStartInfo(exe, arguments)
        ' Mono.Runtime exists only under Mono, where the exe is started through the mono command
        ' and LANG is set to a UTF-8 locale so the Japanese messages match the UTF-8 decoding set
        ' below.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            info = New ProcessStartInfo("mono", """" & exe & """ " & arguments)
            info.EnvironmentVariables("LANG") = "C.UTF-8"
        End If
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.StandardOutputEncoding = Encoding.UTF8
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return Tuple.Create(output, p.ExitCode)
        End Using
    End Function

    Private Shared Function Data(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    <Fact>
    Public Sub RunsTheSampleWithItsArgumentAndReturnsZeroWhenItCompletes()
        Dim result = Run("/wfile:" & Data("Hello.xaml"), "/name:Taro")
        ' Output is compared exactly, line feeds included: the fixed line first, then the value
        ' given as /name.
        Assert.Equal("Hello from the workflow." & vbLf & "Taro" & vbLf, result.Item1)
        Assert.Equal(0, result.Item2)
    End Sub

    <Fact>
    Public Sub AcceptsTheDashSpellingOfEveryArgumentAndIgnoresUndeclaredOnes()
        ' Keys are matched with either prefix and in any case ("-WFile"), while /names and /other
        ' do not count as the name argument.
        Dim result = Run("-WFile:" & Data("Hello.xaml"), "/names:1", "-name:Hanako", "/other:1")
        Assert.Equal("Hello from the workflow." & vbLf & "Hanako" & vbLf, result.Item1)
        Assert.Equal(0, result.Item2)
    End Sub

    <Fact>
    Public Sub RunsAWorkflowWhoseRootIsAnActivityAndIgnoresItsArguments()
        ' Plain.xaml's root is not an x:Class Activity, so it loads as a plain activity with no
        ' declared argument for /name to fill.
        Dim result = Run("/wfile:" & Data("Plain.xaml"), "/name:Taro")
        Assert.Equal("plain one" & vbLf & "plain two" & vbLf, result.Item1)
        Assert.Equal(0, result.Item2)
    End Sub

    <Fact>
    Public Sub WithoutArgumentsDoesNothing()
        ' Empty output with exit code 1 separates this case from a missing file, which also gives
        ' 1 but prints a message.
        Dim result = Run()
        Assert.Equal("", result.Item1)
        Assert.Equal(1, result.Item2)
    End Sub

    <Fact>
    Public Sub SaysSoWhenTheFileIsMissing()
        Dim result = Run("/wfile:" & Data("Missing.xaml"))
        Assert.Equal("実行対象となるファイル名が指定されていないか、指定したファイルが不正です。" & vbLf, result.Item1)
        Assert.Equal(1, result.Item2)
    End Sub

    <Fact>
    Public Sub SaysSoWhenTheWorkflowCannotBeRead()
        Dim result = Run("/wfile:" & Data("Unknown.xaml"))
        ' The reader's own message, which names the unknown element, comes before the closing
        ' Japanese line.
        Assert.Contains("NoSuchActivity", result.Item1)
        Assert.EndsWith("ワークフローの読取中にエラーが発生しました。" & vbLf, result.Item1)
        Assert.Equal(1, result.Item2)
    End Sub

    <Fact>
    Public Sub PrintsTheExceptionOfAFailingStepAndEndsTheRun()
        Dim result = Run("/wfile:" & Data("Failing.xaml"), "/name:Taro")
        ' The second step's [name.Length] is not a bare argument name, so evaluating it throws
        ' InvalidOperationException, whose text is printed; the step after it never runs.
        Assert.StartsWith("before" & vbLf & "System.InvalidOperationException", result.Item1)
        Assert.Contains("[name.Length]", result.Item1)
        Assert.DoesNotContain("after", result.Item1)
        Assert.Equal(1, result.Item2)
    End Sub

End Class
