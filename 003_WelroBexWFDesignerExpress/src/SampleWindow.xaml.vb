' Code-behind for a XAML window whose constructor builds the markup-defined interface through
' InitializeComponent.
Partial Public Class SampleWindow

    Sub New()

        InitializeComponent()

    End Sub


End Class
