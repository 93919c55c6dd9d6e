''' <summary>
''' Reads and writes a CardBus controller's EEPROM through the controller's serial ROM registers
''' rather than by driving bus lines. The address goes to config byte 0xB1, data goes to or comes
''' from 0xB0, and a command byte goes to 0xB2. Byte 0xB3 holds status: GetSPDStatus tests its bit 3
''' and ROMBusy its bit 5. The constructor probes whether bit 3 can be changed, then sets the EEPROM
''' flag from that bit, setting it and checking once more if it was clear. Reads and writes poll
''' ROMBusy up to 25 times using the shared Wait_Time counter.
''' </summary>
Public Class GenericCardBusEEPROM
    Inherits EEPROMObject

    ''' <summary>
    ''' Set only by ReadByte when 25 busy polls pass. No method here clears it, so once True it
    ''' stays True.
    ''' </summary>
    Public EEPROM_TIMEOUT_ERROR As Boolean
    ''' <summary>
    ''' Busy-poll count, reset to 0 at the start of each ReadByte and WriteByte.
    ''' </summary>
    Public Wait_Time As Integer = 0

    Sub New(ByRef BusNumber As Byte, ByVal DeviceNumber As Byte)
        Dim PCI As New PcibusAccessLib.CPcibusAccess
        Dim ConfReg As UInteger
        PCI.ReadPciDword(BusNumber, DeviceNumber, &H0, &H0, ConfReg)
        Dim SPD_Reg As Byte
        With Me
            .Bus = BusNumber
            .Dev = DeviceNumber
            .Hi_Speed_EEPROM = Fast_EEPROM()
            .DeviceID = ConfReg.ToString("X8")
            .FriendlyName = DevIDLookup(.DeviceID)
            .Text = .FriendlyName
            .ImageIndex = Get_Icon_Type(.Bus, .Dev)
            .SelectedImageIndex = .ImageIndex

            DBWrite("CardBus object creation complete.")

            ' Probed before GetSPDStatus. SPDResetable restores 0xB3 when its write took effect,
            ' so the status read sees the original bit.
            .isSPDResettable = SPDResetable()
            If GetSPDStatus() Then
                DBWrite("SPD is set")
                .ForeColor = Drawing.Color.DarkGreen
                .SPDStatus = True
                .EEPROM = True
            ElseIf .isSPDResettable Then
                DBWrite("SPD not set, attempting reset.")
                ' Sets bit 3 of 0xB3 and keeps the other bits, so 0x21 becomes 0x29, then waits
                ' before checking again.
                PCI.ReadPciByte(Bus, Dev, &H0, &HB3, SPD_Reg)
                PCI.WritePciByte(.Bus, .Dev, &H0, &HB3, SPD_Reg Or &H8)
                SmallTick(20)
                If GetSPDStatus() Then
                    DBWrite("SPD successfully reset.")
                    .SPDStatus = True
                    .ForeColor = Drawing.Color.DarkGreen
                    .EEPROM = True
                Else
                    DBWrite("SPD could not be reset.")
                    .SPDStatus = False
                    .ForeColor = Drawing.Color.Red
                    .EEPROM = False
                    .SelectedImageIndex = 3
                    .ImageIndex = 3
                    .Text = .Text & " (SPD)"
                End If
            Else
                ' Reached when bit 3 was clear and the probe found 0xB3 unwritable, so no reset is
                ' tried.
                DBWrite("SPD reset failed.")
                .SPDStatus = False
                .ForeColor = Drawing.Color.Red
                .EEPROM = False
                .SelectedImageIndex = 3
                .ImageIndex = 3
                .Text = .Text & " (SPD)"
            End If
        End With
    End Sub


    '#########################################################################################################
    Public Overrides Function ReadByte(ByVal ADDR As Byte) As Byte
        Dim DATA As Byte
        Dim PCI As New PcibusAccessLib.CPcibusAccess
        ' The address is written first and then command 0xA1 to 0xB2; data is read from 0xB0 only
        ' once busy clears.
        PCI.WritePciByte(Bus, Dev, &H0, &HB1, ADDR)
        PCI.WritePciByte(Bus, Dev, &H0, &HB2, &HA1)
        Wait_Time = 0
        Do
            If ROMBusy() = True Then
                SmallTick(0)
                Wait_Time = Wait_Time + 1
                ' After 25 busy polls the flag is set and the loop ends.
                If Wait_Time = 25 Then
                    EEPROM_TIMEOUT_ERROR = True
                    Exit Do
                End If
            Else
                PCI.ReadPciByte(Bus, Dev, &H0, &HB0, DATA)
                Return DATA
            End If
        Loop
        ' A timeout therefore reads as a stored 0 unless EEPROM_TIMEOUT_ERROR is checked.
        Return 0
    End Function
    '#########################################################################################################
    Public Overrides Sub WriteByte(ByVal ADDR As Byte, ByVal DATA As Byte)
        Dim PCI As New PcibusAccessLib.CPcibusAccess
        ' Address and data are loaded before the 0xA0 command byte. Busy is then polled, as in
        ' ReadByte, so the next command does not load the registers while this one runs.
        PCI.WritePciByte(Bus, Dev, &H0, &HB1, ADDR)
        PCI.WritePciByte(Bus, Dev, &H0, &HB0, DATA)
        PCI.WritePciByte(Bus, Dev, &H0, &HB2, &HA0)
        Wait_Time = 0
        ' Stops when busy clears or after 25 polls; a timeout here sets no flag.
        Do While ROMBusy() AndAlso Wait_Time < 25
            SmallTick(0)
            Wait_Time = Wait_Time + 1
        Loop
    End Sub
    '#########################################################################################################
    Public Function GetSPDStatus() As Boolean
        Dim PCI As New PcibusAccessLib.CPcibusAccess
        Dim SPD_Reg As Byte
        PCI.ReadPciByte(Bus, Dev, &H0, &HB3, SPD_Reg)
        ' Only bit 3 is tested, so 0x0C returns True and 0x04 returns False.
        If (SPD_Reg And &H8) = &H8 Then
            Return True
        Else
            Return False
        End If
    End Function
    '#########################################################################################################
    Public Function ROMBusy() As Boolean
        Dim PCI As New PcibusAccessLib.CPcibusAccess
        Dim SPD_Reg As Byte
        PCI.ReadPciByte(Bus, Dev, &H0, &HB3, SPD_Reg)
        ' Only bit 5 is tested, so 0x20 or 0x28 means busy.
        If (SPD_Reg And &H20) = &H20 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Stays False when the readback matches the original value.
    ''' </summary>
    Private Function SPDResetable() As Boolean
        Dim PCI As New PcibusAccessLib.CPcibusAccess
        Dim lSPD_REG_READBACK As Byte
        Dim lSPD_REG_ORIG As Byte
        PCI.ReadPciByte(Bus, Dev, &H0, &HB3, lSPD_REG_ORIG)
        ' Writes the value with its SPD bit flipped and reads back. A changed value means 0xB3
        ' is writable, and only then is the original restored, since an unchanged readback means
        ' the write had no effect.
        PCI.WritePciByte(Bus, Dev, &H0, &HB3, lSPD_REG_ORIG Xor &H8)
        PCI.ReadPciByte(Bus, Dev, &H0, &HB3, lSPD_REG_READBACK)
        If lSPD_REG_READBACK <> lSPD_REG_ORIG Then
            SPDResetable = True
            DBWrite("SPD is resetable")
            PCI.WritePciByte(Bus, Dev, &H0, &HB3, lSPD_REG_ORIG)
        Else
            DBWrite("SPD is NOT resetable.")
        End If
    End Function

End Class   'GenericCardBusEEPROM
