' Stand-in for a contactless card (a device) in one of vpcd's virtual readers: connects to vpcd
' on 127.0.0.1 at the port given (35963 is "Virtual PCD 00 00", 35964 "Virtual PCD 00 01") and
' answers with the UID given in hex. The card is in while this runs.
Module Card
    Sub Main(args As String())
        Dim uid = Enumerable.Range(0, args(1).Length \ 2).Select(Function(i) Convert.ToByte(args(1).Substring(2 * i, 2), 16)).ToArray()
        Using client As New TcpClient("127.0.0.1", Integer.Parse(args(0))), stream = client.GetStream()
            ' vpcd's frames are a 2-byte big-endian length and that many bytes.
            Dim header(1) As Byte
            While Fill(stream, header)
                Dim frame(header(0) * 256 + header(1) - 1) As Byte
                If Not Fill(stream, frame) Then Exit While
                Dim answer As Byte()
                If frame.Length = 1 Then
                    ' A control: power off, power on and reset are not answered; 4 asks for the ATR.
                    If frame(0) <> 4 Then Continue While
                    answer = {&H3B, &H80, &H80, &H1, &H1}
                ElseIf frame.Take(4).SequenceEqual(New Byte() {&HFF, &HCA, 0, 0}) Then
                    answer = uid.Concat({&H90, 0}).ToArray()
                Else
                    answer = {&H6D, 0}
                End If
                stream.Write({CByte(answer.Length >> 8), CByte(answer.Length And &HFF)}, 0, 2)
                stream.Write(answer, 0, answer.Length)
            End While
        End Using
    End Sub

    Function Fill(stream As Stream, buffer As Byte()) As Boolean
        Dim count = 0
        While count < buffer.Length
            Dim read = stream.Read(buffer, count, buffer.Length - count)
            If read = 0 Then Return False
            count += read
        End While
        Return True
    End Function
End Module
