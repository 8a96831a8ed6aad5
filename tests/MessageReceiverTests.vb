Public Class MessageReceiverTests

    ''' <summary>
    ''' Packs bits given as "0" and "1" (spaces ignored) behind a 5-byte header, each byte filled
    ''' from its least significant bit up, as BitStream does.
    ''' </summary>
    Private Shared Function Pack(ByVal bits As String) As Byte()
        bits = bits.Replace(" ", "")
        Dim data(4 + (bits.Length + 7) \ 8) As Byte
        For i As Integer = 0 To bits.Length - 1
            If bits(i) = "1"c Then data(5 + i \ 8) = data(5 + i \ 8) Or CByte(1 << (i Mod 8))
        Next
        Return data
    End Function

    <Fact>
    Public Sub MessageSentInPiecesComesBackAsTheSameTree()
        Dim sent As New VTree
        sent.Key = "Message"
        sent.AddChild("name").StringValue(True) = "Zoë ☃"
        sent.AddChild("role").StringValue(True) = "admin"
        sent.AddChild("role").AddChild("since").StringValue(True) = "2026"
        Dim bytes() As Byte = sent.Serialize()

        Dim receiver As New MessageReceiver(CUInt(bytes.Length))
        For i As Integer = 0 To bytes.Length - 1 Step 7
            receiver.DataReceived(bytes.Skip(i).Take(7).ToArray())
        Next
        Dim vt As VTree = receiver.GetMessageVT()

        Assert.Equal("Message", vt.Key)
        Assert.Equal(3, vt.Count)
        Assert.Equal("Zoë ☃", vt.Item(1).StringValue(True))
        Assert.Same(vt.Child("role"), vt.Item(2))
        Assert.Equal("admin", vt.Child("role").StringValue(True))
        Assert.Same(vt.Child("role", 2), vt.Item(3))
        Assert.Equal("", vt.Item(3).StringValue(True))
        Assert.Equal("2026", vt.Child("role", 2).Child("since").StringValue(True))
        Assert.Null(vt.Child("role", 3))
    End Sub

    <Fact>
    Public Sub UnreadableMessageGivesAnErrorTree()
        Dim vt As VTree = New MessageReceiver(0).GetMessageVT()
        Assert.Equal("Error", vt.Key)
        Assert.NotEqual("", vt.StringValue(True))

        ' Root "r" with no value and one child whose key is empty.
        Dim data() As Byte = Pack("00000000 00000001 01110010 " & New String("0"c, 32) & " 00000000 00000001 00000000 00000000")
        Dim receiver As New MessageReceiver(CUInt(data.Length))
        receiver.DataReceived(data)
        vt = receiver.GetMessageVT()
        Assert.Equal("Error", vt.Key)
        Assert.Contains("null key", vt.StringValue(True))
    End Sub

    <Fact>
    Public Sub DeserializeReadsTheFormatIntoAPathWithAKey()
        ' Root "r" with the 2-byte value E9 00 and one child "c" with no value and no children.
        Dim data() As Byte = Pack("00000000 00000001 01110010 " &
                                  "00000000 00000000 00000000 00000010 11101001 00000000 " &
                                  "00000000 00000001 " &
                                  "00000000 00000001 01100011 " & New String("0"c, 32) & " 00000000 00000000")
        Dim root As New VTree
        root.AddChild("a").AddChild("b")

        root.Deserialize(data, "a/x", "m")

        ' "x" is created below the existing "a", then takes the key given.
        Dim node As VTree = root.Child("a").Child("m")
        Assert.Equal("é", node.StringValue(True))
        Assert.Equal(1, node.Count)
        Assert.Equal("c", node.Item(1).Key)
        Assert.Same(node, root.Child("a").Item(2))
        Assert.Null(root.Child("a").Child("x"))
    End Sub

    <Fact>
    Public Sub SettingKeyOnAChildReKeysItInItsParent()
        Dim root As New VTree
        root.AddChild("a")
        Dim node As VTree = root.AddChild("b")
        node.Key = "z"
        Assert.Same(node, root.Child("z"))
        Assert.Null(root.Child("b"))

        ' A key given back to a child that shares it keeps both occurrences apart.
        Dim second As VTree = root.AddChild("a")
        root.Item(1).Key = "y"
        root.Item(1).Key = "a"
        Assert.Same(root.Item(1), root.Child("a", 1))
        Assert.Same(second, root.Child("a", 2))
    End Sub

End Class
