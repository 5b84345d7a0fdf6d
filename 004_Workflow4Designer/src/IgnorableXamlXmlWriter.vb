Imports System.IO
Imports System.Xaml

''' <summary>
''' Writes the designer's model root as XAML text through the activity builder writer.
''' </summary>
Public Class IgnorableXamlXmlWriter
    Inherits XamlXmlWriter

    Public Sub New(textWriter As TextWriter, schemaContext As XamlSchemaContext)
        MyBase.New(textWriter, schemaContext)
    End Sub

End Class
