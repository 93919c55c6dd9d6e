' Subclasses supply single-byte reads and writes, and this TreeNode-based class builds
' whole-device operations on top of them. WriteEntireEEPROM first checks write protection at
' register 0xFF. It then writes a list of address/data pairs with a pause before each byte, and
' reads each one back, offering repair, skip or abort on a mismatch. ReadEntireEEPROM fills the
' shared 256-byte EEPROMData buffer and returns a copy, which PopulateLV displays. Fast_EEPROM
' tests whether short pauses are enough, and Hi_Speed_EEPROM selects the pause used during bulk
' writes.
Imports PcibusAccessLib

Public MustInherit Class EEPROMObject
    Inherits TreeNode

    Public EEPROM As Boolean
    Public Bus As Byte
    Public Dev As Byte
    ''' <summary>
    ''' An upper bound of 255 gives 256 bytes, one for each 8-bit address, and ReadEntireEEPROM
    ''' overwrites all of them.
    ''' </summary>
    Public EEPROMData(255) As Byte
    Public SPDStatus As Boolean
    Public isRW As Boolean
    Public isSPDResettable As Boolean

    Public DeviceID As String
    Public Hi_Speed_EEPROM As Boolean
    Public XIO2200 As Boolean = False

    Public FriendlyName As String

    ''' <summary>
    ''' Implementations do the raw device access, and every other method here goes through these
    ''' two.
    ''' </summary>
    Public MustOverride Sub WriteByte(ByVal ADDR As Byte, ByVal DATA As Byte)
    Public MustOverride Function ReadByte(ByVal ADDR As Byte) As Byte

    Public Sub WriteEntireEEPROM(ByVal EEPROM_DATA As ArrayList)

        Dim iCounter As Double = 0
        Dim intTotalBytes As Integer
        Dim bytTempDataReadback As Byte
        Dim bytOrigReg255 As Byte

        Dim iWaitLength As Integer = 20

        ' Saving register 0xFF first lets the probe below restore it, so a successful check leaves
        ' the device unchanged.
        bytOrigReg255 = ReadByte(&HFF)

        ' Writing a known value and reading it back detects a device that ignores writes, and on a
        ' mismatch the method returns before any list entry is written.
        WriteByte(&HFF, &HAA)
        SmallTick(20)
        bytTempDataReadback = ReadByte(&HFF)
        If bytTempDataReadback <> &HAA Then
            MsgBox("Write to device failed. Ensure EEPROM is not write protected.", MsgBoxStyle.Critical, "Cannot Write to Device!")
            Exit Sub
        End If
        DBWrite("EEPROM is not write-protected.")

        WriteByte(&HFF, bytOrigReg255)

        ' The shorter pause is used only when Hi_Speed_EEPROM is already True, because nothing
        ' here probes the device speed.
        If Hi_Speed_EEPROM = True Then iWaitLength = 5 Else iWaitLength = 20

        Dim tmBeginEEPROMWrite As DateTime
        Dim tmEndEEPROMWrite As DateTime
        Dim tsEEPROMWriteTime As TimeSpan

        intTotalBytes = EEPROM_DATA.Count

        DBWrite("Begin EEPROM write of " & intTotalBytes.ToString & " bytes.")

        tmBeginEEPROMWrite = Now
        WaitFRM.Label1.Text = "Flashing EEPROM, Please Wait..."
        WaitFRM.Show()
        Application.DoEvents()

        Dim tmpSTRUCT_EEPROMINFO As New STRUCT_EEPROMINFO
        For Each tmpSTRUCT_EEPROMINFO In EEPROM_DATA
            Cursor.Current = Cursors.WaitCursor
            SmallTick(iWaitLength)
            WriteByte(tmpSTRUCT_EEPROMINFO.ADDR, tmpSTRUCT_EEPROMINFO.DATA)
            iCounter = iCounter + 1
            ' The percentage is the count divided by one hundredth of the total, so 64 of 256
            ' bytes gives 64 / 2.56 = 25. An empty list never enters the loop, so no division
            ' happens.
            WaitFRM.ProgressBar1.Value = iCounter / (intTotalBytes / 100)
            WaitFRM.Text = WaitFRM.ProgressBar1.Value.ToString.PadLeft(2, "0") & "%"
        Next

        DBWrite("EEPROM write complete.")
        iCounter = 0

        tmEndEEPROMWrite = Now
        tsEEPROMWriteTime = tmEndEEPROMWrite.Subtract(tmBeginEEPROMWrite)
        DBWrite("EEPROM write time: " & tsEEPROMWriteTime.TotalMilliseconds & " ms")

        SmallTick(10)
        WaitFRM.Label1.Text = "Verifying EEPROM, Please Wait..."

        Application.DoEvents()

        DBWrite("Begin data verification of " & intTotalBytes.ToString & " bytes.")
        ' Verification reads back every listed address in list order, and the progress count
        ' restarts from zero because iCounter was reset above.
        For Each tmpSTRUCT_EEPROMINFO In EEPROM_DATA
            Cursor.Current = Cursors.WaitCursor
            bytTempDataReadback = ReadByte(tmpSTRUCT_EEPROMINFO.ADDR)
            If bytTempDataReadback <> tmpSTRUCT_EEPROMINFO.DATA Then
                '\\ We have a problem.
                DBWrite("READBACK MISMATCH")
                ' Cancel is treated as abort.
                Select Case MsgBox("Verify Failed @ Address 0x" & Hex(tmpSTRUCT_EEPROMINFO.ADDR).PadLeft(2, "0") & ". Attempt Repair?", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Exclamation, "Error Detected")
                    Case MsgBoxResult.Yes
                        ' A repaired byte is rewritten but not read back again, and the loop moves
                        ' on to the next entry.
                        WriteByte(tmpSTRUCT_EEPROMINFO.ADDR, tmpSTRUCT_EEPROMINFO.DATA)
                        SmallTick(iWaitLength)
                    Case MsgBoxResult.No
                        MsgBox("Skipping Address 0x" & Hex(tmpSTRUCT_EEPROMINFO.ADDR).PadLeft(2, "0"), MsgBoxStyle.Information, "Verify Error")
                    ' Cancel hides the wait form and returns without checking the remaining
                    ' entries.
                    Case MsgBoxResult.Cancel
                        MsgBox("EEPROM verification aborted.", MsgBoxStyle.Information, "Verify Error")
                        Cursor.Current = Cursors.Default
                        WaitFRM.Hide()
                        Exit Sub
                End Select
            End If
            iCounter = iCounter + 1
            WaitFRM.ProgressBar1.Value = iCounter / (intTotalBytes / 100)
            WaitFRM.Text = WaitFRM.ProgressBar1.Value.ToString.PadLeft(2, "0") & "%"
        Next

        Cursor.Current = Cursors.Default
        WaitFRM.Hide()

    End Sub

    Public Sub PopulateLV()

        ' Re-reads the device so the view shows its current contents rather than an earlier
        ' buffer.
        ReadEntireEEPROM()

        Dim data As New DataView(Me)
        Dim LV As ListView = data.ListView1
        data.Bus = Bus
        data.Dev = Dev
        data.Text = data.Text & " (Bus: " & Bus & " Device: " & Dev & ")"

        Dim temp_byte As Byte
        Dim temp_counter As Int16

        ' Adds one row per buffer byte, 256 rows in all, with temp_counter starting at zero and
        ' serving as the row index. For example, value 0x05 at address 0x0A shows "0A", "05" and
        ' "00000101".
        For Each temp_byte In EEPROMData
            LV.Items.Add(" " & temp_counter.ToString("X2"))
            LV.Items(temp_counter).SubItems.Add(EEPROMData(temp_counter).ToString("X2"))
            LV.Items(temp_counter).SubItems.Add(Convert.ToString(EEPROMData(temp_counter), 2).PadLeft(8, "0"c))
            temp_counter += 1
        Next

        data.Show()

        ' Selecting row 0 is safe because the fixed 256-byte buffer always produces rows above.
        LV.Items(0).Selected = True

    End Sub

    Public Function ReadEntireEEPROM() As Byte()
        Dim ADDR As Byte = 0
        Dim ReadEEPROM(255) As Byte
        Dim Pct As Byte = 0

        DBWrite("Beginning EEPROM dump.")

        WaitFRM.ProgressBar1.Value = 0
        WaitFRM.Label1.Text = "Reading EEPROM, Please Wait..."

        WaitFRM.Show()

        Dim tmBeginEEPROMRead As DateTime
        Dim tmEndEEPROMRead As DateTime
        Dim tsEEPROMReadTime As TimeSpan

        tmBeginEEPROMRead = Now
        Do
            ' Each byte goes into both the shared buffer and the local array, so the returned
            ' array is not changed by later reads.
            EEPROMData(ADDR) = ReadByte(ADDR)
            ReadEEPROM(ADDR) = EEPROMData(ADDR)
            ' Exiting at 255 before the increment keeps the Byte counter from going past its
            ' maximum.
            If ADDR = 255 Then Exit Do
            ADDR += 1
            ' Dividing by 2.55 maps addresses 1 to 255 onto roughly 0 to 100, so address 51 shows
            ' 20%.
            WaitFRM.ProgressBar1.Value = ADDR / 2.55
            Pct = ADDR / 2.55
            WaitFRM.Text = Pct.ToString.PadLeft(2, "0") & "%"
            Application.DoEvents()
        Loop Until ADDR = 256

        DBWrite("EEPROM dump complete.")
        tmEndEEPROMRead = Now
        tsEEPROMReadTime = tmEndEEPROMRead.Subtract(tmBeginEEPROMRead)

        DBWrite("EEPROM dump time: " & tsEEPROMReadTime.TotalMilliseconds & " ms")

        WaitFRM.Hide()

        Return ReadEEPROM

    End Function

    Public Function Fast_EEPROM() As Boolean
        Dim byteFastEEPROM_Check(4) As Byte
        Dim byteFastEEPROM_Check_Read(4) As Byte
        Dim bytPreviousReg250_254(4) As Byte
        ' The function stays False unless all five read-back checks below pass.
        Fast_EEPROM = False
        ' Registers 0xFA through 0xFE are saved so that both branches can restore them after the
        ' test values.
        bytPreviousReg250_254(0) = ReadByte(&HFA)
        bytPreviousReg250_254(1) = ReadByte(&HFB)
        bytPreviousReg250_254(2) = ReadByte(&HFC)
        bytPreviousReg250_254(3) = ReadByte(&HFD)
        bytPreviousReg250_254(4) = ReadByte(&HFE)

        ' Five distinct values are written with the short pause between them, so any write not yet
        ' finished when the next one starts shows up as a wrong read-back.
        Call WriteByte(&HFA, &HAA)
        SmallTick(5)
        Call WriteByte(&HFB, &HBB)
        SmallTick(5)
        Call WriteByte(&HFC, &HCC)
        SmallTick(5)
        Call WriteByte(&HFD, &HDD)
        SmallTick(5)
        Call WriteByte(&HFE, &HEE)
        SmallTick(20)
        byteFastEEPROM_Check_Read(0) = ReadByte(&HFA)
        byteFastEEPROM_Check_Read(1) = ReadByte(&HFB)
        byteFastEEPROM_Check_Read(2) = ReadByte(&HFC)
        byteFastEEPROM_Check_Read(3) = ReadByte(&HFD)
        byteFastEEPROM_Check_Read(4) = ReadByte(&HFE)
        ' Only a match on all five bytes counts as high speed, and a single wrong byte sends
        ' control to the slow branch.
        If byteFastEEPROM_Check_Read(0) = &HAA AndAlso _
                byteFastEEPROM_Check_Read(1) = &HBB AndAlso _
                byteFastEEPROM_Check_Read(2) = &HCC AndAlso _
                byteFastEEPROM_Check_Read(3) = &HDD AndAlso _
                byteFastEEPROM_Check_Read(4) = &HEE Then
            DBWrite("EEPROM is HighSpeed")
            Fast_EEPROM = True
            ''\\ Restore values.
            Call WriteByte(&HFA, bytPreviousReg250_254(0))
            SmallTick(5)
            Call WriteByte(&HFB, bytPreviousReg250_254(1))
            SmallTick(5)
            Call WriteByte(&HFC, bytPreviousReg250_254(2))
            SmallTick(5)
            Call WriteByte(&HFD, bytPreviousReg250_254(3))
            SmallTick(5)
            Call WriteByte(&HFE, bytPreviousReg250_254(4))
            Exit Function
        Else
            DBWrite("EEPROM is LowSpeed")
            ''\\ Restore values.
            Call WriteByte(&HFA, bytPreviousReg250_254(0))
            SmallTick(20)
            Call WriteByte(&HFB, bytPreviousReg250_254(1))
            SmallTick(20)
            Call WriteByte(&HFC, bytPreviousReg250_254(2))
            SmallTick(20)
            Call WriteByte(&HFD, bytPreviousReg250_254(3))
            SmallTick(20)
            Call WriteByte(&HFE, bytPreviousReg250_254(4))
        End If
    End Function

End Class
