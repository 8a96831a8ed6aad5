''' <summary>
''' Gathers a message's chunks into a buffer sized up front, then deserializes it into a VTree.
''' DataReceived must get every chunk before GetMessageVT is called.
''' </summary>
Public Class MessageReceiver

    Dim bytes() As Byte
    Dim offset As Integer = 0

    Public Sub New(totalLength As UInteger)
        If totalLength > 0 Then
            ' A length of 10 gives indexes 0 to 9; zero leaves the buffer Nothing.
            ReDim bytes(CInt(totalLength - 1))
        End If
    End Sub

    Public Sub DataReceived(ByVal data() As Byte)
        ' Chunks are appended in arrival order.
        System.Buffer.BlockCopy(data, 0, bytes, offset, data.Length)
        offset += data.Length
    End Sub

    Public Function GetMessageVT() As VTree
        Dim vt As New VTree
        Try
            vt.Deserialize(bytes, "", "")
        Catch ex As Exception
            ' Failures come back as a VTree keyed Error rather than an exception.
            vt.Key = "Error"
            vt.StringValue(True) = String.Format("{0} / {1}", ex.Message, ex.StackTrace)
        End Try
        Return vt
    End Function

End Class
