' Drives a serial EEPROM behind a CardBus controller by setting its data and clock lines through
' PCI configuration writes to byte 0x8B, and reads returned data from bit 0 of byte 0x8A. The
' constructor reads the device ID and checks bit 2 of config byte 0x85. On the EEPROM path it
' saves registers 0x8C, 0x86 and 0x80 and then overwrites them, before any transfer. WriteByte and
' ReadByte build every frame from eSTART, eSTOP, eACK and the four line-state helpers, with a Tick
' after each line change, and send each byte most significant bit first.
Option Strict On    'Prevents narrowing conversions.
Public Class GPIOCardBusEEPROM
    Inherits EEPROMObject

    ''' <summary>
    ''' Shared by the constructor and every line-state helper; each bus edge is a single
    ''' configuration write through this object.
    ''' </summary>
    Public PCI As New PcibusAccessLib.CPcibusAccess
    ''' <summary>
    ''' Original dword at config offset 0x8C, read before the constructor writes byte 0x11 there.
    ''' </summary>
    Public DefaultMFUNCSettings As UInteger
    ''' <summary>
    ''' Original byte at offset 0x80, read just before that register is cleared to 0.
    ''' </summary>
    Public DefaultSystemControlRegs As Byte
    ''' <summary>
    ''' Original byte at offset 0x86. It is saved first among the three but written last, with 0x04.
    ''' </summary>
    Public DefaultGeneralControlRegs As Byte

    ''' <summary>
    ''' With bit 2 set in byte 0x85 the node turns green and the bit-bang registers are prepared.
    ''' Otherwise EEPROM is False, the node turns red, uses image 3 and gets " (SPD)" appended, and
    ''' no register is written.
    ''' </summary>
    Sub New(ByRef BusNumber As Byte, ByVal DeviceNumber As Byte)
        Dim GPIODetect As Byte
        Dim DevID As UInteger

        With Me
            .Bus = BusNumber
            .Dev = DeviceNumber
            .ImageIndex = Get_Icon_Type(.Bus, .Dev)
            .SelectedImageIndex = .ImageIndex
            DBWrite("GPIO CardBus object creation complete.")

            ' The dword at offset 0 is formatted as eight hex digits, so 0x12345678 becomes
            ' "12345678", which is the key passed to DevIDLookup.
            PCI.ReadPciDword(.Bus, .Dev, &H0, &H0, DevID)
            .DeviceID = DevID.ToString("X8")
            .FriendlyName = DevIDLookup(.DeviceID)
            PCI.ReadPciByte(.Bus, .Dev, &H0, &H85, GPIODetect)
            If (GPIODetect And &H4) = &H4 Then
                .EEPROM = True
                .Text = .FriendlyName
                .ForeColor = Drawing.Color.DarkGreen
                ' Each original value is read before its register is written, so the saved fields
                ' hold the settings that were there before this object touched them.
                PCI.ReadPciDword(.Bus, .Dev, &H0, &H8C, DefaultMFUNCSettings)
                PCI.ReadPciByte(.Bus, .Dev, &H0, &H86, DefaultGeneralControlRegs)
                PCI.WritePciByte(.Bus, .Dev, &H0, &H8C, &H11)
                PCI.ReadPciByte(.Bus, .Dev, &H0, &H80, DefaultSystemControlRegs)
                PCI.WritePciByte(.Bus, .Dev, &H0, &H80, &H0)
                PCI.WritePciByte(.Bus, .Dev, &H0, &H86, &H4)
            Else
                .EEPROM = False
                .ImageIndex = 3
                .SelectedImageIndex = 3
                .ForeColor = Drawing.Color.Red
                .Text = .FriendlyName & " (SPD)"
            End If
        End With
    End Sub
    ''' <summary>
    ''' Start condition: data goes from high to low while the clock stays high, then the clock drops
    ''' so data bits can follow.
    ''' </summary>
    Sub eSTART()
        DataHighClockHigh()
        Tick()
        DataHighClockHigh()
        Tick()
        DataLowClockHigh()
        Tick()
        DataLowClockLow()
        Tick()
    End Sub
    ''' <summary>
    ''' Stop condition: data is brought low while the clock is low, the clock rises, then data rises
    ''' with the clock still high, leaving both lines high.
    ''' </summary>
    Sub eSTOP()
        DataLowClockLow()
        Tick()
        DataLowClockHigh()
        Tick()
        DataLowClockHigh()
        Tick()
        DataHighClockHigh()
        Tick()
    End Sub
    ''' <summary>
    ''' Drives data low for one full clock pulse in the acknowledge slot; the line is not sampled
    ''' here.
    ''' </summary>
    Sub eACK()
        DataLowClockLow()
        Tick()
        DataLowClockHigh()
        Tick()
        DataLowClockHigh()
        Tick()
        DataLowClockLow()
        Tick()
    End Sub
    ''' <summary>
    ''' By these four values, bit 0 of 0x8B is data and bit 1 is clock: 3 sets both high, 1 sets
    ''' data high only, 2 sets clock high only, and 0 sets both low.
    ''' </summary>
    Sub DataHighClockHigh()
        PCI.WritePciByte(Bus, Dev, &H0, &H8B, &H3)
    End Sub
    Sub DataHighClockLow()
        PCI.WritePciByte(Bus, Dev, &H0, &H8B, &H1)
    End Sub
    Sub DataLowClockHigh()
        PCI.WritePciByte(Bus, Dev, &H0, &H8B, &H2)
    End Sub
    Sub DataLowClockLow()
        PCI.WritePciByte(Bus, Dev, &H0, &H8B, &H0)
    End Sub
    ''' <summary>
    ''' Sends one write frame: start, command "10100000", ack slot, the address byte, ack slot, the
    ''' data byte, ack slot, stop, then SmallTick(20). For example, Address 5 and Data 0xA5 become
    ''' "00000101" and "10100101"; PadLeft keeps the leading zeros so each field is exactly eight
    ''' bits.
    ''' </summary>
    Public Overrides Sub WriteByte(ByVal Address As Byte, ByVal Data As Byte)
        Dim DataValue As String = System.Convert.ToString(Data, 2).PadLeft(8, "0"c)
        Dim AddrValue As String = System.Convert.ToString(Address, 2).PadLeft(8, "0"c)
        Dim WRITE_CMD As String = "10100000"
        Dim lArrayCmd() As Char = WRITE_CMD.ToCharArray
        Dim lArrayD() As Char = DataValue.ToCharArray
        Dim lArrayA() As Char = AddrValue.ToCharArray

        eSTART()
        Dim X As Char
        ' Each bit is one clock pulse. Data is set while the clock is low, the clock rises and is
        ' held for two ticks, then falls with data unchanged, so data never moves while the clock
        ' is high.
        For Each X In lArrayCmd
            Select Case X
                Case "1"c
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"c
                    DataLowClockLow()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockLow()
                    Tick()
            End Select
        Next
        eACK()
        For Each X In lArrayA
            Select Case X
                Case "1"c
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"c
                    DataLowClockLow()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockLow()
                    Tick()
            End Select
        Next
        eACK()
        For Each X In lArrayD
            Select Case X
                Case "1"c
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"c
                    DataLowClockLow()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockLow()
                    Tick()
            End Select
        Next
        eACK()
        eSTOP()
        ' Pause after the stop, before the method returns, so a following call does not begin at
        ' once.
        SmallTick(20)
    End Sub

    ''' <summary>
    ''' Performs a random read. First a write frame carries only the address, then a second start
    ''' sends the read command, which differs from the write command only in its last bit. Eight
    ''' clocks are then sampled and the byte is rebuilt from a string of '0' and '1' characters.
    ''' </summary>
    Public Overrides Function ReadByte(ByVal Address As Byte) As Byte
        Dim AddressValue As String = System.Convert.ToString(Address, 2).PadLeft(8, "0"c)
        Dim DataReg As Byte
        Dim DataStream As String
        Dim temp As String
        Dim Counter As Integer

        Dim WRITE_CMD As String = "10100000"
        Dim READ_CMD As String = "10100001"
        Dim lArrayCmd() As Char = WRITE_CMD.ToCharArray
        Dim lArrayA() As Char = AddressValue.ToCharArray
        Dim lArrayR() As Char = READ_CMD.ToCharArray

        eSTART()
        Dim X As Char
        For Each X In lArrayCmd
            Select Case X
                Case "1"c
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"c
                    DataLowClockLow()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockLow()
                    Tick()
            End Select
        Next
        eACK()
        For Each X In lArrayA
            Select Case X
                Case "1"c
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"c
                    DataLowClockLow()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockLow()
                    Tick()
            End Select
        Next
        eACK()
        '================================================================
        eSTART()
        For Each X In lArrayR
            Select Case X
                Case "1"c
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"c
                    DataLowClockLow()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockHigh()
                    Tick()
                    DataLowClockLow()
                    Tick()
            End Select
        Next
        eACK()
        '================================================================
        For Counter = 0 To 7
            DataHighClockLow()
            Tick()
            DataHighClockHigh()
            Tick()
            PCI.ReadPciByte(Bus, Dev, &H0, &H8A, DataReg)
            ' Only the lowest bit of config byte 0x8A counts. The string test equals (DataReg
            ' And 1) = 1.
            If (System.Convert.ToString(DataReg, 2).EndsWith("1")) Then
                temp = "1"
            Else
                temp = "0"
            End If
            DataStream = DataStream & temp
            DataHighClockHigh()
            Tick()
            DataHighClockLow()
            Tick()
        Next
        ' After the eighth bit the frame is closed with a driven ack slot and a stop.
        DataHighClockHigh()
        eACK()
        eSTOP()
        ' The loop appends exactly eight characters, so base-2 ToByte always yields a value from 0
        ' to 255.
        Return System.Convert.ToByte(DataStream, 2)
    End Function

End Class   'GPIOCardBusEEPROM
