Public Class BitStreamTests

    <Fact>
    Public Sub BitsComeBackInOrderPastTheFirstBufferAndAPartlyFilledByte()
        Dim bs As New BitStream()
        For i As Integer = 1 To 4096 * 8
            bs.Insert(False)
        Next
        bs.Insert(True)
        bs.Insert(False)
        bs.Insert(True)

        Dim values() As Byte = bs.Values
        Assert.Equal(5 + 4096 + 1, values.Length)
        Dim read As New BitStream(values)
        Assert.Equal(0, read.Remove(4096 * 8))
        ' The first bit read is the most significant, and bits past the end read as 0.
        Assert.Equal(5, read.Remove(3))
        Assert.Equal(0, read.Remove(8))
    End Sub

End Class
