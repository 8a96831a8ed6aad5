Public Class VCollectionTests

    Private Shared Function Node(ByVal key As String) As VTree
        Dim vt As New VTree
        vt.sKey = key
        Return vt
    End Function

    <Fact>
    Public Sub KeysOccurrencesAndPositionsFollowTheRules()
        ' Every occurrence of a repeated key is reached, also once another key has duplicates,
        ' whether it came by Add or by ReKey.
        Dim c As New VCollection(False, True)
        Dim items() As VTree = {"a", "a", "b", "b", "b", "x", "y"}.Select(AddressOf Node).ToArray()
        For Each vt As VTree In items
            c.Add(vt)
        Next
        Assert.Same(items(2), c.GetChild("b", 1))
        Assert.Same(items(3), c.GetChild("b", 2))
        Assert.Same(items(4), c.GetChild("b", 3))
        Assert.Null(c.GetChild("b", 4))
        c.ReKey(items(6), "x")
        items(6).sKey = "x"
        Assert.Same(items(5), c.GetChild("x", 1))
        Assert.Same(items(6), c.GetChild("x", 2))

        ' A replacement set by key and occurrence is found there.
        Dim m As VTree = Node("other")
        c.Item("b", 2) = m
        Assert.Same(m, c.GetChild("b", 2))
        Assert.Equal(4, c.IndexOf(m))
        Dim n As VTree = Node("other")
        c.Item("x", 1) = n
        Assert.Same(n, c.GetChild("x", 1))

        ' InsertAt takes 1-based positions.
        Dim plain As New VCollection(False, False)
        For Each key As String In {"p", "q", "r", "s"}
            plain.Add(Node(key))
        Next
        Dim t As VTree = Node("t")
        plain.InsertAt(3, t)
        Assert.Same(t, plain(3))
        Dim u As VTree = Node("u")
        plain.InsertAt(1, u)
        Assert.Same(u, plain(1))
        Assert.Equal(6, plain.Count)

        ' A sorted collection keeps its order on Add and on ReKey.
        Dim sorted As New VCollection(True, False)
        For Each key As String In {"x", "c", "m"}
            sorted.Add(Node(key))
        Next
        Dim last As VTree = sorted(3)
        Assert.Equal("x", last.Key)
        sorted.ReKey(last, "b")
        last.Key = "b"
        Assert.Equal({"b", "c", "m"}, {sorted(1).Key, sorted(2).Key, sorted(3).Key})
    End Sub

End Class
