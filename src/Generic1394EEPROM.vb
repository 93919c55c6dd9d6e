' Drives a serial EEPROM attached to an IEEE 1394 controller by setting data and clock through two
' PCI configuration bytes, 0xFE for data and 0xFF for clock, each written as 0 or 1. The
' constructor reads the device ID and picks a post-write delay from Fast_EEPROM. It then reads the
' dword at the address held in BAR offset 0x10 and checks bit 24 to decide whether an EEPROM is
' present. WriteByte and ReadByte build each frame from eSTART, eSTOP, eACK and the line-state
' helpers, most significant bit first, and ReadByte samples bit 0 of the byte at ReadDataAddr.
Option Strict On
Imports PcibusAccessLib
Imports System.Convert

Public Class Generic1394EEPROM
    Inherits EEPROMObject

    ''' <summary>
    ''' One access object serves every configuration and memory access of this instance.
    ''' </summary>
    Public PCI As New PcibusAccessLib.CPcibusAccess
    ''' <summary>
    ''' Original value of config byte 0xF0, saved before the constructor writes 0x08 there; it is
    ''' set only on the EEPROM path.
    ''' </summary>
    Public MiscConfigRegs As Byte
    ''' <summary>
    ''' ReadByte samples bit 0 of the config byte at this offset once per clock. The field is read
    ''' on every ReadByte call, so a change takes effect on the next read.
    ''' </summary>
    Public ReadDataAddr As Byte = &HFE 'Default is 0xFE, but seems to be different on some machines.
    ''' <summary>
    ''' Raw dword from BAR offset 0x10, used unchanged as the memory address for the presence check.
    ''' </summary>
    Public BaseAddress As UInteger

    ''' <summary>
    ''' Passed to SmallTick after each write's stop. The constructor always replaces this initial 20
    ''' with 5 or 20.
    ''' </summary>
    Public EEPROM_WAIT_TIME As Integer = 20  'Full-speed EEPROMs need more wait-time.


    ''' <summary>
    ''' The wait time is chosen before the device is read, and 0xF0 is saved before it is written.
    ''' If bit 24 of the mapped dword is clear, no register is written and the node turns red, with
    ''' image 3 and " (SPD)" appended.
    ''' </summary>
    Sub New(ByRef BusNumber As Byte, ByVal DeviceNumber As Byte)
        Bus = BusNumber
        Dev = DeviceNumber
        Me.ImageIndex = Get_Icon_Type(Bus, Dev)
        Me.SelectedImageIndex = Me.ImageIndex

        'Fast EEPROMs need less wait-time.
        Me.Hi_Speed_EEPROM = Fast_EEPROM()
        If Me.Hi_Speed_EEPROM Then
            EEPROM_WAIT_TIME = 5
        Else
            EEPROM_WAIT_TIME = 20
        End If

        DBWrite("IEEE1394 object creation complete.")
        Dim ConfReg As UInteger
        ' The offset 0 dword is formatted as eight hex digits and becomes the DeviceID key for
        ' DevIDLookup.
        PCI.ReadPciDword(Bus, Dev, 0, 0, ConfReg)
        DeviceID = ConfReg.ToString("X8")
        FriendlyName = DevIDLookup(DeviceID)
        Dim MemoryMap As UInteger
        PCI.ReadPciDword(Bus, Dev, 0, &H10, BaseAddress)
        PCI.ReadMemDword(BaseAddress, MemoryMap)
        ' Mask 0x1000000 tests bit 24 alone, so a dword of 0x01000000 or 0x03000005 passes and
        ' 0x00FFFFFF does not.
        If (MemoryMap And &H1000000) = &H1000000 Then
            EEPROM = True
            Me.Text = FriendlyName
            Me.ForeColor = Drawing.Color.DarkGreen
            PCI.ReadPciByte(Bus, Dev, 0, &HF0, MiscConfigRegs)
            PCI.WritePciByte(Bus, Dev, 0, &HF0, &H8)
        Else
            EEPROM = False
            Me.ImageIndex = 3
            Me.SelectedImageIndex = 3
            Me.ForeColor = Drawing.Color.Red
            Me.Text = FriendlyName & " (SPD)"
        End If
    End Sub
    ''' <summary>
    ''' Start: data falls from high to low while the clock stays high, then the clock drops.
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
    ''' Stop: data is low before the clock rises, then data rises with the clock high, ending with
    ''' both lines high.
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
    ''' Ack slot: data is driven low for one clock pulse and is not sampled.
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
    ''' Each line state costs two writes, data byte first and clock byte second. When both lines
    ''' change, data therefore moves while the clock still holds its previous level. If the clock
    ''' was low, that is a plain data change rather than a start or stop.
    ''' </summary>
    Sub DataHighClockHigh()
        PCI.WritePciByte(Bus, Dev, 0, &HFE, &H1)
        PCI.WritePciByte(Bus, Dev, 0, &HFF, &H1)
    End Sub
    Sub DataHighClockLow()
        PCI.WritePciByte(Bus, Dev, 0, &HFE, &H1)
        PCI.WritePciByte(Bus, Dev, 0, &HFF, &H0)
    End Sub
    Sub DataLowClockHigh()
        PCI.WritePciByte(Bus, Dev, 0, &HFE, &H0)
        PCI.WritePciByte(Bus, Dev, 0, &HFF, &H1)
    End Sub
    Sub DataLowClockLow()
        PCI.WritePciByte(Bus, Dev, 0, &HFE, &H0)
        PCI.WritePciByte(Bus, Dev, 0, &HFF, &H0)
    End Sub
    ''' <summary>
    ''' Sends start, "10100000", ack, address, ack, data, ack and stop, then waits EEPROM_WAIT_TIME.
    ''' For example, Address 0x10 becomes "00010000"; PadLeft keeps all eight bits, so leading zeros
    ''' are clocked out too.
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
        ' One clock pulse per bit: data is set with the clock low, the clock is raised for two
        ' ticks and then lowered, so data stays fixed while the clock is high.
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
        ' The delay is 5 when Fast_EEPROM returned True at construction, and 20 otherwise.
        SmallTick(EEPROM_WAIT_TIME)
    End Sub

    ''' <summary>
    ''' Random read: a write frame with the address, a second start, the read command, which differs
    ''' from the write command only in its last bit, then eight sampled clocks.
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
            PCI.ReadPciByte(Bus, Dev, &H0, Me.ReadDataAddr, DataReg)
            ' Only the lowest bit of the register counts. The string test equals (DataReg And
            ' 1) = 1.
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
        DataHighClockHigh()
        eACK()
        eSTOP()
        ' Exactly eight characters are appended, so ToByte gives 0 to 255; for example, "11111111"
        ' gives 255.
        Return ToByte(DataStream, 2)
    End Function        'ReadByte

End Class   'Generic1394EEPROM
