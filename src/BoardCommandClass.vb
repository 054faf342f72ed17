' Builds 16-byte command frames for one board. Each Command method writes the fixed header,
' BoardAddress and a command code into bytes 0 to 4, then fills in its parameters. It then calls
' SetCheckSum to put the low byte of the sum of bytes 0 to 14 into byte 15, and DisplaySendData to
' render the frame as hex text in SendStr. SendBuffHex lives as long as the instance and only the
' constructor zeroes it, so any position a command does not write keeps what an earlier command
' put there.
Public Class BoardCommandClass

    Public BoardAddress As Byte
    ''' <summary>
    ''' Indices run from 0 to 15, and byte 15 is kept for the checksum.
    ''' </summary>
    Public SendBuffHex(BUFF_SIZE - 1) As Byte
    Public SendStr As String

    Public Sub New(ByVal Address As Byte)
        Dim i As Byte
        For i = 0 To BUFF_SIZE - 1
            SendBuffHex(i) = 0
        Next
        BoardAddress = Address
    End Sub

    Public Sub SetCheckSum()
        Dim i As Byte
        Dim sum As Integer = 0

        ' Stops at index 14 so the checksum slot is not added into itself. For example, header
        ' bytes 0, 90 and 97, address 1, code 1 and data 3 sum to 192, which is stored as is,
        ' while a sum of 300 would store 44.
        For i = 0 To BUFF_SIZE - 2
            sum += SendBuffHex(i)
        Next i

        sum = sum Mod 256
        SendBuffHex(BUFF_SIZE - 1) = CByte(sum)

    End Sub
    Public Sub DisplaySendData()
        Dim i As Integer

        SendStr = ""
        For i = 0 To BUFF_SIZE - 1
            ' Each byte becomes two hex digits plus a space, so the finished string ends with a
            ' trailing space.
            SendStr = SendStr + MyDecToHex(SendBuffHex(i)) + " "
        Next

    End Sub

    Public Sub CommandSetY(ByVal YByte0 As Byte, ByVal YByte1 As Byte)
        SendBuffHex(0) = HEAD0
        SendBuffHex(1) = HEAD1
        SendBuffHex(2) = DEVICE_CLASS
        SendBuffHex(3) = BoardAddress
        SendBuffHex(4) = RELAY_GROUP_ON

        ' YByte0 goes into byte 5 and YByte1 into byte 6 unchanged, and the same layout is used by
        ' the clear, out, XOR and pulse commands.
        SendBuffHex(5) = YByte0
        SendBuffHex(6) = YByte1

        SetCheckSum()
        DisplaySendData()

    End Sub
    Public Sub CommandClearY(ByVal YByte0 As Byte, ByVal YByte1 As Byte)
        SendBuffHex(0) = HEAD0
        SendBuffHex(1) = HEAD1
        SendBuffHex(2) = DEVICE_CLASS
        SendBuffHex(3) = BoardAddress
        SendBuffHex(4) = RELAY_GROUP_OFF

        SendBuffHex(5) = YByte0
        SendBuffHex(6) = YByte1

        SetCheckSum()
        DisplaySendData()
    End Sub

    Public Sub CommandOutY(ByVal YByte0 As Byte, ByVal YByte1 As Byte)
        SendBuffHex(0) = HEAD0
        SendBuffHex(1) = HEAD1
        SendBuffHex(2) = DEVICE_CLASS
        SendBuffHex(3) = BoardAddress
        SendBuffHex(4) = RELAY_DATA_OUT

        SendBuffHex(5) = YByte0
        SendBuffHex(6) = YByte1

        SetCheckSum()
        DisplaySendData()
    End Sub
    Public Sub CommandXorY(ByVal YByte0 As Byte, ByVal YByte1 As Byte)
        SendBuffHex(0) = HEAD0
        SendBuffHex(1) = HEAD1
        SendBuffHex(2) = DEVICE_CLASS
        SendBuffHex(3) = BoardAddress
        SendBuffHex(4) = RELAY_GROUP_XOR

        SendBuffHex(5) = YByte0
        SendBuffHex(6) = YByte1

        SetCheckSum()
        DisplaySendData()
    End Sub
    Public Sub CommandPwmY(ByVal YByte0 As Byte, ByVal YByte1 As Byte, ByVal OnTicks As Short, ByVal OffTicks As Short, ByVal Ticks As Short)
        SendBuffHex(0) = HEAD0
        SendBuffHex(1) = HEAD1
        SendBuffHex(2) = DEVICE_CLASS
        SendBuffHex(3) = BoardAddress
        SendBuffHex(4) = RELAY_PULSE_COUNT

        SendBuffHex(5) = YByte0
        SendBuffHex(6) = YByte1

        ' Each Short is split low byte first, so OnTicks 300 gives 44 in byte 9 and 1 in byte 10;
        ' the off and count values follow the same pattern in bytes 11 to 14.
        SendBuffHex(9) = OnTicks Mod 256
        SendBuffHex(10) = OnTicks \ 256

        SendBuffHex(11) = OffTicks Mod 256
        SendBuffHex(12) = OffTicks \ 256

        SendBuffHex(13) = Ticks Mod 256
        SendBuffHex(14) = Ticks \ 256


        SetCheckSum()
        DisplaySendData()
    End Sub

    Public Sub CommandReadAddress()
        SendBuffHex(0) = HEAD0
        SendBuffHex(1) = HEAD1
        SendBuffHex(2) = DEVICE_CLASS
        SendBuffHex(3) = BoardAddress
        SendBuffHex(4) = GET_ADDRESS

        SetCheckSum()
        DisplaySendData()
    End Sub
    Public Sub CommandWriteAddress(ByVal NewAddress As Byte)
        SendBuffHex(0) = HEAD0
        SendBuffHex(1) = HEAD1
        SendBuffHex(2) = DEVICE_CLASS
        SendBuffHex(3) = BoardAddress
        SendBuffHex(4) = SET_ADDRESS
        ' The frame is still addressed with the current BoardAddress, and this method leaves that
        ' field unchanged.
        SendBuffHex(5) = NewAddress

        SetCheckSum()
        DisplaySendData()
    End Sub

    Public Sub CommandReadStatus()
        SendBuffHex(0) = HEAD0
        SendBuffHex(1) = HEAD1
        SendBuffHex(2) = DEVICE_CLASS
        SendBuffHex(3) = BoardAddress
        SendBuffHex(4) = RELAY_GET_STATUS

        SetCheckSum()
        DisplaySendData()
    End Sub

End Class
