' Lets the user pick one key, optional modifier flags and a mode, then sends them as a four-byte
' command over a serial port and closes the window. The constructor fills a key table and copies
' it, in the same order, into the key combo box, so the combo's selected index indexes that table
' directly. It then fills the port combo from WMI Plug and Play device names. On Send, the port
' comes either from the chosen combo entry or from a search for a USB serial device; the packet is
' then built, written at 9600 baud, and the port closed again.
Imports System.IO.Ports
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls

Public Class MainWindow

    ''' <summary>
    ''' GetPortName matches these as substrings of Plug and Play device names, in either the
    ''' Japanese or the English form, to pick a port automatically.
    ''' </summary>
    Private Const DeviceNameJapanese As String = "USB シリアル デバイス"
    Private Const DeviceNameEnglish As String = "USB Serial Device"

    ''' <summary>
    ''' A new port is created on each Send click and closed after the write; the error handler also
    ''' closes it if it is still open.
    ''' </summary>
    Friend WithEvents SP As SerialPort
    ''' <summary>
    ''' Key table whose order must match CmbKey's items, because CmdSend_Click reads
    ''' Lst(CmbKey.SelectedIndex); adding keys here keeps both in step, since the combo is filled
    ''' from this list.
    ''' </summary>
    Private Lst As New List(Of KeyItem)
    Private PortList As New List(Of KeyItem)

    ''' <summary>
    ''' Pairs the code sent to the device with the text shown in the key combo box.
    ''' </summary>
    Private Class KeyItem
        Public Property Code As Integer
        Public Property Display As String
        Public Sub New(C As Integer, D As String)
            _Code = C
            _Display = D
        End Sub
    End Class

    ''' <summary>
    ''' Builds the key table, fills both combo boxes and preselects the first port entry;
    ''' InitializeComponent must run first so that CmbKey and CmbPort exist.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        'FI-FIX
        Lst.Add(New KeyItem(&H3A, "F1"))
        ' Codes follow the USB HID keyboard usage table, e.g. F1 is &H3A and A is &H4; only the
        ' low byte is sent, so every code must stay below &H100.
        Lst.Add(New KeyItem(&H3B, "F2"))
        Lst.Add(New KeyItem(&H3C, "F3"))
        Lst.Add(New KeyItem(&H3D, "F4"))
        Lst.Add(New KeyItem(&H3E, "F5"))
        Lst.Add(New KeyItem(&H3F, "F6"))
        Lst.Add(New KeyItem(&H40, "F7"))
        Lst.Add(New KeyItem(&H41, "F8"))
        Lst.Add(New KeyItem(&H42, "F9"))
        Lst.Add(New KeyItem(&H43, "F10"))
        Lst.Add(New KeyItem(&H44, "F11"))
        Lst.Add(New KeyItem(&H45, "F12"))

        'Alphabet
        Lst.Add(New KeyItem(&H4, "A"))
        Lst.Add(New KeyItem(&H5, "B"))
        Lst.Add(New KeyItem(&H6, "C"))
        Lst.Add(New KeyItem(&H7, "D"))
        Lst.Add(New KeyItem(&H8, "E"))
        Lst.Add(New KeyItem(&H9, "F"))
        Lst.Add(New KeyItem(&HA, "G"))
        Lst.Add(New KeyItem(&HB, "H"))
        Lst.Add(New KeyItem(&HC, "I"))
        Lst.Add(New KeyItem(&HD, "J"))
        Lst.Add(New KeyItem(&HE, "K"))
        Lst.Add(New KeyItem(&HF, "L"))
        Lst.Add(New KeyItem(&H10, "M"))
        Lst.Add(New KeyItem(&H11, "N"))
        Lst.Add(New KeyItem(&H12, "O"))
        Lst.Add(New KeyItem(&H13, "P"))
        Lst.Add(New KeyItem(&H14, "Q"))
        Lst.Add(New KeyItem(&H15, "R"))
        Lst.Add(New KeyItem(&H16, "S"))
        Lst.Add(New KeyItem(&H17, "T"))
        Lst.Add(New KeyItem(&H18, "U"))
        Lst.Add(New KeyItem(&H19, "V"))
        Lst.Add(New KeyItem(&H1A, "W"))
        Lst.Add(New KeyItem(&H1B, "X"))
        Lst.Add(New KeyItem(&H1C, "Y"))
        Lst.Add(New KeyItem(&H1D, "Z"))

        'Number1
        Lst.Add(New KeyItem(&H1E, "1"))
        Lst.Add(New KeyItem(&H1F, "2"))
        Lst.Add(New KeyItem(&H20, "3"))
        Lst.Add(New KeyItem(&H21, "4"))
        Lst.Add(New KeyItem(&H22, "5"))
        Lst.Add(New KeyItem(&H23, "6"))
        Lst.Add(New KeyItem(&H24, "7"))
        Lst.Add(New KeyItem(&H25, "8"))
        Lst.Add(New KeyItem(&H26, "9"))
        Lst.Add(New KeyItem(&H27, "0"))

        'FI-KEY1
        Lst.Add(New KeyItem(&H28, "Enter"))
        Lst.Add(New KeyItem(&H2C, "Space"))
        ' The modifier keys use codes &HE0 to &HE3, and CmdSend_Click also ticks the matching
        ' modifier check box when one of them is picked.
        Lst.Add(New KeyItem(&HE1, "Shift"))
        Lst.Add(New KeyItem(&HE2, "Alt Option"))
        Lst.Add(New KeyItem(&HE0, "Ctrl"))
        Lst.Add(New KeyItem(&H29, "Esc"))
        Lst.Add(New KeyItem(&HE3, "Windows Command"))
        Lst.Add(New KeyItem(&H65, "Application"))

        'Other1
        Lst.Add(New KeyItem(&H35, "半角／全角"))
        Lst.Add(New KeyItem(&H39, "Caps Lock"))
        Lst.Add(New KeyItem(&H2A, "Backspace"))
        Lst.Add(New KeyItem(&H2B, "Tab"))

        Lst.Add(New KeyItem(&H8B, "無変換"))
        Lst.Add(New KeyItem(&H8A, "変換"))
        Lst.Add(New KeyItem(&H88, "カタカナひらがな"))

        'GOD KEY
        Lst.Add(New KeyItem(&H2D, "-"))
        Lst.Add(New KeyItem(&H2E, "^"))
        Lst.Add(New KeyItem(&H89, "\"))
        Lst.Add(New KeyItem(&H2F, "@"))
        Lst.Add(New KeyItem(&H30, "["))
        Lst.Add(New KeyItem(&H32, "]"))
        Lst.Add(New KeyItem(&H34, ":"))
        Lst.Add(New KeyItem(&H33, ";"))
        Lst.Add(New KeyItem(&H36, ","))
        Lst.Add(New KeyItem(&H37, "."))
        Lst.Add(New KeyItem(&H38, "/"))
        Lst.Add(New KeyItem(&H87, "\(Backslash)"))

        'GOD KEY (Direction)
        Lst.Add(New KeyItem(&H49, "Insert"))
        Lst.Add(New KeyItem(&H4C, "Delete"))
        Lst.Add(New KeyItem(&H4A, "Home"))
        Lst.Add(New KeyItem(&H4D, "End"))
        Lst.Add(New KeyItem(&H4B, "PageUp"))
        Lst.Add(New KeyItem(&H4E, "PageDown"))
        Lst.Add(New KeyItem(&H50, "←"))
        Lst.Add(New KeyItem(&H52, "↑"))
        Lst.Add(New KeyItem(&H51, "↓"))
        Lst.Add(New KeyItem(&H4F, "→"))

        'Right Key
        Lst.Add(New KeyItem(&H53, "NumLock"))
        Lst.Add(New KeyItem(&H59, "Num1"))
        Lst.Add(New KeyItem(&H5A, "Num2"))
        Lst.Add(New KeyItem(&H5B, "Num3"))
        Lst.Add(New KeyItem(&H5C, "Num4"))
        Lst.Add(New KeyItem(&H5D, "Num5"))
        Lst.Add(New KeyItem(&H5E, "Num6"))
        Lst.Add(New KeyItem(&H5F, "Num7"))
        Lst.Add(New KeyItem(&H60, "Num8"))
        Lst.Add(New KeyItem(&H61, "Num9"))
        Lst.Add(New KeyItem(&H62, "Num0"))
        Lst.Add(New KeyItem(&H54, "Num/"))
        Lst.Add(New KeyItem(&H55, "Num*"))
        Lst.Add(New KeyItem(&H63, "Num."))
        Lst.Add(New KeyItem(&H56, "Num-"))
        Lst.Add(New KeyItem(&H57, "Num+"))
        Lst.Add(New KeyItem(&H58, "NumEnter"))

        'Other2
        Lst.Add(New KeyItem(&H46, "PrtScr"))
        Lst.Add(New KeyItem(&H47, "Scroll Lock"))
        Lst.Add(New KeyItem(&H48, "Pause"))

        ' Each ListBoxItem carries its code in Tag, but sending looks the code up by index in Lst,
        ' so the order is what counts.
        For Each it In Lst
            Dim itm As New ListBoxItem
            itm.Content = it.Display
            itm.Tag = it.Code
            CmbKey.Items.Add(itm)
        Next

        GetPortList()

        ' CmdSend_Click treats index 0 as automatic detection, so by default the first listed port
        ' is not used directly and GetPortName searches instead.
        CmbPort.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Returns the first port name, such as COM3 from "USB Serial Device (COM3)", whose Plug and
    ''' Play name contains one of the two device names; the text from "(COM" onward has its
    ''' parentheses removed. If no name matches, it returns an empty string, which CmdSend_Click
    ''' reports as no port name.
    ''' </summary>
    Private Function GetPortName() As String

        Dim pnpEntityClass As New ManagementClass("Win32_PnPEntity")
        For Each p As ManagementObject In pnpEntityClass.GetInstances
            Dim sName As String = p.GetPropertyValue("Name")
            ' IndexOf > 0 requires "(COM" to appear after at least one character, so a name that
            ' starts with it is skipped.
            If Not String.IsNullOrEmpty(sName) AndAlso sName.IndexOf("(COM") > 0 Then
                If sName.IndexOf(DeviceNameJapanese) >= 0 OrElse sName.IndexOf(DeviceNameEnglish) >= 0 Then
                    Dim num = sName.IndexOf("(COM")
                    Dim ss = sName.Substring(num)
                    ss = Replace(Replace(ss, "(", ""), ")", "")
                    Return ss
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Adds one port entry per Plug and Play device whose name has "(COM" after its start, with
    ''' Content and Tag both set to the stripped name, e.g. "COM5" from "Communications Port
    ''' (COM5)". Unlike GetPortName, it keeps every such device, not only USB serial ones, in WMI
    ''' enumeration order.
    ''' </summary>
    Private Sub GetPortList()

        Dim pnpEntityClass As New ManagementClass("Win32_PnPEntity")
        For Each p As ManagementObject In pnpEntityClass.GetInstances
            Dim sName As String = p.GetPropertyValue("Name")
            If Not String.IsNullOrEmpty(sName) AndAlso sName.IndexOf("(COM") > 0 Then
                Dim num = sName.IndexOf("(COM")
                Dim ss = sName.Substring(num)
                ss = Replace(ss, "(", "")
                ss = Replace(ss, ")", "")
                Dim itm As New ListBoxItem
                itm.Content = ss
                itm.Tag = ss
                CmbPort.Items.Add(itm)
            End If
        Next

    End Sub

    Private Sub CmdSend_Click(sender As Object, e As RoutedEventArgs) Handles CmdSend.Click
        Try
            ' Stops before the port is touched when no key is chosen, since Lst(-1) would throw.
            If CmbKey.SelectedIndex = -1 Then
                MessageBox.Show("送信キーを選択してください")
                Exit Sub
            End If

            ' Choosing a modifier key itself also sets its flag bit, so picking Ctrl sends code
            ' &HE0 with flag 1 even if its box was unchecked.
            If Lst(CmbKey.SelectedIndex).Code = &HE3 Then
                ChkCommand.IsChecked = True
            End If

            If Lst(CmbKey.SelectedIndex).Code = &HE2 Then
                ChkAlt.IsChecked = True
            End If

            If Lst(CmbKey.SelectedIndex).Code = &HE1 Then
                ChkShift.IsChecked = True
            End If

            If Lst(CmbKey.SelectedIndex).Code = &HE0 Then
                ChkCtrl.IsChecked = True
            End If

            SP = New SerialPort
            SP.Close()

            Dim pName As String = ""
            ' A SelectedIndex of -1 or 0 falls back to the automatic search; any later entry's Tag
            ' holds the port name.
            If CmbPort.SelectedIndex < 1 Then
                pName = GetPortName()
            Else
                pName = CType(CmbPort.SelectedItem, ListBoxItem).Tag
            End If

            If Not String.IsNullOrEmpty(pName) Then
                SP.PortName = pName
                SP.BaudRate = 9600
                SP.DataBits = 8
                SP.Parity = Parity.None
                SP.StopBits = StopBits.One
                SP.Handshake = Handshake.None
                ' Encoding only affects string writes; the byte array below is written as is.
                SP.Encoding = System.Text.Encoding.Unicode

                SP.Open()

                ' Four-byte packet whose bytes stay zero until set: 'R', key code, modifier flags,
                ' mode.
                Dim ar(3) As Byte

                Dim s() As Byte = System.Text.Encoding.ASCII.GetBytes("R")
                Buffer.BlockCopy(s, 0, ar, 0, 1)

                'KeyCode [1Byte]
                s = BitConverter.GetBytes(Lst(CmbKey.SelectedIndex).Code)
                ' BitConverter gives the Integer in little-endian order on Windows, so copying its
                ' first byte sends the low byte, e.g. &H3A for F1.
                Buffer.BlockCopy(s, 0, ar, 1, 1)

                'LR [1Byte]
                Dim Num As Integer = 0
                ' Flag bits are Ctrl 1, Shift 2, Alt 4 and Command 8, so Ctrl with Shift puts 3 in
                ' byte 2.
                If ChkCtrl.IsChecked = True Then Num += 1
                If ChkShift.IsChecked = True Then Num += 2
                If ChkAlt.IsChecked = True Then Num += 4
                If ChkCommand.IsChecked = True Then Num += 8

                s = BitConverter.GetBytes(Num)
                Buffer.BlockCopy(s, 0, ar, 2, 1)

                ' Byte 3 is 1 when Rb2 is selected and stays 0 otherwise, so the full packet for
                ' Ctrl+F1 with Rb2 is &H52, &H3A, &H01, &H01.
                If Rb2.IsChecked = True Then
                    s = BitConverter.GetBytes(1)
                    Buffer.BlockCopy(s, 0, ar, 3, 1)
                End If

                If SP.IsOpen = True Then
                    SP.Write(ar, 0, 4)
                Else
                    MessageBox.Show("NFSと通信できません(port closed)")
                End If

                ' The port and the window are closed after either branch, so each Send opens and
                ' releases the port once.
                SP.Close()
                MessageBox.Show("書き込みました")
                Me.Close()

            Else
                ' Reached when the automatic search finds no matching device, because every entry
                ' from GetPortList holds a non-empty name.
                MessageBox.Show("NFSと通信できません(portname is null)")
            End If


        Catch ex As Exception
            ' A failed write leaves the port open: close it so that a later SEND can open it again.
            ' Close itself throws when the device was unplugged, after it has released the port.
            Try
                If SP IsNot Nothing AndAlso SP.IsOpen Then SP.Close()
            Catch
            End Try
            MessageBox.Show("NFSと通信できません(exception error)")
        End Try

    End Sub

End Class
