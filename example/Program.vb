''' <summary>
''' Plays the add-in's host, which is not part of this library: the sender builds a message, and
''' the channel hands it to a MessageReceiver in pieces of 8 bytes. With the single argument "-",
''' the message is the bytes read from standard input instead.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim bytes() As Byte
        If args.Length = 1 AndAlso args(0) = "-" Then
            Using input As New MemoryStream
                Console.OpenStandardInput().CopyTo(input)
                bytes = input.ToArray()
            End Using
        Else
            Dim message As New VTree
            message.Key = "Message"
            For Each arg As String In args
                Dim parts() As String = arg.Split("="c, 2)
                message.AddChild(parts(0)).StringValue(True) = parts(1)
            Next
            bytes = message.Serialize()
        End If

        Dim receiver As New MessageReceiver(CUInt(bytes.Length))
        For i As Integer = 0 To bytes.Length - 1 Step 8
            receiver.DataReceived(bytes.Skip(i).Take(8).ToArray())
        Next
        PrintTree(receiver.GetMessageVT(), "")
    End Sub

    Sub PrintTree(ByVal node As VTree, ByVal indent As String)
        Console.WriteLine("{0}{1} = {2}", indent, node.Key, node.StringValue(True))
        For i As Integer = 1 To node.Count
            PrintTree(node.Item(i), indent & "  ")
        Next
    End Sub

End Module
