''' <summary>
''' 名前で並び替えるためのComparer
''' </summary>
Class ComparerName
    Implements System.Collections.Generic.IComparer(Of TreeNodes)

    ''' <summary>
    ''' Nothing sorts before any node and two Nothing values count as equal; otherwise the order is
    ''' whatever Name.CompareTo gives for the two nodes.
    ''' </summary>
    Public Function Compare(ByVal x As TreeNodes, ByVal y As TreeNodes) As Integer Implements System.Collections.Generic.IComparer(Of TreeNodes).Compare
        If x Is Nothing Then
            If y Is Nothing Then
                Return 0
            Else
                Return -1
            End If
        Else
            If y Is Nothing Then
                Return 1
            Else
                Return x.Name.CompareTo(y.Name)
            End If
        End If
    End Function
End Class
