''' <summary>
''' The startup window comes from StartupUri in Application.xaml.
''' </summary>
Public Class Application

End Class
