''' <summary>
''' Reads and writes single bytes of a two-wire (I2C-style) serial EEPROM behind a PCI device. It
''' toggles the clock and data lines through the config dword at offset 140 (0x8C) and samples
''' incoming data bits from config byte 0xAC. The four Data*Clock* helpers each write one whole
''' value to that dword; eSTART, eSTOP and eACK combine them into bus conditions, and WriteByte and
''' ReadByte send each bit as a low-high-high-low clock pattern with Tick after every step. The
''' constructor must run first: it identifies the device, saves the register's previous value, and
''' writes 0 to leave both lines high. Each step's timing depends on Main having set newFreq.
''' </summary>
Public Class PCI4410EEPROM

    Inherits EEPROMObject

    ''' <summary>
    ''' Shared by every bus-line helper and by ReadByte; GetSPDStatus uses its own object.
    ''' </summary>
    Public PCI As New PcibusAccessLib.CPcibusAccess
    ''' <summary>
    ''' Holds the dword at offset 140 as the constructor read it, before it is overwritten with 0.
    ''' </summary>
    Public DefaultMFUNCSettings As UInt32
    ''' <summary>
    ''' Config offset sampled for each data bit in ReadByte.
    ''' </summary>
    Public ReadDataAddr As Byte = &HAC
    ''' <summary>
    ''' Last byte read from ReadDataAddr, overwritten for each bit.
    ''' </summary>
    Public bData As Byte
    Sub New(ByRef BusNumber As Byte, ByVal DeviceNumber As Byte)
        Bus = BusNumber
        Dev = DeviceNumber

        ImageIndex = 1
        SelectedImageIndex = 1

        Dim tmp As UInt32
        PCI.ReadPciDword(Bus, Dev, 0, 0, tmp)

        DeviceID = tmp.ToString("X8")
        FriendlyName = DevIDLookup(DeviceID)
        Text = FriendlyName

        ' EEPROM is set True just above, so the Else branch is not taken.
        EEPROM = True

        If EEPROM Then
            ' Saves offset 140, then writes 0, which is the data-high, clock-high idle state,
            ' before any transfer starts.
            PCI.ReadPciDword(Bus, Dev, 0, 140, DefaultMFUNCSettings)
            PCI.WritePciDword(Bus, Dev, 0, 140, 0)
            ImageIndex = 1
            SelectedImageIndex = 1
            ForeColor = Color.DarkGreen
        Else
            ForeColor = Color.Red
            ImageIndex = 3
            SelectedImageIndex = 3
        End If

    End Sub

    ''' <summary>
    ''' Start condition: both lines high, then data falls while clock stays high, then clock falls
    ''' so bits can be sent.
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
    ''' Stop condition: from both lines low, clock rises, then data rises while clock is high,
    ''' leaving the bus idle.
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
    ''' Clocks the acknowledge slot with data driven low; the device's response is not sampled.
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
    ''' Each of the four helpers overwrites the whole dword at offset 140. Bit 16 (65536) pulls
    ''' clock low, bit 4 (16) pulls data low, 65552 sets both, and 0 leaves both high. Any other
    ''' bits in that register are written as 0 during a transfer.
    ''' </summary>
    Sub DataHighClockHigh()

        PCI.WritePciDword(Bus, Dev, 0, 140, 0)

    End Sub

    Sub DataHighClockLow()

        PCI.WritePciDword(Bus, Dev, 0, 140, 65536)

    End Sub

    Sub DataLowClockHigh()

        PCI.WritePciDword(Bus, Dev, 0, 140, 16)

    End Sub

    Sub DataLowClockLow()

        PCI.WritePciDword(Bus, Dev, 0, 140, 65552)

    End Sub

    ''' <summary>
    ''' Sends START, device address 10100000, an acknowledge slot, the word address, an acknowledge
    ''' slot, the data, an acknowledge slot, then STOP. Bits go most significant first, so Address 5
    ''' becomes "00000101".
    ''' </summary>
    Public Overrides Sub WriteByte(ByVal Address As Byte, ByVal Data As Byte)
        'Open Daddr Port (0xA0)
        Dim bAddr, bDataV As String
        Dim tmp As Char
        bDataV = Convert.ToString(Data, 2).PadLeft(8, "0")
        bAddr = Convert.ToString(Address, 2).PadLeft(8, "0")

        Dim DaddrArray(), bDataVArray(), bAddrArray() As Char

        DaddrArray = "10100000".ToCharArray
        bDataVArray = bDataV.ToCharArray
        bAddrArray = bAddr.ToCharArray

        eSTART()

        ' Each bit sets data while clock is low, holds clock high for two Tick periods, then drops
        ' clock. Data changes only while clock is low, because a change with clock high would be
        ' read as a start or stop.
        For Each tmp In DaddrArray
            Select Case tmp
                Case "1"
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"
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

        For Each tmp In bAddrArray
            Select Case tmp
                Case "1"
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"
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

        For Each tmp In bDataVArray
            Select Case tmp
                Case "1"
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"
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

        ' Waits about 20 ms so the next transfer does not begin while the EEPROM is still storing
        ' the byte.
        SmallTick(20)
    End Sub

    ''' <summary>
    ''' Random read: sets the word address using device address 10100000, then repeats START and
    ''' sends 10100001 (read bit set) before clocking in eight bits, most significant first.
    ''' </summary>
    Public Overrides Function ReadByte(ByVal Address As Byte) As Byte
        'Open Daddr Port (0xA0)

        Dim bAddr As String = Convert.ToString(Address, 2).PadLeft(8, "0")

        Dim nDaddr, nDaddrRead, tmpData As String
        Dim tmp As Char
        Dim DummyBit As Byte
        nDaddrRead = "10100001"
        nDaddr = "10100000"

        Dim nDaddrArray(), nDaddrReadArray(), bAddrArray() As Char

        nDaddrReadArray = nDaddrRead.ToCharArray
        nDaddrArray = nDaddr.ToCharArray
        bAddrArray = bAddr.ToCharArray

        eSTART()

        For Each tmp In nDaddrArray
            Select Case tmp
                Case "1"
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"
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

        For Each tmp In bAddrArray
            Select Case tmp
                Case "1"
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"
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

        ' The repeated start changes direction without releasing the bus, so the word address just
        ' sent stays in effect.
        eSTART()

        For Each tmp In nDaddrReadArray
            Select Case tmp
                Case "1"
                    DataHighClockLow()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockHigh()
                    Tick()
                    DataHighClockLow()
                    Tick()
                Case "0"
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

        ' For each bit, data is left undriven high and the line is sampled through ReadDataAddr
        ' while clock is high.
        For DummyBit = 0 To 7
            DataHighClockLow()
            Tick()

            DataHighClockHigh()
            Tick()

            PCI.ReadPciByte(Bus, Dev, 0, ReadDataAddr, bData) 'get data BIT

            ' Decides the bit from the binary text of bData: the bit is 0 only when that text ends
            ' in "01". So 5 ("101") gives 0, 7 ("111") gives 1, and 1 ("1") gives 1, because the
            ' text is too short to end in "01".
            If Convert.ToString(bData, 2).EndsWith("01") Then
                tmpData &= "0"
            Else
                tmpData &= "1"
            End If
            DataHighClockHigh()
            Tick()
            DataHighClockLow()
            Tick()


        Next
        ' The ninth clock, with data high, is the no-acknowledge that ends the read; eACK then
        ' clocks once more before the stop.
        DataHighClockHigh()
        eACK()
        eSTOP()
        ' tmpData starts as Nothing, which &= treats as empty, so it ends as eight digits. For
        ' example, "10100101" converts to 165.
        ReadByte = Convert.ToByte(tmpData, 2)

    End Function
    ''' <summary>
    ''' Returns True when bit 2 (0x04) of config byte 0x85 is set. It reads through its own local
    ''' access object instead of the PCI field.
    ''' </summary>
    Public Function GetSPDStatus() As Boolean
        Dim Status As Byte
        Dim PCI As New PcibusAccessLib.CPcibusAccess
        PCI.ReadPciByte(Bus, Dev, 0, &H85, Status)
        If (Status And &H4) = &H4 Then
            GetSPDStatus = True
        Else
            GetSPDStatus = False
        End If
    End Function

End Class
