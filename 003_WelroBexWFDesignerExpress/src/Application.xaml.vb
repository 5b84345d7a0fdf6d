''' <summary>
''' The startup window comes from StartupUri in Application.xaml.
''' </summary>
Partial Public Class Application

End Class
