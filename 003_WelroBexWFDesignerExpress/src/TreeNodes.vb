''' <summary>
''' ComparerNameで名前順に並び替えるツリーの節
''' </summary>
Public Class TreeNodes
    Public Property Name As String
End Class
