''' <summary>
''' Declares an empty class with no fields, members or behavior.
''' </summary>
Public Class TraceSender

End Class
