' The main window: opens the serial port to the board, sends each command that BoardCommandClass
' builds, shows the board's reply and the state it carries, and renames the channels.
Public Class Form1
    Inherits Form

    Friend Port As New IO.Ports.SerialPort() With {.BaudRate = 9600, .ReadTimeout = 1000}
    Friend Board As New BoardCommandClass(1)
    Friend Panel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
    Friend PortBox As New ComboBox()
    Friend AddressBox, NewAddressBox, OnBox, OffBox, CountBox As New TextBox()
    Friend OpenButton, SetButton, ClearButton, OutButton, XorButton, PulseButton, _
           ReadAddressButton, WriteAddressButton, ReadStatusButton As New Button()
    Friend SentLabel, ReceivedLabel, StatusLabel As New Label() With {.AutoSize = True}
    Friend YButtons(RELAY_COUNT - 1) As CheckBox
    Friend XLabels(INPUT_X_COUNT - 1) As Label

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        GetProFile(InitFileName)
        Text = "16 in 16 out"
        Size = New Size(720, 420)
        Controls.Add(Panel)
        Add(New Label(), "Port", 40)
        PortBox.Items.AddRange(IO.Ports.SerialPort.GetPortNames())
        Add(PortBox, "", 220)
        Add(OpenButton, "Open")
        Add(New Label(), "Address", 60)
        Add(AddressBox, "1", 40, True)
        For i = 0 To RELAY_COUNT - 1
            YButtons(i) = Add(New CheckBox() With {.Appearance = Appearance.Button}, RelayButtonName(i), 80, i Mod 8 = 7)
            Renamable(YButtons(i), RelayButtonName, i)
        Next
        For i = 0 To INPUT_X_COUNT - 1
            XLabels(i) = Add(New Label() With {.BorderStyle = BorderStyle.FixedSingle}, InputXLabelName(i), 80, i Mod 8 = 7)
            Renamable(XLabels(i), InputXLabelName, i)
        Next
        Command(SetButton, "Set", Sub() Board.CommandSetY(Mask(0), Mask(8)))
        Command(ClearButton, "Clear", Sub() Board.CommandClearY(Mask(0), Mask(8)))
        Command(OutButton, "Out", Sub() Board.CommandOutY(Mask(0), Mask(8)))
        Command(XorButton, "Xor", Sub() Board.CommandXorY(Mask(0), Mask(8)), True)
        Command(PulseButton, "Pulse", Sub() Board.CommandPwmY(Mask(0), Mask(8), CShort(OnBox.Text), CShort(OffBox.Text), CShort(CountBox.Text)))
        Add(New Label(), "On", 30)
        Add(OnBox, "", 50)
        Add(New Label(), "Off", 30)
        Add(OffBox, "", 50)
        Add(New Label(), "Count", 45)
        Add(CountBox, "", 50, True)
        Command(ReadAddressButton, "Read address", Sub() Board.CommandReadAddress())
        Command(WriteAddressButton, "Write address", Sub() Board.CommandWriteAddress(CByte(NewAddressBox.Text)))
        Add(NewAddressBox, "", 40)
        Command(ReadStatusButton, "Read status", Sub() Board.CommandReadStatus(), True)
        Add(SentLabel, "Sent:", 0, True)
        Add(ReceivedLabel, "Received:", 0, True)
        Add(StatusLabel, "", 0)
        AddHandler OpenButton.Click, AddressOf OpenOrClose
        MyBase.OnLoad(e)
    End Sub

    Private Function Add(Of T As Control)(ByVal c As T, ByVal caption As String, Optional ByVal width As Integer = 100, _
                                          Optional ByVal break As Boolean = False) As T
        c.Text = caption
        If width > 0 Then c.Width = width
        Panel.Controls.Add(c)
        Panel.SetFlowBreak(c, break)
        Return c
    End Function

    Private Sub Command(ByVal b As Button, ByVal caption As String, ByVal build As Action, Optional ByVal break As Boolean = False)
        AddHandler Add(b, caption, 100, break).Click, Sub() Send(build)
    End Sub

    ' A right click asks for a new name; an empty answer or Cancel changes nothing.
    Private Sub Renamable(ByVal c As Control, ByVal names() As String, ByVal i As Integer)
        AddHandler c.MouseUp, Sub(s, e)
                                  If e.Button = MouseButtons.Right Then Rename(c, names, i, InputBox("New name", , c.Text))
                              End Sub
    End Sub

    Friend Sub Rename(ByVal c As Control, ByVal names() As String, ByVal i As Integer, ByVal name As String)
        If name = "" Then Exit Sub
        names(i) = name
        c.Text = name
        SaveProFile(InitFileName)
    End Sub

    Private Sub OpenOrClose(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Port.IsOpen Then
                Port.Close()
            Else
                Port.PortName = PortBox.Text
                Port.Open()
            End If
            OpenButton.Text = If(Port.IsOpen, "Close", "Open")
        Catch ex As Exception
            StatusLabel.Text = ex.Message
        End Try
    End Sub

    ' The pressed output buttons from first to first + 7 as one byte of the mask.
    Private Function Mask(ByVal first As Integer) As Byte
        Mask = 0
        For i = 0 To 7
            If YButtons(first + i).Checked Then Mask = Mask Or TabBit(i)
        Next
    End Function

    ' Builds the frame, sends it, reads the 16-byte reply and shows the outputs and inputs it carries.
    Friend Sub Send(ByVal build As Action)
        Try
            Board.BoardAddress = CByte(AddressBox.Text)
            build()
            Port.Write(Board.SendBuffHex, 0, BUFF_SIZE)
            SentLabel.Text = "Sent: " + Board.SendStr
            Dim reply(BUFF_SIZE - 1) As Byte
            Dim n As Integer = 0
            While n < BUFF_SIZE
                n += Port.Read(reply, n, BUFF_SIZE - n)
            End While
            If reply(0) <> HEAD0 Or reply(1) <> HEAD1 Or reply(2) <> DEVICE_CLASS Or reply(15) <> GetCheckSum(reply, BUFF_SIZE) Then
                Throw New IO.InvalidDataException("The reply has a bad header or checksum.")
            End If
            ReceivedLabel.Text = "Received:"
            For i = 0 To BUFF_SIZE - 1
                ReceivedLabel.Text += " " + MyDecToHex(reply(i))
            Next
            For i = 0 To RELAY_COUNT - 1
                YButtons(i).BackColor = If((reply(5 + i \ 8) And TabBit(i Mod 8)) = 0, SystemColors.Control, Color.Lime)
            Next
            For i = 0 To INPUT_X_COUNT - 1
                XLabels(i).BackColor = If((reply(7 + i \ 8) And TabBit(i Mod 8)) = 0, SystemColors.Control, Color.Lime)
            Next
            If reply(4) = GET_ADDRESS Or reply(4) = SET_ADDRESS Then AddressBox.Text = reply(3)
            StatusLabel.Text = ""
        Catch ex As Exception
            StatusLabel.Text = ex.Message
        End Try
    End Sub

End Class
