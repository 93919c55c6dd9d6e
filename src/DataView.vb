''' <summary>
''' The window PopulateLV opens for a device node: one row per EEPROM address with the byte in
''' hex and binary. Double-clicking a row asks for a new hex byte, writes it to the device and
''' shows the byte read back in that row.
''' </summary>
Public Class DataView

    Public Bus As Byte
    Public Dev As Byte
    Private EEPROMNode As EEPROMObject

    Public Sub New(ByVal Node As EEPROMObject)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        EEPROMNode = Node
    End Sub

    Private Sub ListView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.DoubleClick

        If ListView1.SelectedItems.Count = 0 Then Exit Sub

        Dim Row As ListViewItem = ListView1.SelectedItems(0)
        Dim ADDR As Byte = Row.Index
        Dim DATA As Byte
        Dim NewValue As String

        NewValue = InputBox("New value for address 0x" & ADDR.ToString("X2") & " (hex, 00 to FF):", "Edit EEPROM Data", Row.SubItems(1).Text)

        ' Cancel gives an empty string: nothing is written.
        If NewValue = "" Then Exit Sub

        If Not Byte.TryParse(NewValue, Globalization.NumberStyles.HexNumber, Nothing, DATA) Then
            MsgBox("""" & NewValue & """ is not a hex byte (00 to FF).", MsgBoxStyle.Exclamation, "WinROM")
            Exit Sub
        End If

        DBWrite("Writing 0x" & DATA.ToString("X2") & " to address 0x" & ADDR.ToString("X2"))
        EEPROMNode.WriteByte(ADDR, DATA)
        ' The EEPROM registers take the byte without waiting for the part to store it.
        SmallTick(20)
        DATA = EEPROMNode.ReadByte(ADDR)
        Row.SubItems(1).Text = DATA.ToString("X2")
        Row.SubItems(2).Text = Convert.ToString(DATA, 2).PadLeft(8, "0"c)

    End Sub

End Class
