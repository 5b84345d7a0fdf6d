' Turns a designer ModelItem that wraps an InArgument(Of String) into a BitmapImage loaded from
' the file path that the argument holds, and turns edited text back into a new argument. Convert
' reads the path from either a Literal value or the raw VB expression text. It returns Nothing as
' soon as any step yields no usable file. ConvertBack always produces a Literal, so a later
' Convert takes the literal branch.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Activities
Imports System.Activities.Presentation.Model
Imports System.Activities.Expressions
Imports Microsoft.VisualBasic.Activities
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.IO

Public Class ActivityImageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If TypeOf value Is ModelItem = False Then Return Nothing
        Dim itemArg = TryCast(TryCast(value, ModelItem).GetCurrentValue(), System.Activities.InArgument(Of String))
        If itemArg Is Nothing = True Then Return Nothing
        Dim argv As Activity(Of String) = itemArg.Expression
        Dim vbValue As VisualBasicValue(Of String) = TryCast(argv, VisualBasicValue(Of String))
        Dim litValue As Literal(Of String) = TryCast(argv, Literal(Of String))
        Dim filename As String = ""
        If litValue Is Nothing = False Then
            filename = litValue.Value
        ElseIf vbValue Is Nothing = False Then
            filename = vbValue.ExpressionText
        End If
        ' Expressions that are neither Literal nor VisualBasicValue leave filename empty and end
        ' here.
        If String.IsNullOrWhiteSpace(filename) Then Return Nothing
        ' A relative path such as "img\a.png" resolves against the process's current directory.
        filename = Path.GetFullPath(filename)
        If File.Exists(filename) = False Then Return Nothing

        ' Setting UriSource between BeginInit and EndInit applies it as part of one
        ' initialization, so the image is read from the file URI.
        Dim bi As BitmapImage = New BitmapImage
        bi.BeginInit()
        bi.UriSource = New Uri(filename)
        bi.EndInit()

        Return bi

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The entered text is stored as a literal string, not as VB expression source.
        Dim litValue = New Literal(Of String)(value.ToString())
        Dim exprData = New InArgument(Of String)(litValue)

        Return exprData
    End Function

End Class
