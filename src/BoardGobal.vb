' Shared constants and helpers for the board protocol and for the channel names. They cover the
' frame length, the fixed header and device bytes, the command codes placed in frame byte 4, a hex
' formatter and a checksum function. SaveProFile and GetProFile share the RelayButtonName and
' InputXLabelName arrays and one fixed line order, so a file written by one is read back by the
' other.
Module BoardGobal

    Public Const BUFF_SIZE = CByte(16)
    Public Const HEAD0 = CByte(0)
    Public Const HEAD1 = CByte(90)
    Public Const DEVICE_CLASS = CByte(97)

    Public Const RELAY_GROUP_ON = CByte(1)
    Public Const RELAY_GROUP_OFF = CByte(2)
    Public Const RELAY_DATA_OUT = CByte(3)
    Public Const RELAY_PULSE_COUNT = CByte(4)
    Public Const GET_ADDRESS = CByte(5)
    Public Const SET_ADDRESS = CByte(6)
    Public Const RELAY_GET_STATUS = CByte(7)
    Public Const RELAY_GROUP_XOR = CByte(8)

    ''' <summary>
    ''' Pads to two uppercase hex digits, so 10 gives "0A" and 200 gives "C8".
    ''' </summary>
    Public Function MyDecToHex(ByVal c As Byte) As String
        If Len(Hex(c)) = 1 Then
            MyDecToHex = "0" + Hex(c)
        Else
            MyDecToHex = Hex(c)
        End If
    End Function

    ''' <summary>
    ''' Entry k holds the mask with only bit k set, that is 2^k, for k from 0 to 7.
    ''' </summary>
    Public TabBit() As Byte = {1, 2, 4, 8, 16, 32, 64, 128}

    Public Const InitFileName = "c:\16luInit.16l"
    Public RelayButtonName() As String = {"Y0", "Y1", "Y2", "Y3", "Y4", "Y5", "Y6", "Y7", _
                              "Y8", "Y9", "Y10", "Y11", "Y12", "Y13", "Y14", "Y15"}
    Public InputXLabelName() As String = {"X0", "X1", "X2", "X3", "X4", "X5", "X6", "X7", _
                                          "X8", "X9", "X10", "X11", "X12", "X13", "X14", "X15"}

    Public Const RELAY_COUNT = CByte(16)
    Public Const INPUT_X_COUNT = CByte(16)
    ''' <summary>
    ''' Sums c(0) to c(n-2) and keeps the low byte, so n is the frame length including the checksum
    ''' slot; with n = 16 and the first 15 bytes summing to 300, the result is 44.
    ''' </summary>
    Public Function GetCheckSum(ByVal c() As Byte, ByVal n As Byte) As Byte
        Dim i As Byte
        Dim sum As Integer = 0

        For i = 0 To n - 2
            sum += c(i)
        Next i

        sum = sum Mod 256

        GetCheckSum = CByte(sum)

    End Function

    Public Sub SaveProFile(ByVal FileName As String)
        Dim outfile As New IO.StreamWriter(FileName)

        'write 整个16 升级板 显示名称到文件
        Dim i As Long

        ' Writes 32 lines: the 16 output names first, then the 16 input names, the order
        ' GetProFile reads them back in.
        For i = 0L To RELAY_COUNT - 1L
            outfile.WriteLine(RelayButtonName(i))
        Next
        For i = 0L To INPUT_X_COUNT - 1L
            outfile.WriteLine(InputXLabelName(i))
        Next
        outfile.Close()
    End Sub
    Public Sub GetProFile(ByVal FileName As String)
        ' A missing file returns at once, leaving the built-in Y and X default names in place.
        If Not IO.File.Exists(FileName) Then Exit Sub
        Dim infile As New IO.StreamReader(FileName)
        Dim i As Long
        'read 整个16 升级板 显示名称从文件
        For i = 0L To RELAY_COUNT - 1L
            RelayButtonName(i) = infile.ReadLine
        Next
        For i = 0L To INPUT_X_COUNT - 1L
            InputXLabelName(i) = infile.ReadLine
        Next
        infile.Close()
    End Sub

End Module
