''' <summary>
''' Packs bits into a byte buffer and reads them back; byte 0 holds a marker and bytes 1 to 4 hold
''' Length, so bits start at byte 5. Insert and Remove share one cursor (count for the byte, pos for
''' the bit), fill each byte from its lowest bit and move on after eight bits. Values copies the
''' bytes up to the cursor.
''' </summary>
Class BitStream
    Private b() As Byte = New Byte(-1) {}
    Private pos As Integer
    Private size As Integer

    Private count As Integer
    ''' <summary>
    ''' Indexed by pos, which runs 1 to 8, so index 0 is unused and pos 1 selects the lowest bit.
    ''' </summary>
    Private bBits() As Byte = New Byte() {
        0, 1, 2, 4, 8, 16, 32, 64, 128
    }

    Public Sub New()
        size = 4096
        Array.Resize(Me.b, size)
        Array.Clear(b, 0, b.Length)
        b(0) = &H7E
        pos = 1
        count = 5
    End Sub

    Public Sub New(data As Byte())
        size = data.Length
        Array.Resize(Me.b, size)
        data.CopyTo(b, 0)
        b(0) = &H7E
        pos = 1
        count = 5
    End Sub

    Public Property Length() As Integer
        Get
            Return BitConverter.ToInt32(b, 1)
        End Get
        Set(ByVal value As Integer)
            BitConverter.GetBytes(value).CopyTo(b, 1)
        End Set
    End Property

    Public ReadOnly Property WordAligned() As Boolean
        Get
            Return ((count + If(pos > 0, 1, 0)) Mod 2 = 0)
        End Get
    End Property

    Public ReadOnly Property Values() As Byte()
        Get
            If count = 0 Then
                Return Nothing
            Else
                Dim aux() As Byte = b

                ' Array.Resize gives aux a new array, so b keeps its size. A partly filled
                ' last byte is kept.
                Array.Resize(aux, count + If(pos > 1, 1, 0))
                Return aux
            End If
        End Get
    End Property

    Public Sub Insert(ByVal value As Boolean)

        ' Grows the buffer by 4096 bytes when the cursor reaches its end.
        If count >= size Then
            size += 4096
            Array.Resize(Me.b, size)
        End If
        If value Then
            ' Only sets bits, so a false value leaves any bit already there.
            b(count) = b(count) Or bBits(pos)
        End If
        pos += 1
        If pos = 9 Then
            pos = 1
            count += 1
        End If
    End Sub

    Public Function Remove(ByVal bits As Integer) As Integer
        Dim i As Integer = 0
        While bits > 0
            i <<= 1
            If count < b.Length Then
                ' The first bit read ends up most significant: reading 1, 0, 1 gives binary 101,
                ' which is 5. Bits past the buffer's end read as 0.
                i = i Or If((b(count) And bBits(pos)) = 0, 0, 1)
            End If
            pos += 1
            If pos = 9 Then
                pos = 1
                count += 1
            End If
            bits -= 1
        End While
        Return i
    End Function

End Class
