''' <summary>
''' A node of a tree of keyed values. Its children stand in a VCollection in insertion order,
''' and a key may repeat among them.
''' </summary>
Public Class VTree

    Friend sKey As String = ""
    Friend sInternalkey As String = ""
    Private parent As VTree
    Private bValue() As Byte
    Private children As New VCollection(False, True)

    Public Property Key() As String
        Get
            Return sKey
        End Get
        Set(ByVal value As String)
            ' ReKey still reads the old sKey, so it goes first.
            If parent IsNot Nothing Then parent.children.ReKey(Me, value)
            sKey = value
        End Set
    End Property

    ''' <summary>
    ''' The value is kept as bytes; unicode picks UTF-16 to read or write them, else UTF-8.
    ''' </summary>
    Public Property StringValue(ByVal unicode As Boolean) As String
        Get
            If bValue Is Nothing Then Return ""
            Return If(unicode, Encoding.Unicode, Encoding.UTF8).GetString(bValue)
        End Get
        Set(ByVal value As String)
            bValue = If(unicode, Encoding.Unicode, Encoding.UTF8).GetBytes(value)
        End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return children.Count
        End Get
    End Property

    Public ReadOnly Property Item(ByVal index As Integer) As VTree
        Get
            Return children(index)
        End Get
    End Property

    Public Function AddChild(ByVal key As String) As VTree
        Dim node As New VTree
        node.sKey = key
        children.Add(node)
        node.parent = Me
        Return node
    End Function

    Public Function Child(ByVal key As String, Optional ByVal index As Integer = 1) As VTree
        Return children.GetChild(key, index)
    End Function

    ''' <summary>
    ''' Each node: key byte count (16 bits), the key's UTF-8 bytes, value byte count (32 bits),
    ''' the value's bytes, child count (16 bits), then each child in the same form. Numbers go
    ''' most significant bit first.
    ''' </summary>
    Public Function Serialize() As Byte()
        Dim bs As New BitStream()
        Write(bs)
        bs.Length = bs.Values.Length
        Return bs.Values
    End Function

    ''' <summary>
    ''' Reads a message into the node at path below this one ("" is this node, and missing keys
    ''' on the way are created). That node takes key, or the message's own key where key is "".
    ''' </summary>
    Public Sub Deserialize(ByVal data() As Byte, ByVal path As String, ByVal key As String)
        Dim node As VTree = Me
        Dim bs As New BitStream(data)
        Dim messageKey As String

        If path.Length > 0 Then
            For Each k As String In path.Split("/"c)
                node = If(node.Child(k), node.AddChild(k))
            Next
        End If
        messageKey = Encoding.UTF8.GetString(ReadBytes(bs, 16))
        node.Key = If(key.Length > 0, key, messageKey)
        node.Read(bs)
    End Sub

    Private Sub Write(ByVal bs As BitStream)
        Insert(bs, Encoding.UTF8.GetBytes(sKey), 16)
        Insert(bs, If(bValue, New Byte() {}), 32)
        Insert(bs, Count, 16)
        For i As Integer = 1 To Count
            Item(i).Write(bs)
        Next
    End Sub

    ''' <summary>
    ''' Reads what follows a node's key: its value and its children.
    ''' </summary>
    Private Sub Read(ByVal bs As BitStream)
        bValue = ReadBytes(bs, 32)
        For i As Integer = 1 To bs.Remove(16)
            AddChild(Encoding.UTF8.GetString(ReadBytes(bs, 16))).Read(bs)
        Next
    End Sub

    Private Shared Sub Insert(ByVal bs As BitStream, ByVal value As Long, ByVal bits As Integer)
        For i As Integer = bits - 1 To 0 Step -1
            bs.Insert(((value >> i) And 1) = 1)
        Next
    End Sub

    ''' <summary>
    ''' Writes the byte count in countBits bits, then the bytes.
    ''' </summary>
    Private Shared Sub Insert(ByVal bs As BitStream, ByVal bytes() As Byte, ByVal countBits As Integer)
        Insert(bs, bytes.Length, countBits)
        For Each b As Byte In bytes
            Insert(bs, b, 8)
        Next
    End Sub

    Private Shared Function ReadBytes(ByVal bs As BitStream, ByVal countBits As Integer) As Byte()
        Dim bytes(bs.Remove(countBits) - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = CByte(bs.Remove(8))
        Next
        Return bytes
    End Function

End Class
