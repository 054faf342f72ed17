' Stand-in for the relay board, a device that is not here: it answers the program's 16-byte frames
' on a pty and keeps 16 output bits. Arguments: the pty path, the board address (default 1) and the
' X inputs as a number (default 0).
Module Board

    Sub Main(ByVal args() As String)
        Dim address As Byte = If(args.Length > 1, CByte(args(1)), 1)
        Dim x As Integer = If(args.Length > 2, CInt(args(2)), 0)
        Dim outputs As Integer = 0
        Dim port As New IO.FileStream(args(0), IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite, 1)
        Console.WriteLine("board at address " & address & " on " & args(0))
        Dim f(BUFF_SIZE - 1) As Byte
        Do
            Dim n As Integer = 0
            While n < BUFF_SIZE
                Dim got As Integer = port.Read(f, n, BUFF_SIZE - n)
                If got = 0 Then Exit Sub
                n += got
            End While
            Dim text As String = "got"
            For Each b As Byte In f
                text += " " + MyDecToHex(b)
            Next
            Console.WriteLine(text)
            If f(0) <> HEAD0 Or f(1) <> HEAD1 Or f(2) <> DEVICE_CLASS Or f(15) <> GetCheckSum(f, BUFF_SIZE) Then
                Console.WriteLine("ignored: bad header or checksum")
                Continue Do
            End If
            If f(4) <> GET_ADDRESS And f(3) <> address Then
                Console.WriteLine("ignored: not address " & address)
                Continue Do
            End If
            Dim mask As Integer = f(5) + f(6) * 256
            Select Case f(4)
                Case RELAY_GROUP_ON : outputs = outputs Or mask
                Case RELAY_GROUP_OFF : outputs = outputs And Not mask
                Case RELAY_DATA_OUT : outputs = mask
                Case RELAY_GROUP_XOR : outputs = outputs Xor mask
                Case RELAY_PULSE_COUNT
                    Console.WriteLine("pulse mask " & Hex(mask) & " on " & (f(9) + f(10) * 256) & _
                                      " off " & (f(11) + f(12) * 256) & " count " & (f(13) + f(14) * 256))
                    outputs = outputs And Not mask
                Case SET_ADDRESS : address = f(5)
            End Select
            Console.WriteLine("outputs " & MyDecToHex(outputs \ 256) & MyDecToHex(outputs Mod 256))
            Dim r() As Byte = {HEAD0, HEAD1, DEVICE_CLASS, address, f(4), outputs Mod 256, outputs \ 256, _
                               x Mod 256, x \ 256, 0, 0, 0, 0, 0, 0, 0}
            r(15) = GetCheckSum(r, BUFF_SIZE)
            port.Write(r, 0, BUFF_SIZE)
            port.Flush()
        Loop
    End Sub

End Module
