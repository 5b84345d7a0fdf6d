''' <summary>
''' Shows the XamlText set before loading in the txtXaml box.
''' </summary>
Public Class XamlViewDialog
    Friend Property XamlText As String

    Private Sub WindowLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        txtXaml.Text = XamlText
    End Sub
End Class
