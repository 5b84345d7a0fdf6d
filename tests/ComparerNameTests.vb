Imports Xunit

Public Class ComparerNameTests

    <Fact>
    Public Sub SortsNothingFirstThenByName()
        Dim b As New TreeNodes With {.Name = "b"}
        Dim a As New TreeNodes With {.Name = "a"}
        ' Nothing appears twice, so the comparer must order Nothing against Nothing as well as
        ' against a node.
        Dim nodes As New List(Of TreeNodes) From {b, Nothing, a, Nothing}

        nodes.Sort(New ComparerName())

        Assert.Equal({Nothing, Nothing, a, b}, nodes)
    End Sub

End Class
